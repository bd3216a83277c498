Namespace POCO
    ''' <summary>
    ''' Validates, and on processing creates, one receipt per document of a receipt data file, then
    ''' writes the "Validate / Process Receipt Data" reports. A receipt is saved at its document's
    ''' first line, so later lines of a document are not read again.
    ''' </summary>
    Public Class ProcessReceiptResults
        Inherits ProcessReceiptsResultsBase

        Public Sub New(dbConnectionString As String, wizardSettings As DataIntegrationWizardSettings)
            MyBase.New(dbConnectionString, wizardSettings)
        End Sub

        Public Sub ValidateDataFileLine(dataFileLine As String, lineNumber As Integer)
            _ValidateLine(dataFileLine, lineNumber)
        End Sub

        Public Sub ProcessDataFileLine(dataFileLine As String, lineNumber As Integer)
            Dim receipt As Receipt = _ValidateLine(dataFileLine, lineNumber)
            If receipt IsNot Nothing AndAlso receipt.ShouldAdd Then receipt.SaveReceipt()
        End Sub

        Public Sub ReportResults(args As Args.DataIntegrationWizardArgs, processStartTime As Date, processEndTime As Date)
            StartTime = processStartTime
            EndTime = processEndTime
            WriteSummaryResults(args)
            WriteCriticalResults(args)
            WriteNonCriticalResults(args)
        End Sub

        ''' <summary>
        ''' Returns the new receipt of the line's document, or Nothing for a blank line, a line with
        ''' the wrong field count or no document number, or a later line of a document.
        ''' </summary>
        Private Function _ValidateLine(dataFileLine As String, lineNumber As Integer) As Receipt
            If String.IsNullOrWhiteSpace(dataFileLine) Then Return Nothing

            Dim fields As String() = Helpers.ImportHelpers.SplitDelimitedLine(dataFileLine, UserSettings.SharedSettingsPage1.DataFileDelimiter)
            If fields.Length <> ExpectedFieldCount Then
                Dim badLine As New LineWithIncorrectFieldCount() With {.LineNumber = lineNumber, .LineText = dataFileLine, .ExpectedFieldCount = ExpectedFieldCount, .ActualFieldCount = fields.Length}
                If fields.Length > ExpectedFieldCount Then LinesWithExtraFields.Add(badLine) Else LinesWithMissingFields.Add(badLine)
                Return Nothing
            End If

            Dim documentNumber As String = fields(DocumentNumberFieldIndex).Trim
            If String.IsNullOrWhiteSpace(documentNumber) OrElse Receipts.Any(Function(r) r.DocumentNumber.Equals(documentNumber, StringComparison.OrdinalIgnoreCase)) Then Return Nothing

            Dim receipt As New Receipt(documentNumber, UserSettings, ConnectionString)
            receipt.ValidateReceiptLine(fields, lineNumber)
            Receipts.Add(receipt)
            Return receipt
        End Function
    End Class
End Namespace

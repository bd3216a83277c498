' Collects the outcome of reading a receipt source file and checking or loading its receipts, and
' writes that outcome as three plain-text log files. The constructor stores the connection string
' and settings, starts empty lists, and reads from the mapped fields which column holds the
' document number and whether instrument name and code columns are mapped. The caller fills
' Receipts, LinesInFile, StartTime and EndTime. The query properties then filter Receipts afresh
' on each read. The protected write methods use those queries to build a summary file, a
' critical-issues file and a non-critical-issues file, taking their file names and wording from
' args.IsValidating.
Imports DataIntegrationWizard.Core

Namespace POCO

    Public Class ProcessReceiptsResultsBase

        Public Property ConnectionString As String
        Public Property ExpectedFieldCount As Integer
        ''' <summary>
        ''' Formatted as yyyyMMddHHmmss (fourteen digits, seconds included) into every log file
        ''' name, and passed to the review header, so it must be set before any write method runs.
        ''' </summary>
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property UserSettings As DataIntegrationWizardSettings
        ''' <summary>
        ''' Set only by the constructor. WriteCriticalResults reads it to decide whether to print
        ''' the instrument name for each instrument problem.
        ''' </summary>
        Public Property IsInstrumentNameFieldMapped As Boolean
        ''' <summary>
        ''' Set only by the constructor. Works like the name flag, for the instrument code line.
        ''' Both flags can be true at once.
        ''' </summary>
        Public Property IsInstrumentCodeFieldMapped As Boolean
        Public Property Receipts As List(Of Receipt)
        ''' <summary>
        ''' Printed as-is in the summary, whose label says the count includes the header line.
        ''' </summary>
        Public Property LinesInFile As Integer
        ''' <summary>
        ''' Column index of the field mapped to DocNumber, copied from the settings by the
        ''' constructor. No method of this class reads it.
        ''' </summary>
        Public Property DocumentNumberFieldIndex As Integer
        ''' <summary>
        ''' Created empty by the constructor. The write methods in this class do not read it or
        ''' LinesWithMissingFields.
        ''' </summary>
        Public Property LinesWithExtraFields As List(Of LineWithIncorrectFieldCount)
        Public Property LinesWithMissingFields As List(Of LineWithIncorrectFieldCount)

        ''' <summary>
        ''' Base names for the six log files. Each write method appends "_", the StartTime stamp and
        ''' ".txt", for example "Validate Receipt Data - Summary_" followed by fourteen digits and
        ''' ".txt". The validate or process set is chosen by args.IsValidating.
        ''' </summary>
        Private Const validate_receipt_data_summary_file_name As String = "Validate Receipt Data - Summary"
        Private Const validate_receipt_data_critical_issues_file_name As String = "Validate Receipt Data - Critical Issues"
        Private Const validate_receipt_data_non_critical_issues_file_name As String = "Validate Receipt Data - Non-Critical Issues"
        Private Const process_receipt_data_summary_file_name As String = "Process Receipt Data - Summary"
        Private Const process_receipt_data_critical_issues_file_name As String = "Process Receipt Data - Critical Issues"
        Private Const process_receipt_data_non_critical_issues_file_name As String = "Process Receipt Data - Non-Critical Issues"

        ''' <summary>
        ''' Requires non-null settings with exactly one mapping to DocNumber. SingleOrDefault throws
        ''' if two mappings match, and returns Nothing if none match, so reading FieldIndex on the
        ''' next statement then fails. The instrument lookups share the rule of at most one match.
        ''' </summary>
        Sub New(dbConnectionString As String, wizardSettings As DataIntegrationWizardSettings)
            UserSettings = wizardSettings
            ConnectionString = dbConnectionString
            LinesWithExtraFields = New List(Of LineWithIncorrectFieldCount)
            LinesWithMissingFields = New List(Of LineWithIncorrectFieldCount)
            ' Starting with empty lists lets every query and write method run with zero receipts;
            ' each count then prints as 0.
            Receipts = New List(Of Receipt)
            ' The IsNot Nothing test comes first under AndAlso, so columns with no mapping are
            ' skipped before their Field is read.
            Dim documentNumberField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.DocNumber)
            DocumentNumberFieldIndex = documentNumberField.FieldIndex
            Dim instrumentNameField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.InstrumentName)
            ' With no InstrumentName mapping the flag keeps its default False, so instrument names
            ' are left out of the critical report.
            If instrumentNameField IsNot Nothing Then
                IsInstrumentNameFieldMapped = True
            End If
            Dim instrumentCodeField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.InstrumentCode)
            If instrumentCodeField IsNot Nothing Then
                IsInstrumentCodeFieldMapped = True
            End If
        End Sub

#Region "Queries"

        ''' <summary>
        ''' Every query builds a new list from Receipts on each read. The write methods read some
        ''' queries two or three times, so each read filters the full list again and reflects any
        ''' change made to Receipts in between.
        ''' </summary>
        Public ReadOnly Property ReceiptsMissingChargeTotal As List(Of Receipt)
            Get
                Return Receipts.Where(Function(r) r.IsMissingChargeTotal).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsMissingInstrument As List(Of Receipt)
            Get
                Return Receipts.Where(Function(r) r.IsMissingInstrumentNameOrCode).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsMissingCustomerName As List(Of Receipt)
            Get
                ' Only receipts with a total above zero are counted. A missing (Nothing) or zero
                ' total excludes the receipt even when no customer name is populated. The Nothing
                ' test must come first, because AndAlso stops there.
                Return Receipts.Where(Function(r) r.ChargeTotal IsNot Nothing AndAlso r.ChargeTotal > 0 AndAlso Not r.HasMappedCustomerNamePopulated).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsWithInvalidChargeTotal As List(Of Receipt)
            Get
                Return Receipts.Where(Function(r) r.HasInvalidChargeTotal).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsWithZeroAmountChargeTotal As List(Of Receipt)
            Get
                ' A missing total (Nothing) is left out of this list.
                Return Receipts.Where(Function(r) r.ChargeTotal IsNot Nothing AndAlso r.ChargeTotal = 0).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsWhereDocumentDoesNotExist As List(Of Receipt)
            Get
                ' There is no charge-total filter here, so a receipt with no matching document is
                ' counted whatever its total.
                Return Receipts.Where(Function(r) Not r.DoesDocumentExist).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsWhereInstrumentDoesNotExist As List(Of Receipt)
            Get
                ' This only counts receipts whose instrument was looked up: a positive total and an
                ' existing document. A receipt with no document is reported once, under the
                ' missing-document check, and not again here.
                Return Receipts.Where(Function(r) r.ChargeTotal IsNot Nothing AndAlso r.ChargeTotal > 0 AndAlso r.DoesDocumentExist AndAlso Not r.DoesInstrumentExist).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsWhereMappedInstrumentDoesNotMatchDocumentInstrument As List(Of Receipt)
            Get
                ' There is no total or document filter, so a receipt can be listed here as well as
                ' under the missing-document check.
                Return Receipts.Where(Function(r) Not r.DoesMappedInstrumentMatchDocumentInstrument).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsWhereCustomerDoesNotExist As List(Of Receipt)
            Get
                ' As with the customer-name query, only receipts with a positive total count, so a
                ' missing customer on a zero or empty receipt is not critical.
                Return Receipts.Where(Function(r) r.ChargeTotal IsNot Nothing AndAlso r.ChargeTotal > 0 AndAlso Not r.CustomerExistsInMelriBex).ToList()
            End Get
        End Property

        Public ReadOnly Property ReceiptsWhereErrorOccurredDuringProcessing As List(Of Receipt)
            Get
                ' Text that is empty or only whitespace counts as no error.
                Return Receipts.Where(Function(r) Not String.IsNullOrWhiteSpace(r.ProcessingExceptionText)).ToList()
            End Get
        End Property

#End Region

#Region "Write Results To Log Files"

        ''' <summary>
        ''' Writes counts only, with no per-receipt detail. It returns without writing any file when
        ''' UserSettings is Nothing.
        ''' </summary>
        Protected Sub WriteSummaryResults(args As DataIntegrationWizard.Args.DataIntegrationWizardArgs)
            If UserSettings Is Nothing Then
                Exit Sub
            End If
            Dim summaryFileName As String
            Dim shouldAddVerb As String
            Dim shouldNotAddVerb As String
            ' Validating uses conditional wording ("would be"), and processing uses past tense
            ' ("was"). The same two verbs fill both ShouldAdd lines below.
            If args.IsValidating Then
                summaryFileName = $"{validate_receipt_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                shouldAddVerb = "would be"
                shouldNotAddVerb = "would not be"
            Else
                summaryFileName = $"{process_receipt_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                shouldAddVerb = "was"
                shouldNotAddVerb = "was not"
            End If
            Dim selectedTargetFile = System.IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, summaryFileName)
            Dim sb As New Text.StringBuilder
            ' The lazy pattern "<.*?>" removes each tag-like span from the review header one at a
            ' time, so "<b>Title</b>" becomes "Title" instead of the whole span being removed as
            ' one greedy match.
            Dim formattedText As String = System.Text.RegularExpressions.Regex.Replace(Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
            sb.AppendLine(formattedText)
            ' The "N0" format adds group separators and no decimals, by the current culture; for
            ' example 12345 becomes "12,345" under en-US.
            sb.AppendLine($"Number of lines in source file (includes header): {LinesInFile.ToString("N0")}")
            sb.AppendLine($"Number of documents found in source files: {Receipts.Count.ToString("N0")}")
            ' These two counts split Receipts on ShouldAdd, so together they always equal the
            ' documents-found count above.
            sb.AppendLine($"Number of documents where a receipt {shouldAddVerb} created: {Receipts.Where(Function(r) r.ShouldAdd).Count.ToString("N0")}")
            sb.AppendLine($"Number of documents where a receipt {shouldNotAddVerb} created: {Receipts.Where(Function(r) Not r.ShouldAdd).Count.ToString("N0")}")
            sb.AppendLine()
            sb.AppendLine("******************* Critical Issues - Will Prevent Data From Loading *******************")
            sb.AppendLine()
            ' One receipt can add to several of these counts, so they need not sum to anything.
            ' The missing-instrument count is the exception: it leaves out receipts whose document
            ' is missing.
            sb.AppendLine($"Number of receipts where the document does not exist in MelriBex: {ReceiptsWhereDocumentDoesNotExist.Count.ToString("N0")}")
            sb.AppendLine($"Number of receipts where the instrument does not exist in MelriBex: {ReceiptsWhereInstrumentDoesNotExist.Count.ToString("N0")}")
            sb.AppendLine($"Number of receipts where the mapped instrument does not match the actual Document Instrument in MelriBex: {ReceiptsWhereMappedInstrumentDoesNotMatchDocumentInstrument.Count.ToString("N0")}")
            sb.AppendLine($"Number of receipts where the customer does not exist in MelriBex: {ReceiptsWhereCustomerDoesNotExist.Count.ToString("N0")}")
            sb.AppendLine($"Number of receipts where an error occurred during processing: {ReceiptsWhereErrorOccurredDuringProcessing.Count.ToString("N0")}")
            sb.AppendLine()
            sb.AppendLine("****************************************************************************************")
            sb.AppendLine()
            sb.AppendLine("******************* Non Critical Issues - Proceed with caution *******************")
            sb.AppendLine()
            ' Counts a missing total and a zero total together. ReceiptsWithZeroAmountChargeTotal
            ' leaves out Nothing, so for totals Nothing, 0 and 5 this line prints 2 where that
            ' property holds 1.
            sb.AppendLine($"Number of documents without Receipt data (or charge amount is 0): {Receipts.Where(Function(r) r.ChargeTotal Is Nothing OrElse r.ChargeTotal = 0).Count.ToString("N0")}")
            sb.AppendLine()
            sb.AppendLine("****************************************************************************************")
            Common.WriteAllTextToFile(sb.ToString(), selectedTargetFile)
        End Sub

        ''' <summary>
        ''' Lists every receipt in each critical category. Each category is a block between star
        ''' rules, sorted by source line number, and is written only when that category has entries.
        ''' </summary>
        Protected Sub WriteCriticalResults(args As DataIntegrationWizard.Args.DataIntegrationWizardArgs)
            Dim criticalIssuesFileName As String
            If args.IsValidating Then
                criticalIssuesFileName = $"{validate_receipt_data_critical_issues_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Else
                criticalIssuesFileName = $"{process_receipt_data_critical_issues_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            End If
            Dim selectedTargetFile = System.IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, criticalIssuesFileName)
            Dim sb As New Text.StringBuilder
            ' Starts False. Any block that is written sets it, and it decides whether the "no
            ' critical issues" line is added at the end.
            Dim hasCriticalIssues As Boolean
            Dim formattedText As String = System.Text.RegularExpressions.Regex.Replace(Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
            sb.AppendLine(formattedText)
            If ReceiptsWhereDocumentDoesNotExist.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {ReceiptsWhereDocumentDoesNotExist.Count.ToString("N0")} receipts where the document does not exist in MelriBex:")
                sb.AppendLine()
                ' The sort uses LineNumber, so entries follow the order of the source file and not
                ' the order of Receipts.
                For Each nonExistentDocumentReceipt In ReceiptsWhereDocumentDoesNotExist.OrderBy(Function(r) r.LineNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {nonExistentDocumentReceipt.DocumentNumber}")
                    sb.AppendLine($"{vbTab}Line Number: {nonExistentDocumentReceipt.LineNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                hasCriticalIssues = True
            End If
            If ReceiptsWhereInstrumentDoesNotExist.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {ReceiptsWhereInstrumentDoesNotExist.Count.ToString("N0")} receipts where the instrument does not exist in MelriBex:")
                sb.AppendLine()
                For Each nonExistentInstrumentReceipt In ReceiptsWhereInstrumentDoesNotExist.OrderBy(Function(r) r.LineNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {nonExistentInstrumentReceipt.DocumentNumber}")
                    ' When both instrument flags are true, the receipt gets two lines labelled
                    ' "Instrument:", the name first and then the code. When neither is true, no
                    ' instrument line is printed.
                    If IsInstrumentNameFieldMapped Then
                        sb.AppendLine($"{vbTab}Instrument: {nonExistentInstrumentReceipt.InstrumentName}")
                    End If
                    If IsInstrumentCodeFieldMapped Then
                        sb.AppendLine($"{vbTab}Instrument: {nonExistentInstrumentReceipt.InstrumentCode}")
                    End If
                    sb.AppendLine($"{vbTab}Line Number: {nonExistentInstrumentReceipt.LineNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                hasCriticalIssues = True
            End If
            If ReceiptsWhereMappedInstrumentDoesNotMatchDocumentInstrument.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {ReceiptsWhereMappedInstrumentDoesNotMatchDocumentInstrument.Count.ToString("N0")} receipts where the provided instrument does not match the actual instrument in MelriBex:")
                sb.AppendLine()
                For Each receipt In ReceiptsWhereMappedInstrumentDoesNotMatchDocumentInstrument.OrderBy(Function(r) r.LineNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {receipt.DocumentNumber}")
                    ' Only the mapped instrument values that exist are printed. DocumentInstrument
                    ' below is printed for every mismatched receipt, so the two can be compared.
                    If IsInstrumentNameFieldMapped Then
                        sb.AppendLine($"{vbTab}Mapped Instrument Name: {receipt.InstrumentName}")
                    End If
                    If IsInstrumentCodeFieldMapped Then
                        sb.AppendLine($"{vbTab}Mapped Instrument Code: {receipt.InstrumentCode}")
                    End If
                    sb.AppendLine($"{vbTab}Document Instrument: {receipt.DocumentInstrument}")
                    sb.AppendLine($"{vbTab}Line Number: {receipt.LineNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                hasCriticalIssues = True
            End If
            If ReceiptsWhereCustomerDoesNotExist.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {ReceiptsWhereCustomerDoesNotExist.Count.ToString("N0")} receipts where the customer does not exist in MelriBex:")
                sb.AppendLine()
                For Each nonExistentCustomerReceipt In ReceiptsWhereCustomerDoesNotExist.OrderBy(Function(r) r.LineNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {nonExistentCustomerReceipt.DocumentNumber}")
                    sb.AppendLine($"{vbTab}Customer: {nonExistentCustomerReceipt.CustomerName}")
                    sb.AppendLine($"{vbTab}Line Number: {nonExistentCustomerReceipt.LineNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                hasCriticalIssues = True
            End If
            If ReceiptsWhereErrorOccurredDuringProcessing.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {ReceiptsWhereErrorOccurredDuringProcessing.Count.ToString("N0")} receipts where an error occurred during processing:")
                sb.AppendLine()
                ' The full exception text goes into the file, so a multi-line message spreads over
                ' several lines inside its entry.
                For Each exceptionReceipt In ReceiptsWhereErrorOccurredDuringProcessing.OrderBy(Function(r) r.LineNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {exceptionReceipt.DocumentNumber}")
                    sb.AppendLine($"{vbTab}Line Number: {exceptionReceipt.LineNumber}")
                    sb.AppendLine($"{vbTab}Error: {exceptionReceipt.ProcessingExceptionText}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                hasCriticalIssues = True
            End If
            ' Reached with False only when all five queries were empty. The file is still written,
            ' holding the header and this one line.
            If hasCriticalIssues = False Then
                sb.AppendLine("***** There were no critical issues found *****")
            End If
            Common.WriteAllTextToFile(sb.ToString(), selectedTargetFile)
        End Sub

        ''' <summary>
        ''' Reports a single category: receipts whose total is missing or zero, the same test as the
        ''' last summary line. Unlike the critical report, it orders entries by DocumentNumber and
        ''' prints only that number.
        ''' </summary>
        Protected Sub WriteNonCriticalResults(args As DataIntegrationWizard.Args.DataIntegrationWizardArgs)
            Dim nonCriticalIssuesFileName As String
            If args.IsValidating Then
                nonCriticalIssuesFileName = $"{validate_receipt_data_non_critical_issues_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Else
                nonCriticalIssuesFileName = $"{process_receipt_data_non_critical_issues_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            End If
            Dim selectedTargetFile = System.IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, nonCriticalIssuesFileName)
            Dim sb As New Text.StringBuilder
            Dim hasIssues As Boolean
            Dim formattedText As String = System.Text.RegularExpressions.Regex.Replace(Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
            sb.AppendLine(formattedText)
            ' The same predicate is run three times (Any, count, listing), so the check, the count
            ' and the list always agree on the same Receipts.
            If Receipts.Any(Function(r) r.ChargeTotal Is Nothing OrElse r.ChargeTotal = 0) Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {Receipts.Where(Function(r) r.ChargeTotal Is Nothing OrElse r.ChargeTotal = 0).Count.ToString("N0")} receipts with no charge total or a charge total of $0.00:")
                sb.AppendLine()
                ' Sorting here uses DocumentNumber rather than LineNumber, so documents in this
                ' file do not follow source-file order.
                For Each wholeDocumentReceipt In Receipts.Where(Function(r) r.ChargeTotal Is Nothing OrElse r.ChargeTotal = 0).ToList.OrderBy(Function(r) r.DocumentNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {wholeDocumentReceipt.DocumentNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                hasIssues = True
            End If
            ' Without any zero or missing totals, the file holds only the header and this line. It
            ' is still written, so one file of each type exists per run.
            If hasIssues = False Then
                sb.AppendLine("***** There were no non-critical issues found *****")
            End If
            Common.WriteAllTextToFile(sb.ToString(), selectedTargetFile)
        End Sub

#End Region

    End Class

End Namespace

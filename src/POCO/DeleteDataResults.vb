Imports System.Text
Imports DocuPro.Common.POCO
Imports DocuPro.Services

Namespace POCO
    ''' <summary>
    ''' Permanently deletes the documents that a data file names, in the department chosen in the
    ''' settings, and writes the "Delete Data" summary. While validating nothing is deleted; the
    ''' summary then lists what would be.
    ''' </summary>
    Public Class DeleteDataResults
        ''' <summary>
        ''' The validation and delete summaries use different base names, so a validation run and a
        ''' delete run that start in the same second write to separate files.
        ''' </summary>
        Private Const validate_delete_data_summary_file_name As String = "Validate Delete Data - Summary"
        Private Const delete_data_summary_file_name As String = "Delete Data - Summary"

        ''' <summary>
        ''' When True, ProcessDataFileLine never calls DeleteDocument and records every existing
        ''' document as deleted, and ReportDeleteDataResults uses the validation file name and
        ''' heading.
        ''' </summary>
        Public Property IsValidating As Boolean
        ''' <summary>
        ''' Only ReportDeleteDataResults reads this, and nothing in this class sets it, so the
        ''' report shows 0 unless the caller assigns it.
        ''' </summary>
        Public Property LinesInFile As Integer
        ''' <summary>
        ''' Each list holds the recorded text with its source line number, kept in processing order,
        ''' and the report prints the entries in that order. DeletedDocumentNumbers is also the
        ''' duplicate check in ProcessDataFileLine.
        ''' </summary>
        Public Property DeletedDocumentNumbers As New List(Of StringIntegerContainer)
        Public Property DocumentsNotFound As New List(Of StringIntegerContainer)
        Public Property LinesWithoutDocumentNumbers As New List(Of StringIntegerContainer)
        Public Property DocumentsWithErrors As New List(Of StringIntegerContainer)

        Private Property UserSettings As DataIntegrationWizardSettings
        Private Property DocumentService As DocumentService
        Private Property DocumentNumberFieldIndex As Integer

        ''' <summary>
        ''' Single throws if no mapped field points at the document number, or if more than one
        ''' does, so a bad mapping fails before any line is read.
        ''' </summary>
        Public Sub New(dbConnectionString As String, wizardSettings As DataIntegrationWizardSettings)
            UserSettings = wizardSettings
            DocumentService = New DocumentService(dbConnectionString)
            ' The document number must be mapped; it is the only field a delete reads.
            DocumentNumberFieldIndex = UserSettings.MappedFieldSettings.MappedFields.Single(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.DocNumber).FieldIndex
        End Sub

        ''' <summary>
        ''' Deletes the line's document once; later lines naming a deleted document are passed over.
        ''' </summary>
        Public Sub ProcessDataFileLine(dataFileLine As String, lineNumber As Integer, onFinalLine As Boolean)
            ' Blank lines return before anything is recorded, so they appear in no section and are
            ' not counted as lines without a document number.
            If String.IsNullOrWhiteSpace(dataFileLine) Then Exit Sub
            Dim fieldValues() As String = Helpers.ImportHelpers.SplitDelimitedLine(dataFileLine, UserSettings.SharedSettingsPage1.DataFileDelimiter)
            ' A short line gives an empty number instead of an index error. For example, with
            ' index 3 and a comma delimiter, "a,b" splits into 2 values; 2 > 3 is False, so the
            ' line is listed as having no document number.
            Dim documentNumber As String = If(fieldValues.Length > DocumentNumberFieldIndex, fieldValues(DocumentNumberFieldIndex).Trim(), String.Empty)

            If String.IsNullOrWhiteSpace(documentNumber) Then
                LinesWithoutDocumentNumbers.Add(New StringIntegerContainer(dataFileLine, lineNumber))
            ElseIf Not DeletedDocumentNumbers.Any(Function(d) d.StringValue.Equals(documentNumber, StringComparison.OrdinalIgnoreCase)) Then
                ' The duplicate test compares without case, so "ab1" after a deleted "AB1" is
                ' skipped with no entry. Numbers that were not found or that failed are not in
                ' that list, so every repeat is looked up and recorded again.
                If Not DocumentService.DoesDocumentExist(documentNumber, UserSettings.SharedSettingsPage1.DepartmentId) Then
                    DocumentsNotFound.Add(New StringIntegerContainer(documentNumber, lineNumber))
                Else
                    ' A non-blank return from DeleteDocument is taken as the failure message.
                    ' While validating, the empty string sends the document to the deleted list
                    ' with no call.
                    Dim errorText As String = If(IsValidating, String.Empty, DocumentService.DeleteDocument(documentNumber, UserSettings.SharedSettingsPage1.DepartmentId))
                    If String.IsNullOrWhiteSpace(errorText) Then
                        DeletedDocumentNumbers.Add(New StringIntegerContainer(documentNumber, lineNumber))
                    Else
                        DocumentsWithErrors.Add(New StringIntegerContainer($"{documentNumber}: {errorText}", lineNumber))
                    End If
                End If
            End If
        End Sub

        Public Sub ReportDeleteDataResults(args As Args.DataIntegrationWizardArgs, startTime As Date, endTime As Date)
            ' yyyyMMddHHmmss uses a 24-hour clock, so a run started at 2:05:09 PM ends in
            ' "140509.txt". Two runs of the same kind started in the same second get the same file
            ' name.
            Dim fileName As String = $"{If(IsValidating, validate_delete_data_summary_file_name, delete_data_summary_file_name)}_{startTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim sb As New StringBuilder
            sb.AppendLine(System.Text.RegularExpressions.Regex.Replace(Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, startTime, endTime), "<.*?>", String.Empty))
            sb.AppendLine($"Number of lines in source file (includes header): {LinesInFile.ToString("N0")}")
            _AppendSection(sb, If(IsValidating, "Documents that will be deleted", "Documents deleted"), DeletedDocumentNumbers)
            _AppendSection(sb, "Documents not found", DocumentsNotFound)
            _AppendSection(sb, "Lines without a document number", LinesWithoutDocumentNumbers)
            _AppendSection(sb, "Documents that could not be deleted", DocumentsWithErrors)
            Core.Common.WriteAllTextToFile(sb.ToString(), IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName))
        End Sub

        ''' <summary>
        ''' Writes a blank separator, the title with its count, then one tab-indented row per item
        ''' in list order, each with the line number and the text.
        ''' </summary>
        Private Sub _AppendSection(sb As StringBuilder, title As String, items As List(Of StringIntegerContainer))
            sb.AppendLine()
            sb.AppendLine($"{title}: {items.Count.ToString("N0")}")
            For Each item In items
                sb.AppendLine($"{vbTab}Line Number: {item.IntegerValue}{vbTab}{item.StringValue}")
            Next
        End Sub
    End Class
End Namespace

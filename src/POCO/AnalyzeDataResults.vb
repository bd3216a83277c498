' Collects the problems found while analyzing a delimited data file, line by line, and writes them
' out as three plain-text reports. A caller sets ExpectedFieldCount and LinesInFile, then passes
' each data line with its number to AnalyzeDataFileLine. That method either files the line into
' one of the issue lists and stops, or merges its fields into a Document keyed by document number.
' Per-field problems such as out-of-range values, wrong data types, over-long strings and future
' dates are gathered by those Document objects, not here. When the pass ends,
' ReportAnalyzeDataResults records the run times and writes a summary, a critical-issues file and
' a non-critical-issues file into the configured output folder, all stamped with the same start
' time.
Imports System.Text
Imports System.Text.RegularExpressions
Imports DataIntegrationWizard.Core.Common
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Args
Imports DocuPro.Common.Core
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO

Namespace POCO
  ''' <summary>
  ''' Instance state builds up across calls, so one instance serves one pass over one file; nothing
  ''' in this class clears the lists.
  ''' </summary>
  Public Class AnalyzeDataResults
    ''' <summary>
    ''' Base names for the three report files. A 14-digit start-time stamp is appended to each,
    ''' after an underscore for the summary and after a space for the other two.
    ''' </summary>
    Private Const analyze_data_summary_file_name As String = "Analyze Data - Summary"
    Private Const analyze_data_critical_issues_file_name As String = "Analyze Data - Critical Issues"
    Private Const analyze_data_non_critical_issues_file_name As String = "Analyze Data - Non Critical Issues"

#Region "Property Procedures"

    ''' <summary>
    ''' Filled only when a line splits into more fields than ExpectedFieldCount; such lines go no
    ''' further in the analysis.
    ''' </summary>
    Public Property LinesWithExtraFields As New List(Of LineWithIncorrectFieldCount)

    Public Property LinesWithMissingFields As New List(Of LineWithIncorrectFieldCount)

    ''' <summary>
    ''' Set by the caller, not counted here; the summary prints it as the total including the header
    ''' row.
    ''' </summary>
    Public Property LinesInFile As Integer

    ''' <summary>
    ''' One entry per distinct document number, compared ignoring case, within the configured
    ''' department. Every non-duplicate line that has a document number is merged into its entry.
    ''' </summary>
    Public Property Documents As New List(Of Document)

    ''' <summary>
    ''' Trimmed text of each line that passed the checks and was not a duplicate. It is the lookup set for
    ''' duplicate detection.
    ''' </summary>
    Public Property Lines As New List(Of String)

    ''' <summary>
    ''' One entry per repeated line text, created on the first repeat; _CheckForDuplicateLine shows
    ''' how occurrences and line numbers are counted.
    ''' </summary>
    Public Property DuplicateLines As New List(Of DataIntegrationDuplicateLine)

    Public Property LinesWithoutDocumentNumbers As New List(Of StringIntegerContainer)

    Public Property LinesWithoutInstrumentNames As New List(Of StringIntegerContainer)

    ''' <summary>
    ''' Set by the caller before lines are analyzed, and every line's field count must equal it
    ''' exactly. A value of zero would send every non-blank line to the extra-fields list, since
    ''' Split always returns at least one element.
    ''' </summary>
    Public Property ExpectedFieldCount As Integer

    ''' <summary>
    ''' Holds the raw text and line number of lines that are empty or whitespace only.
    ''' </summary>
    Public Property LinesThatAreBlank As New List(Of StringIntegerContainer)

    ''' <summary>
    ''' Zero-based column of the mapped instrument name, or -1 when no column is mapped. A value of
    ''' -1 makes every line use the default instrument name from the settings and hides the
    ''' instrument count in the summary.
    ''' </summary>
    Public Property InstrumentNameFieldIndex As Integer

    ''' <summary>
    ''' Set only by ReportAnalyzeDataResults. The writers use StartTime for the file-name stamp, so
    ''' they must not run before it is set.
    ''' </summary>
    Private Property StartTime As Date

    Private Property EndTime As Date

    ''' <summary>
    ''' Zero-based column holding the document number, taken from the mapping in the constructor.
    ''' </summary>
    Private Property DocumentNumberFieldIndex As Integer

    Private Property ConnectionString As String

    Private Property UserSettings As DataIntegrationWizardSettings

    ''' <summary>
    ''' Resolves the two column indexes once from the mapped fields. SingleOrDefault throws when
    ''' more than one mapping targets the same field, and returns Nothing when none does.
    ''' </summary>
    Public Sub New(ByVal dbConnectionString As String, ByVal wizardSettings As DataIntegrationWizardSettings)

      UserSettings = wizardSettings
      ConnectionString = dbConnectionString

      Dim documentNumberField As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DocNumber)

      Dim instrumentNameField As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentName)

      ' The document-number mapping is treated as required: its index is read directly, while a
      ' missing instrument-name mapping is turned into -1.
      DocumentNumberFieldIndex = documentNumberField.FieldIndex
      InstrumentNameFieldIndex = If(instrumentNameField IsNot Nothing, instrumentNameField.FieldIndex, -1)

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Classifies one line in a fixed order: blank, wrong field count, missing document number,
    ''' then duplicate. The first three end processing of the line, so such a line lands in exactly
    ''' one issue list and never reaches duplicate detection or a Document. A missing instrument
    ''' name is recorded but does not stop the line.
    ''' </summary>
    Public Sub AnalyzeDataFileLine(ByVal dataFileLine As String, ByVal lineNumber As Integer)

      ' A line made only of spaces or tabs counts as blank, and it is stored with its original
      ' untrimmed text.
      If String.IsNullOrWhiteSpace(dataFileLine.Trim()) Then
        LinesThatAreBlank.Add(New StringIntegerContainer(dataFileLine, lineNumber))
        Exit Sub
      End If

      ' The setting holds either the literal delimiter or the word vbtab in any letter case, which
      ' stands for a tab character.
      Dim fields As String() = dataFileLine.Split(If(UserSettings.SharedSettingsPage1.DataFileDelimiter.Equals("vbtab", StringComparison.OrdinalIgnoreCase), vbTab, UserSettings.SharedSettingsPage1.DataFileDelimiter))

      Dim documentNumber As String = String.Empty
      Dim instrumentName As String = String.Empty

      ' Example: with ExpectedFieldCount 5, a line splitting into 7 parts goes to
      ' LinesWithExtraFields and one splitting into 3 goes to LinesWithMissingFields. Both entries
      ' keep the expected and actual counts for the critical report.
      If fields.Length <> ExpectedFieldCount Then

        'Over 1 extra field
        If fields.Length > ExpectedFieldCount Then
          LinesWithExtraFields.Add(New LineWithIncorrectFieldCount With {.LineNumber = lineNumber, .LineText = dataFileLine, .ExpectedFieldCount = ExpectedFieldCount, .ActualFieldCount = fields.Length})
        Else
          'Lines with 1 or more than 1 field missing
          LinesWithMissingFields.Add(New LineWithIncorrectFieldCount With {.LineNumber = lineNumber, .LineText = dataFileLine, .ExpectedFieldCount = ExpectedFieldCount, .ActualFieldCount = fields.Length})
        End If

        Exit Sub

      End If

      If fields.Length >= DocumentNumberFieldIndex Then
        documentNumber = fields(DocumentNumberFieldIndex).Trim()
      End If

      ' The value is trimmed first, so a document number made only of spaces is treated as absent.
      If String.IsNullOrWhiteSpace(documentNumber) Then
        LinesWithoutDocumentNumbers.Add(New StringIntegerContainer(dataFileLine, lineNumber))
        Exit Sub
      End If

      'Instrument name
      If InstrumentNameFieldIndex >= 0 AndAlso fields.Length >= InstrumentNameFieldIndex Then
        instrumentName = fields(InstrumentNameFieldIndex).Trim()
      Else
        instrumentName = UserSettings.SharedSettingsPage1.InstrumentName
      End If

      ' Recorded only as a non-critical issue; the line still goes on to duplicate detection and
      ' document merging.
      If String.IsNullOrWhiteSpace(instrumentName) Then
        LinesWithoutInstrumentNames.Add(New StringIntegerContainer(dataFileLine, lineNumber))
      End If

      ' Runs only for lines that passed the earlier checks, so the lookup set holds only
      ' well-formed lines that have a document number.
      Dim isDuplicateLine As Boolean = _CheckForDuplicateLine(dataFileLine, lineNumber)

      If isDuplicateLine = False Then

        'Update or Create a new DataIntegrationDocument
        Dim doc As Document = Documents.SingleOrDefault(Function(d) d.DocumentEntity.DocumentNumber.Equals(documentNumber, StringComparison.OrdinalIgnoreCase) AndAlso d.DocumentEntity.DepartmentId = UserSettings.SharedSettingsPage1.DepartmentId)

        If doc IsNot Nothing Then
          doc.AnalyzeFieldValues(fields, lineNumber)
        Else
          ' Created with empty city and subdivision lists, then given this line's fields exactly
          ' as an existing document would be.
          Dim newDoc As New Document(documentNumber, UserSettings, ConnectionString, New List(Of CityEntity), New List(Of SubdivisionEditItem))

          Documents.Add(newDoc)

          newDoc.AnalyzeFieldValues(fields, lineNumber)

        End If

      End If

    End Sub

    ''' <summary>
    ''' Entry point after the last line is analyzed. It makes sure the output folder exists, stores
    ''' the run's start and end times for the headers and file stamps, then writes the summary,
    ''' critical and non-critical files in that order.
    ''' </summary>
    Public Sub ReportAnalyzeDataResults(ByVal args As DataIntegrationWizardArgs, ByVal processStartTime As Date, ByVal processEndTime As Date)
      ' The writers take the results as a parameter, but they are passed this same instance.
      Dim results As AnalyzeDataResults = Me

      ' CreateDirectory also builds any missing parent folders of the output path.
      If Not IO.Directory.Exists(UserSettings.SharedSettingsPage1.OutputFileFolder) Then
        IO.Directory.CreateDirectory(UserSettings.SharedSettingsPage1.OutputFileFolder)
      End If

      ' Must come before the writers, which read StartTime for their file names and both times for
      ' the header text.
      StartTime = processStartTime
      EndTime = processEndTime

      Call _WriteAnalyzeDataSummaryResults(args, results)

      Call _WriteAnalyzeDataCriticalIssueResults(args, results)

      Call _WriteAnalyzeDataNonCriticalIssueResults(args, results)

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Writes the non-critical file, with sections for missing instrument names, future dates,
    ''' duplicate lines, blank lines and over-long strings. Each section is framed by star lines and
    ''' appears only when it has entries.
    ''' </summary>
    Private Sub _WriteAnalyzeDataNonCriticalIssueResults(ByVal args As DataIntegrationWizardArgs, ByVal results As AnalyzeDataResults)

      If results Is Nothing OrElse UserSettings Is Nothing Then
        Exit Sub
      End If

      ' The format gives year, month, day, hour, minute and second as 14 digits, so a run started
      ' at 14:05:09 ends in 140509 before .txt. Runs started within the same second get the same
      ' name.
      Dim fileName As String = $"{analyze_data_non_critical_issues_file_name} {StartTime.ToString("yyyyMMddHHmmss")}.txt"
      Dim text As StringBuilder = New StringBuilder()
      Dim fullPath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)
      ' Starts False, and each section that writes something sets it. An issue-free run therefore
      ' still produces a file, holding the header and a single no-issues line.
      Dim hasInformationToWrite As Boolean

      ' Anything between angle brackets is stripped from the shared header text. The lazy .*?
      ' removes each tag on its own instead of everything from the first < to the last >.
      Dim formattedText As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)

      text.AppendLine(formattedText)

      If results.LinesWithoutInstrumentNames.Any() Then

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {results.LinesWithoutInstrumentNames.Count.ToString("N0")} lines where the instrument name is mapped but not supplied:")
        text.AppendLine()

        ' Entries are listed in line-number order, whatever order they were found in.
        For Each line As StringIntegerContainer In results.LinesWithoutInstrumentNames.OrderBy(Function(r) r.IntegerValue).ToList()

          text.AppendLine($"{vbTab}Line Number: {line.IntegerValue}")
          text.AppendLine($"{vbTab}Line Text: {line.StringValue}")
          text.AppendLine()

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      ' Only documents with at least one future-date field are listed. They are sorted by document
      ' number as text, so 10 sorts before 9.
      If results.Documents.Any(Function(d) d.FieldsContainingFutureDates.Any()) Then

        Dim orderedDocs As List(Of Document) = results.Documents.Where(Function(d) d.FieldsContainingFutureDates.Any()).OrderBy(Function(d) d.DocumentEntity.DocumentNumber).ToList()
        ' The heading count is the total of field entries across those documents, so a document
        ' with three future dates adds three.
        Dim numberOfFutureDateFields As Integer = orderedDocs.Sum(Function(d) d.FieldsContainingFutureDates.Count)

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {numberOfFutureDateFields.ToString("N0")} date fields where the value contains a future date:")
        text.AppendLine()

        For Each document As Document In orderedDocs

          text.AppendLine($"{vbTab}Document Number: {document.DocumentEntity.DocumentNumber}")
          ' The department always comes from the settings, since every document was matched
          ' against that one department.
          text.AppendLine($"{vbTab}Department: {UserSettings.SharedSettingsPage1.DepartmentName}")

          For Each field As DataIntegrationWizardFutureDateField In document.FieldsContainingFutureDates.OrderBy(Function(r) r.LineNumber).ToList()

            text.AppendLine($"{vbTab}{vbTab}Line Number: {field.LineNumber}")
            text.AppendLine($"{vbTab}{vbTab}Field: {EnumHelpers.GetEnumDescription(field.MelriBexField)}")
            text.AppendLine($"{vbTab}{vbTab}Field Value: {field.FieldValue}")
            text.AppendLine()

          Next

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If
      If results.DuplicateLines.Any Then

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {results.DuplicateLines.Count.ToString("N0")} duplicated lines:")
        text.AppendLine()

        For Each dupeLine As DataIntegrationDuplicateLine In results.DuplicateLines

          text.AppendLine($"{vbTab}Line Text: {dupeLine.LineText}")
          text.AppendLine($"{vbTab}Number of times duplicated: {dupeLine.NumberOfOccurrences}")
          text.AppendLine($"{vbTab}Duplicated on lines: ")

          For Each lineNumber In dupeLine.LineNumbers

            text.AppendLine($"{vbTab}{vbTab}{lineNumber}")

          Next

          text.AppendLine()

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      If results.LinesThatAreBlank.Any Then

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {results.LinesThatAreBlank.Count.ToString("N0")} blank lines:")
        text.AppendLine()

        For Each blankLine As StringIntegerContainer In results.LinesThatAreBlank.OrderBy(Function(r) r.IntegerValue).ToList()

          text.AppendLine($"{vbTab}Line Number: {blankLine.IntegerValue}")

        Next

        text.AppendLine()

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      ' Same layout as the future-date section, with the allowed maximum and the truncated value
      ' also shown for each field.
      If results.Documents.Any(Function(d) d.FieldsThatExceedMaxLength.Any()) Then

        Dim orderedDocs As List(Of Document) = results.Documents.Where(Function(d) d.FieldsThatExceedMaxLength.Any()).OrderBy(Function(d) d.DocumentEntity.DocumentNumber).ToList()
        Dim numberOfValueOutOfRangeFields As Integer = orderedDocs.Sum(Function(d) d.FieldsThatExceedMaxLength.Count)

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {numberOfValueOutOfRangeFields.ToString("N0")} lines that contain fields where the string value exceeds the max length allowed by the database:")
        text.AppendLine()

        For Each document As Document In orderedDocs

          text.AppendLine($"{vbTab}Document Number: {document.DocumentEntity.DocumentNumber}")
          text.AppendLine($"{vbTab}Department: {UserSettings.SharedSettingsPage1.DepartmentName}")

          For Each field As DataIntegrationWizardFieldThatExceedsMaxLength In document.FieldsThatExceedMaxLength.OrderBy(Function(r) r.LineNumber).ToList()

            text.AppendLine($"{vbTab}{vbTab}Line Number: {field.LineNumber}")
            text.AppendLine($"{vbTab}{vbTab}Field: {EnumHelpers.GetEnumDescription(field.MelriBexField)}")
            text.AppendLine($"{vbTab}{vbTab}Max Length: {field.MaxLength}")
            text.AppendLine($"{vbTab}{vbTab}Field Value: {field.FieldValue}")
            text.AppendLine($"{vbTab}{vbTab}Truncated Value: {field.TruncatedValue}")
            text.AppendLine()

          Next

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      If Not hasInformationToWrite Then
        text.AppendLine("***** There were no non-critical issues found *****")
      End If

      WriteAllTextToFile(text.ToString(), fullPath)

    End Sub

    ''' <summary>
    ''' Writes the critical file, with sections for field-count mismatches, missing document
    ''' numbers, out-of-range values and wrong data types. It uses the same section-per-issue layout
    ''' as the non-critical file.
    ''' </summary>
    Private Sub _WriteAnalyzeDataCriticalIssueResults(ByVal args As DataIntegrationWizardArgs, ByVal results As AnalyzeDataResults)

      Dim fileName As String = $"{analyze_data_critical_issues_file_name} {StartTime.ToString("yyyyMMddHHmmss")}.txt"
      Dim fullPath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)
      Dim text As StringBuilder = New StringBuilder()
      Dim hasInformationToWrite As Boolean

      Dim formattedText As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)

      text.AppendLine(formattedText)

      If results.LinesWithMissingFields.Any() Then

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {results.LinesWithMissingFields.Count.ToString("N0")} lines with missing fields:")
        text.AppendLine()

        For Each line As LineWithIncorrectFieldCount In results.LinesWithMissingFields.OrderBy(Function(r) r.LineNumber).ToList()

          text.AppendLine($"{vbTab}Line Number: {line.LineNumber}")
          text.AppendLine($"{vbTab}Line Text: {line.LineText}")
          text.AppendLine($"{vbTab}Expected Field Count: {line.ExpectedFieldCount}")
          text.AppendLine($"{vbTab}Actual Field Count: {line.ActualFieldCount}")
          text.AppendLine()

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      If results.LinesWithExtraFields.Any() Then

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {results.LinesWithExtraFields.Count.ToString("N0")} lines with extra fields:")
        text.AppendLine()

        For Each line As LineWithIncorrectFieldCount In results.LinesWithExtraFields.OrderBy(Function(r) r.LineNumber).ToList()

          text.AppendLine($"{vbTab}Line Number: {line.LineNumber}")
          text.AppendLine($"{vbTab}Line Text: {line.LineText}")
          text.AppendLine($"{vbTab}Expected Field Count: {line.ExpectedFieldCount}")
          text.AppendLine($"{vbTab}Actual Field Count: {line.ActualFieldCount}")
          text.AppendLine()

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      ' Lines listed here passed the field-count check but had a blank document-number column.
      If results.LinesWithoutDocumentNumbers.Any() Then

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {results.LinesWithoutDocumentNumbers.Count.ToString("N0")} lines missing the document number:")
        text.AppendLine()

        For Each line As StringIntegerContainer In results.LinesWithoutDocumentNumbers.OrderBy(Function(r) r.IntegerValue).ToList()

          text.AppendLine($"{vbTab}Line Number: {line.IntegerValue}")
          text.AppendLine($"{vbTab}Line Text: {line.StringValue}")
          text.AppendLine()

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      ' Per-field problems come from the Documents, so lines rejected earlier for a wrong count or
      ' no document number never contribute here.
      If results.Documents.Any(Function(d) d.FieldsWithValueOutOfRange.Any()) Then

        Dim orderedDocs As List(Of Document) = results.Documents.Where(Function(d) d.FieldsWithValueOutOfRange.Any()).OrderBy(Function(d) d.DocumentEntity.DocumentNumber).ToList()
        Dim numberOfValueOutOfRangeFields As Integer = orderedDocs.Sum(Function(d) d.FieldsWithValueOutOfRange.Count)

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {numberOfValueOutOfRangeFields.ToString("N0")} lines that contain fields where the value is outside of the acceptable range:")
        text.AppendLine()

        For Each document As Document In orderedDocs

          text.AppendLine($"{vbTab}Document Number: {document.DocumentEntity.DocumentNumber}")
          text.AppendLine($"{vbTab}Department: {UserSettings.SharedSettingsPage1.DepartmentName}")

          For Each field As DataIntegrationWizardValueOutOfRangeFields In document.FieldsWithValueOutOfRange.OrderBy(Function(r) r.LineNumber).ToList()

            text.AppendLine($"{vbTab}{vbTab}Line Number: {field.LineNumber}")
            text.AppendLine($"{vbTab}{vbTab}Field: {EnumHelpers.GetEnumDescription(field.MelriBexField)}")
            text.AppendLine($"{vbTab}{vbTab}Minimum Allowed Value: {field.MinimumAllowedValue}")
            text.AppendLine($"{vbTab}{vbTab}Maximum Allowed Value: {field.MaximumAllowedValue}")
            text.AppendLine($"{vbTab}{vbTab}Field Value: {field.FieldValue}")
            text.AppendLine()

          Next

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      If results.Documents.Any(Function(d) d.FieldsWithInvalidDataTypes.Any()) Then

        Dim orderedDocs As List(Of Document) = results.Documents.Where(Function(d) d.FieldsWithInvalidDataTypes.Any()).OrderBy(Function(d) d.DocumentEntity.DocumentNumber).ToList()
        Dim numberOfInvalidTypeFields As Integer = orderedDocs.Sum(Function(d) d.FieldsWithInvalidDataTypes.Count)

        text.AppendLine("*******************************************************************************")
        text.AppendLine()
        text.AppendLine($"There were {numberOfInvalidTypeFields.ToString("N0")} lines that contain fields where the value does not match the expected data type:")
        text.AppendLine()

        For Each document As Document In orderedDocs

          text.AppendLine($"{vbTab}Document Number: {document.DocumentEntity.DocumentNumber}")
          text.AppendLine($"{vbTab}Department: {UserSettings.SharedSettingsPage1.DepartmentName}")

          For Each field As DataIntegrationWizardFieldWithInvalidDataType In document.FieldsWithInvalidDataTypes.OrderBy(Function(r) r.LineNumber).ToList()

            text.AppendLine($"{vbTab}{vbTab}Line Number: {field.LineNumber}")
            text.AppendLine($"{vbTab}{vbTab}Field: {EnumHelpers.GetEnumDescription(field.MelriBexField)}")
            text.AppendLine($"{vbTab}{vbTab}Expected Data Type: {field.DataType}")
            text.AppendLine($"{vbTab}{vbTab}Field Value: {field.FieldValue}")
            text.AppendLine()

          Next

        Next

        text.AppendLine("*******************************************************************************")
        text.AppendLine()

        hasInformationToWrite = True

      End If

      ' When no section was written, the file still gets a single line saying no critical issues
      ' were found.
      If Not hasInformationToWrite Then
        text.AppendLine("***** There were no critical issues found *****")
      End If

      WriteAllTextToFile(text.ToString(), fullPath)

    End Sub

    ''' <summary>
    ''' Writes the counts-only summary. Unlike the other two files, its name joins the base name and
    ''' the stamp with an underscore.
    ''' </summary>
    Private Sub _WriteAnalyzeDataSummaryResults(ByVal args As DataIntegrationWizardArgs, ByVal results As AnalyzeDataResults)

      If results Is Nothing OrElse UserSettings Is Nothing Then
        Exit Sub
      End If

      Dim fileName As String = $"{analyze_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
      Dim text As StringBuilder = New StringBuilder()
      Dim fullPath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)

      Dim formattedText As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)

      text.AppendLine(formattedText)
      ' LinesInFile comes from the caller, so it need not equal the sum of the lists counted
      ' below.
      text.AppendLine($"Number of lines in source file (includes header): {results.LinesInFile.ToString("N0")}")
      text.AppendLine($"Number of documents found in source files: {results.Documents.Count.ToString("N0")}")

      text.AppendLine()
      text.AppendLine("******************* Critical Issues - Must be fixed before moving on *******************")
      text.AppendLine()
      text.AppendLine($"Number of lines with missing fields (count does not match 1st row): {results.LinesWithMissingFields.Count.ToString("N0")}")
      text.AppendLine($"Number of lines with extra fields (count does not match 1st row): {results.LinesWithExtraFields.Count.ToString("N0")}")
      text.AppendLine($"Number of lines without Document Numbers: {results.LinesWithoutDocumentNumbers.Count.ToString("N0")}")
      ' Field-level counts are summed over all documents. Each entry is one field on one line, so
      ' a single line can add several.
      text.AppendLine($"Number of fields with values outside the allowed range: {results.Documents.Sum(Function(d) d.FieldsWithValueOutOfRange.Count).ToString("N0")}")
      text.AppendLine($"Number of fields with data not matching the expected data type: {results.Documents.Sum(Function(d) d.FieldsWithInvalidDataTypes.Count).ToString("N0")}")
      text.AppendLine()
      text.AppendLine("****************************************************************************************")
      text.AppendLine()
      text.AppendLine("******************* Non Critical Issues - Proceed with caution *******************")
      text.AppendLine()
      text.AppendLine($"Number of string fields that exceed the max length: {results.Documents.Sum(Function(d) d.FieldsThatExceedMaxLength.Count).ToString("N0")}")
      text.AppendLine($"Number of date fields with dates occurring in the future: {results.Documents.Sum(Function(d) d.FieldsContainingFutureDates.Count).ToString("N0")}")
      ' This is the number of distinct repeated texts, not the number of repeated lines; a text
      ' seen three times adds one.
      text.AppendLine($"Number of lines duplicated: {results.DuplicateLines.Count.ToString("N0")}")
      text.AppendLine($"Number of blank lines: {results.LinesThatAreBlank.Count.ToString("N0")}")

      ' The instrument count is printed only when an instrument-name column is mapped.
      If results.InstrumentNameFieldIndex >= 0 Then
        text.AppendLine($"Number of lines without the mapped instrument (name): {results.LinesWithoutInstrumentNames.Count.ToString("N0")}")
      End If

      text.AppendLine()
      text.AppendLine("****************************************************************************************")

      WriteAllTextToFile(text.ToString(), fullPath)

    End Sub

    ''' <summary>
    ''' Returns True when the trimmed text was already seen, and records the repeat; otherwise it
    ''' adds the trimmed text to Lines and returns False. Lines.Contains compares exactly, so lines
    ''' differing only in letter case are not duplicates. It also scans the whole list, so the cost
    ''' grows with the number of distinct lines.
    ''' </summary>
    Private Function _CheckForDuplicateLine(ByVal line As String, ByVal lineNumber As Integer) As Boolean

      If Lines.Contains(line.Trim) Then

        ' The existing entry is found by the untrimmed text, ignoring case; SingleOrDefault throws
        ' if two entries ever matched.
        Dim dupeLine As DataIntegrationDuplicateLine = DuplicateLines.SingleOrDefault(Function(item) item.LineText.Equals(line, StringComparison.OrdinalIgnoreCase))

        If dupeLine Is Nothing Then

          ' The first repeat starts the count at 1 with its own line number. The first
          ' occurrence's line number is not stored, because that line went to Lines instead.
          dupeLine = New DataIntegrationDuplicateLine With {.LineText = line, .NumberOfOccurrences = 1}

          dupeLine.LineNumbers.Add(lineNumber)
          DuplicateLines.Add(dupeLine)
        Else
          dupeLine.NumberOfOccurrences += 1
          dupeLine.LineNumbers.Add(lineNumber)
        End If

        Return True

      Else

        Lines.Add(line.Trim)

      End If

      Return False

    End Function

#End Region

  End Class

End Namespace

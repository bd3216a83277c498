' Writes a processing result out as a Word .docx report and returns the saved file's path.
' BuildResultsDocx is the only public entry point. It first stores the settings and the connection
' string in fields, then makes sure the heading styles exist. It then appends, separated by
' page-break characters, a title page, a TOC field, an executive summary, critical and
' non-critical findings, exceptions and a configuration appendix. The section builders read the
' two stored fields, so they only work during a BuildResultsDocx call that has set them. All
' content is added between BeginUpdate and EndUpdate, and fields are updated last so the TOC is
' built from the finished headings.
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DocuPro.Common.Core.EnumHelpers
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Models.Import
Imports DataIntegrationWizard.POCO

Namespace Core
Public Class SupportingTableReporter

    ''' <summary>
    ''' Each BuildResultsDocx call overwrites both fields, so they hold only the most recent call's
    ''' values. The section builders read Step1Choice and SharedSettingsPage1 from the settings, so
    ''' calling them before the fields are set would dereference Nothing.
    ''' </summary>
    Private Property _persistedData As DataIntegrationWizardSettings
    Private _connectionString As String

    ''' <summary>
    ''' Builds a structured Word document (.docx) with headers, table of contents,
    ''' summary, issues by severity, and exceptions. Uses Native text insertion
    ''' (no HTML) for reliable TOC/heading generation.
    ''' </summary>
    Public Function BuildResultsDocx(result As ProcessingResult, outputDirectory As String, sourceFilePath As String, persistedData As DataIntegrationWizardSettings, connectionString As String) As String
        ' These must be stored before any section builder runs, because the issue tables and the
        ' appendix read the fields instead of taking parameters.
        _persistedData = persistedData
        _connectionString = connectionString
        ' A blank or whitespace-only directory falls back to C:\Logs.
        Dim outputDir = If(String.IsNullOrWhiteSpace(outputDirectory), "C:\Logs", outputDirectory)
        ' The name is Operation_EntityFriendlyName_ plus a local timestamp to the second. For
        ' example, an Import for an entity named Lots gives Import_Lots_yyyyMMdd_HHmmss.docx with
        ' the current digits filled in.
        Dim fileName = $"{result.Operation}_{result.EntityFriendlyName}_{DateTime.Now:yyyyMMdd_HHmmss}.docx"
        Dim filePath = Path.Combine(outputDir, fileName)


        ' CreateDirectory also creates any missing parent folders.
        If Not Directory.Exists(outputDir) Then
            Directory.CreateDirectory(outputDir)
        End If

        ' The server is disposed when the Using block ends, after the file has been saved.
        Using server As New RichEditDocumentServer()
            Dim document As DevExpress.XtraRichEdit.API.Native.Document = server.Document
            ' Styles are prepared before any text so that later lookups by name in AppendParagraph
            ' find them. A missing style there leaves the paragraph unstyled rather than failing.
            EnsureHeadingStyles(document)

            ' BeginUpdate batches all edits. The Finally guarantees the matching EndUpdate even if
            ' a section builder throws, and the exception still propagates to the caller.
            document.BeginUpdate()
            Try
                ' ─── Title page ─────────────────────────────────────────
                Dim titleRange = document.AppendText($"{result.Operation} Results — {result.EntityFriendlyName}")
                ' No line break has been appended yet, so the last paragraph is the one holding
                ' the title text.
                Dim titlePara = document.Paragraphs(document.Paragraphs.Count - 1)
                ' Level 0 keeps the title out of the TOC, which only collects outline levels 1 and
                ' 2.
                titlePara.OutlineLevel = 0

                ' Character formatting is applied to the returned range between
                ' BeginUpdateCharacters and EndUpdateCharacters, and the two calls must stay
                ' paired.
                Dim titleProps = document.BeginUpdateCharacters(titleRange)
                titleProps.FontSize = 16
                titleProps.ForeColor = Color.FromArgb(54, 95, 145)
                document.EndUpdateCharacters(titleProps)
                ' The first line break ends the title paragraph and the second leaves an empty
                ' paragraph before the metadata lines.
                document.AppendText(Environment.NewLine)
                document.AppendText(Environment.NewLine)

                ' The generation time uses the general date/time pattern of the current culture.
                AppendParagraph(document, "Normal", $"Generated: {DateTime.Now:G}")
                ' Only the file name is shown, without its directory.
                AppendParagraph(document, "Normal", $"Source File: {Path.GetFileName(sourceFilePath)}")
                ' Page break
                InsertPageBreak(document)

                ' ─── Table of Contents ──────────────────────────────────
                Dim tocTitleRange = document.AppendText("Table of Contents")
                document.AppendText(Environment.NewLine)
                Dim tocTitlePara = document.Paragraphs(document.Paragraphs.Count - 1)
                ' This paragraph is kept at level 0, like the title, so the contents heading does
                ' not list itself among the TOC entries.
                tocTitlePara.OutlineLevel = 0
                Dim tocTitleProps = document.BeginUpdateCharacters(tocTitleRange)
                tocTitleProps.FontSize = 16
                tocTitleProps.ForeColor = Color.FromArgb(54, 95, 145)
                ' Bold is cleared explicitly so the heading stays regular weight regardless of the
                ' surrounding formatting.
                tocTitleProps.Bold = False
                document.EndUpdateCharacters(tocTitleProps)
                document.AppendText(Environment.NewLine)
                ' The TOC field is inserted empty here. It is filled only by UpdateAllFields,
                ' after every heading below has been appended.
                InsertTocField(document)

                ' Page break
                InsertPageBreak(document)

                ' ─── 1. Executive Summary ───────────────────────────────
                AppendParagraph(document, "Heading 1", "Executive Summary")
                ' AppendParagraph has already ended the heading paragraph, so this adds an empty
                ' paragraph between the heading and the summary table.
                document.AppendText(Environment.NewLine)
                AppendSummaryTable(document, result)

                ' Page break
                InsertPageBreak(document)

                ' ─── 2. Findings — Critical ─────────────────────────────
                AppendParagraph(document, "Heading 1", $"Findings — {GetEnumDescription(SeverityLevel.Critical)}")
                ' The heading text comes from the enum description, so changing a SeverityLevel
                ' description changes both this section title and its TOC entry.
                document.AppendText(Environment.NewLine)

                ' When this severity has no issues the builder writes "No issues found.", so the
                ' heading always has content under it.
                AppendIssuesBySeverity(document, result, SeverityLevel.Critical)

                ' Page break
                InsertPageBreak(document)

                ' ─── 3. Findings — NonCritical ──────────────────────────
                AppendParagraph(document, "Heading 1", $"Findings — {GetEnumDescription(SeverityLevel.NonCritical)}")
                document.AppendText(Environment.NewLine)

                AppendIssuesBySeverity(document, result, SeverityLevel.NonCritical)

                ' Page break
                InsertPageBreak(document)

                ' ─── 4. Exceptions ──────────────────────────────────────
                AppendParagraph(document, "Heading 1", "Exceptions")
                document.AppendText(Environment.NewLine)

                ' Exceptions are listed in the order the result holds them, unlike issues, which
                ' are sorted by category and line.
                AppendExceptionsTable(document, result)

                ' Page break
                InsertPageBreak(document)

                ' ─── 5. Appendix — Configuration Recap ──────────────────
                AppendParagraph(document, "Heading 1", "Appendix")
                document.AppendText(Environment.NewLine)

                ' The appendix reads _persistedData and _connectionString, which were set at the
                ' top of this method.
                AppendConfigurationRecap(document, result)
            Finally
                document.EndUpdate()
            End Try

            ' Update fields (generates TOC entries)
            document.UpdateAllFields()

            ' Fields are updated after EndUpdate and before saving, so the saved file contains
            ' populated TOC entries rather than an empty field. The OpenXml format matches the
            ' .docx extension.
            server.SaveDocument(filePath, DocumentFormat.OpenXml)
        End Using

        ' The returned value is the combined output directory and generated file name.
        Return filePath
    End Function

#Region " Heading Styles "

    ''' <summary>
    ''' Ensures that "Heading 1" and "Heading 2" paragraph styles exist
    ''' so TOC fields and navigation work correctly.
    ''' </summary>
    Private Sub EnsureHeadingStyles(document As DevExpress.XtraRichEdit.API.Native.Document)
        ' Remove direct formatting overrides from "Normal"
        Dim normalStyle = document.ParagraphStyles("Normal")
        ' Each style lookup is checked for Nothing before use, so a template without that style is
        ' simply skipped.
        If normalStyle IsNot Nothing Then
            normalStyle.OutlineLevel = 0 ' Remove direct outline level override
        End If

        ' Remove direct formatting overrides from "Title"
        Dim titleStyle = document.ParagraphStyles("Title")
        If titleStyle IsNot Nothing Then
            titleStyle.OutlineLevel = 0 ' Remove direct outline level override
        End If

        ' When absent, TOC Title is created at level 0. An existing one is also forced to level 0
        ' so its paragraphs never become TOC entries.
        Dim tocTitleStyle = document.ParagraphStyles("TOC Title")
        If tocTitleStyle Is Nothing Then
            tocTitleStyle = document.ParagraphStyles.CreateNew()
            tocTitleStyle.Name = "TOC Title"
            tocTitleStyle.FontSize = 16
            tocTitleStyle.ForeColor = Color.FromArgb(54, 95, 145)
            tocTitleStyle.OutlineLevel = 0
            document.ParagraphStyles.Add(tocTitleStyle)
        Else
            tocTitleStyle.OutlineLevel = 0
        End If


        ' Ensure "Heading 1" style exists
        Dim heading1Style = document.ParagraphStyles("Heading 1")
        ' Heading 1 must be at outline level 1 and Heading 2 at level 2 to fall inside the TOC
        ' field's \o "1-2" range. Existing styles keep their fonts but have their level
        ' overwritten.
        If heading1Style Is Nothing Then
            heading1Style = document.ParagraphStyles.CreateNew()
            heading1Style.Name = "Heading 1"
            heading1Style.FontSize = 16
            heading1Style.ForeColor = Color.FromArgb(54, 95, 145)
            heading1Style.OutlineLevel = 1
            document.ParagraphStyles.Add(heading1Style)
        Else
            heading1Style.OutlineLevel = 1
        End If


        ' Ensure "Heading 2" style exists
        Dim heading2Style = document.ParagraphStyles("Heading 2")
        ' Heading 2 is created at 14 pt, against 16 pt for Heading 1, and sits at TOC level 2.
        If heading2Style Is Nothing Then
            heading2Style = document.ParagraphStyles.CreateNew()
            heading2Style.Name = "Heading 2"
            heading2Style.FontSize = 14
            heading2Style.ForeColor = Color.FromArgb(54, 95, 145)
            heading2Style.OutlineLevel = 2
            document.ParagraphStyles.Add(heading2Style)
        Else
            heading2Style.OutlineLevel = 2
        End If


    End Sub


#End Region

#Region " Content Helpers "

    ''' <summary>
    ''' Appends a paragraph with the specified style name.
    ''' </summary>
    Private Sub AppendParagraph(document As DevExpress.XtraRichEdit.API.Native.Document, styleName As String, text As String)
        ' The text is appended first so that the last paragraph is the one containing it when the
        ' style is applied.
        Dim range = document.AppendText(text)
        Dim para = document.Paragraphs(document.Paragraphs.Count - 1)
        Dim style = document.ParagraphStyles(styleName)
        ' An unknown style name leaves the paragraph in whatever style it already had, without
        ' raising an error.
        If style IsNot Nothing Then para.Style = style
        ' The trailing line break starts a fresh paragraph so the next append does not join this
        ' one.
        document.AppendText(Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Inserts a page break at the end of the document.
    ''' </summary>
    Private Sub InsertPageBreak(document As DevExpress.XtraRichEdit.API.Native.Document)
        ' Insert text containing a page break character at the end
        document.InsertText(document.Range.End, Chr(12))
    End Sub

    ''' <summary>
    ''' Inserts a Word TOC field that will auto-populate from Heading 1 and Heading 2 styles.
    ''' </summary>
    Private Sub InsertTocField(document As DevExpress.XtraRichEdit.API.Native.Document)
        ' The field is inserted at the very end of the document, so it sits after the TOC heading.
        Dim pos = document.Range.End
        ' \o "1-2" gathers paragraphs at outline levels 1 and 2, and \h makes each entry a
        ' hyperlink to its heading.
        document.Fields.Create(pos, "TOC \o ""1-2"" \h")
        ' A line break after the field gives the following page break its own paragraph.
        document.AppendText(Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Hides password values in a connection string.
    ''' </summary>
    Private Function MaskConnectionString(connectionString As String) As String
        ' Null and empty strings are returned unchanged.
        If String.IsNullOrEmpty(connectionString) Then Return connectionString
        ' Case-insensitive match on a password or pwd key, then =, then a value. The value is
        ' double-quoted, single-quoted, or runs up to the next semicolon or double quote. The key
        ' keeps its original spelling and the value becomes five asterisks, e.g.
        ' Server=db;Pwd='a;b';User=x becomes Server=db;Pwd=*****;User=x. The \b anchor means a key
        ' like OldPwd is not matched, and spaces around = are dropped in the output.
        Return Regex.Replace(connectionString, "(?i)\b(password|pwd)\s*=\s*(""[^""]*""|'[^']*'|[^;""]*)", "$1=*****")
    End Function

#End Region

#Region " Section Builders "

    ''' <summary>
    ''' Appends the Executive Summary table.
    ''' </summary>
    Private Sub AppendSummaryTable(document As DevExpress.XtraRichEdit.API.Native.Document, result As ProcessingResult)
        ' Determine row count based on operation
        Dim rowCount As Integer
        ' The row count must equal the rows filled below. Analyze uses records, critical,
        ' non-critical and exceptions (4 rows), while Validate and Import add two record-count
        ' rows (6). Any other operation gets a 4-row table with only the first row filled.
        Select Case result.Operation
            Case ImportOperation.Analyze : rowCount = 4
            Case ImportOperation.Validate : rowCount = 6
            Case ImportOperation.Import : rowCount = 6
            Case Else : rowCount = 4
        End Select

        Dim pos = document.Range.End
        ' The table has two columns: a label and its value.
        Dim table = document.Tables.Create(pos, rowCount, 2)

        Dim row As Integer = 0
        SetCellText(document, table, row, 0, "Records in File")
        SetCellText(document, table, row, 1, result.Summary.RecordCountInFile.ToString())
        row += 1

        Select Case result.Operation
            Case ImportOperation.Analyze
                ' Severity counts are recomputed from the Issues list each time rather than taken
                ' from stored totals.
                Dim critical = result.Issues.Where(Function(i) i.Severity = SeverityLevel.Critical).Count
                SetCellText(document, table, row, 0, $"{GetEnumDescription(SeverityLevel.Critical)} Issues")
                SetCellText(document, table, row, 1, critical.ToString())
                row += 1

                Dim nonCritical = result.Issues.Where(Function(i) i.Severity = SeverityLevel.NonCritical).Count
                SetCellText(document, table, row, 0, $"{GetEnumDescription(SeverityLevel.NonCritical)} Issues")
                SetCellText(document, table, row, 1, nonCritical.ToString())
                row += 1

                SetCellText(document, table, row, 0, "Exceptions")
                SetCellText(document, table, row, 1, result.Exceptions.Count.ToString())

            Case ImportOperation.Validate
                SetCellText(document, table, row, 0, "Records That Would Be Added")
                ' A null count is shown as 0 through GetValueOrDefault. The same applies to the
                ' other nullable summary counts below.
                SetCellText(document, table, row, 1, result.Summary.RecordCountWouldAdd.GetValueOrDefault().ToString())
                row += 1

                SetCellText(document, table, row, 0, "Records That Would Not Be Added")
                SetCellText(document, table, row, 1, result.Summary.RecordCountWouldNotAdd.GetValueOrDefault().ToString())
                row += 1

                Dim critical = result.Issues.Where(Function(i) i.Severity = SeverityLevel.Critical).Count
                SetCellText(document, table, row, 0, $"{GetEnumDescription(SeverityLevel.Critical)} Issues")
                SetCellText(document, table, row, 1, critical.ToString())
                row += 1

                Dim nonCritical = result.Issues.Where(Function(i) i.Severity = SeverityLevel.NonCritical).Count
                SetCellText(document, table, row, 0, $"{GetEnumDescription(SeverityLevel.NonCritical)} Issues")
                SetCellText(document, table, row, 1, nonCritical.ToString())
                row += 1

                SetCellText(document, table, row, 0, "Exceptions")
                SetCellText(document, table, row, 1, result.Exceptions.Count.ToString())

            Case ImportOperation.Import
                SetCellText(document, table, row, 0, "Records That Were Added")
                SetCellText(document, table, row, 1, result.Summary.RecordCountAdded.GetValueOrDefault().ToString())
                row += 1

                SetCellText(document, table, row, 0, "Records That Were Not Added")
                SetCellText(document, table, row, 1, result.Summary.RecordCountNotAdded.GetValueOrDefault().ToString())
                row += 1

                Dim critical = result.Issues.Where(Function(i) i.Severity = SeverityLevel.Critical).Count
                SetCellText(document, table, row, 0, $"{GetEnumDescription(SeverityLevel.Critical)} Issues")
                SetCellText(document, table, row, 1, critical.ToString())
                row += 1

                Dim nonCritical = result.Issues.Where(Function(i) i.Severity = SeverityLevel.NonCritical).Count
                SetCellText(document, table, row, 0, $"{GetEnumDescription(SeverityLevel.NonCritical)} Issues")
                SetCellText(document, table, row, 1, nonCritical.ToString())
                row += 1

                SetCellText(document, table, row, 0, "Exceptions")
                SetCellText(document, table, row, 1, result.Exceptions.Count.ToString())
        End Select

        document.CaretPosition = document.Range.End

    End Sub

    ''' <summary>
    ''' Appends issues of a given severity grouped by category, each with its own table.
    ''' </summary>
    Private Sub AppendIssuesBySeverity(document As DevExpress.XtraRichEdit.API.Native.Document, result As ProcessingResult, severity As SeverityLevel)
        ' The filtered list is materialized once so the empty check and the grouping work on the
        ' same list.
        Dim issues = result.Issues.Where(Function(i) i.Severity = severity).ToList()

        ' With no matching issues the section gets a single Normal paragraph and no table.
        If issues.Count = 0 Then
            AppendParagraph(document, "Normal", "No issues found.")
            Return
        End If

        ' Categories are ordered by key using the default string comparison. Each category becomes
        ' a bold label followed by its own table.
        Dim grouped = issues.GroupBy(Function(i) i.Category).OrderBy(Function(g) g.Key)

        For Each group In grouped
            ' Category heading
            Dim catRange = document.AppendText(group.Key)
            ' The paragraph is located from the range start because no line break has been
            ' appended after the label yet.
            Dim catPara = document.Paragraphs.Get(catRange.Start)
            If catPara IsNot Nothing Then
                ' The label is forced to Normal at level 0, so it looks like a heading through its
                ' character formatting but is not collected by the TOC.
                catPara.OutlineLevel = 0
                Dim normalStyle = document.ParagraphStyles("Normal")
                If normalStyle IsNot Nothing Then catPara.Style = normalStyle
            End If
            Dim catProps = document.BeginUpdateCharacters(catRange)
            catProps.Bold = True
            catProps.FontSize = 11
            catProps.ForeColor = Color.Black
            document.EndUpdateCharacters(catProps)
            document.AppendText(Environment.NewLine)

            ' Table for this category's issues
            Dim tablePos = document.Range.End
            ' Rows within a category are sorted by line number, and the table gets one extra row
            ' for the header. For example, 3 issues give a 4-row table with data in rows 1 to 3.
            Dim issueList = group.OrderBy(Function(i) i.LineNumber).ToList()

            ' Critical issues get 4 columns. Every other severity gets 6, adding the value from
            ' the file and the adjusted value.
            If severity = SeverityLevel.Critical Then
                Dim t3 = document.Tables.Create(tablePos, issueList.Count + 1, 4)
                SetCellText(document, t3, 0, 0, "Line #")
                SetCellText(document, t3, 0, 1, "Field")
                SetCellText(document, t3, 0, 2, "Message")
                SetCellText(document, t3, 0, 3, "Raw Line")
                For k As Integer = 0 To issueList.Count - 1
                    Dim issue = issueList(k)
                    Dim row = k + 1
                    Dim friendlyFieldName = GetFriendlyFieldName(issue.FieldName, result.MappedFields)

                    ' For subdivision imports, the "Legal: " and "Subdivisions: " prefixes are
                    ' removed from the display name wherever they occur. A name with neither
                    ' prefix passes through unchanged.
                    If _persistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                        friendlyFieldName = friendlyFieldName.Replace("Legal: ", String.Empty).Replace("Subdivisions: ", String.Empty)
                    End If

                    SetCellText(document, t3, row, 0, issue.LineNumber.ToString())
                    SetCellText(document, t3, row, 1, friendlyFieldName)
                    ' A null message or raw line becomes an empty cell.
                    SetCellText(document, t3, row, 2, If(issue.Message, ""))
                    SetCellText(document, t3, row, 3, If(issue.RawLine, ""))
                Next
            Else
                Dim t6 = document.Tables.Create(tablePos, issueList.Count + 1, 6)
                SetCellText(document, t6, 0, 0, "Line #")
                SetCellText(document, t6, 0, 1, "Field")
                SetCellText(document, t6, 0, 2, "File Value")
                SetCellText(document, t6, 0, 3, "Truncated Value")
                SetCellText(document, t6, 0, 4, "Message")
                SetCellText(document, t6, 0, 5, "Raw Line")
                For k As Integer = 0 To issueList.Count - 1
                    Dim issue = issueList(k)
                    Dim row = k + 1
                    Dim friendlyFieldName = GetFriendlyFieldName(issue.FieldName, result.MappedFields)

                    If _persistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                        friendlyFieldName = friendlyFieldName.Replace("Legal: ", String.Empty).Replace("Subdivisions: ", String.Empty)
                    End If

                    SetCellText(document, t6, row, 0, issue.LineNumber.ToString())
                    SetCellText(document, t6, row, 1, friendlyFieldName)
                    ' ProvidedValue fills the File Value column and AdjustedValue fills Truncated
                    ' Value, and nulls become empty cells.
                    SetCellText(document, t6, row, 2, If(issue.ProvidedValue, ""))
                    SetCellText(document, t6, row, 3, If(issue.AdjustedValue, ""))
                    SetCellText(document, t6, row, 4, If(issue.Message, ""))
                    SetCellText(document, t6, row, 5, If(issue.RawLine, ""))
                Next
            End If

            ' A paragraph after each table separates it from the next category label.
            document.AppendText(Environment.NewLine)
            document.CaretPosition = document.Range.End
        Next
    End Sub

    ''' <summary>
    ''' Gets the human-readable field name from mapped fields,
    ''' or returns the raw field name if no mapping exists.
    ''' </summary>
    Private Function GetFriendlyFieldName(fieldName As String, mappedFields As List(Of DataIntegrationWizardMappedField)) As String
        ' A null or empty name gives an empty cell rather than a raw value.
        If String.IsNullOrEmpty(fieldName) Then
            Return String.Empty
        End If

        ' Without any mappings, the raw file field name is returned.
        If mappedFields Is Nothing OrElse mappedFields.Count = 0 Then
            Return fieldName
        End If

        ' The file column name is matched ignoring case, and the first hit wins if several
        ' mappings share a name. For example, "lot" matches a mapping on "LOT".
        Dim mappedField = mappedFields.FirstOrDefault(Function(mf) String.Equals(mf.FileFieldName, fieldName, StringComparison.OrdinalIgnoreCase))

        ' A field that matched no mapping, or matched one with no MappedMelriBexField, falls back
        ' to the raw file field name.
        If mappedField IsNot Nothing AndAlso mappedField.MappedMelriBexField IsNot Nothing Then
            ' The mapped field value is cast to the enum, and the enum's description becomes the
            ' display name.
            Dim enumValue As DataIntegrationWizardMelriBexFields = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields)
            Return GetEnumDescription(enumValue)
        Else
            Return fieldName
        End If
    End Function

    ''' <summary>
    ''' Appends the exceptions table (or "No exceptions occurred." if empty).
    ''' </summary>
    Private Sub AppendExceptionsTable(document As DevExpress.XtraRichEdit.API.Native.Document, result As ProcessingResult)
        ' An empty list produces only the message, with no table and no stack trace section.
        If result.Exceptions.Count = 0 Then
            AppendParagraph(document, "Normal", "No exceptions occurred.")
            Return
        End If

        Dim pos = document.Range.End
        ' The table has one header row plus one row per exception, e.g. 2 exceptions give 3 rows.
        Dim table = document.Tables.Create(pos, result.Exceptions.Count + 1, 3)
        SetCellText(document, table, 0, 0, "Line #")
        SetCellText(document, table, 0, 1, "Message")
        SetCellText(document, table, 0, 2, "Raw Line")

        For i As Integer = 0 To result.Exceptions.Count - 1
            Dim ex = result.Exceptions(i)
            Dim row = i + 1
            SetCellText(document, table, row, 0, ex.LineNumber.ToString())
            SetCellText(document, table, row, 1, If(ex.ExceptionMessage, ""))
            SetCellText(document, table, row, 2, If(ex.RawLine, ""))
        Next

        document.CaretPosition = document.Range.End

        ' This paragraph separates the table from the stack trace paragraphs that follow.
        document.AppendText(Environment.NewLine)

        ' Append stack traces
        If result.Exceptions.Any(Function(ex) Not String.IsNullOrWhiteSpace(ex.StackTrace)) Then
            ' The Stack Traces label is written only when at least one exception has a non-blank
            ' trace. Exceptions without one are skipped, so each printed trace is preceded by its
            ' own line number.
            AppendParagraph(document, "Normal", "Stack Traces")
            For Each ex In result.Exceptions
                If Not String.IsNullOrWhiteSpace(ex.StackTrace) Then
                    AppendParagraph(document, "Normal", $"Line {ex.LineNumber}:")
                    AppendParagraph(document, "Normal", ex.StackTrace)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends a configuration recap: connection string, table, fields, etc.
    ''' </summary>
    Private Sub AppendConfigurationRecap(document As DevExpress.XtraRichEdit.API.Native.Document, result As ProcessingResult)
        ' This method reads _persistedData and _connectionString from BuildResultsDocx, so it must
        ' run inside that call.
        AppendParagraph(document, "Normal", $"Table Name: {result.TableName}")
        AppendParagraph(document, "Normal", $"Entity Friendly Name: {result.EntityFriendlyName}")
        ' The connection string goes through MaskConnectionString, so password values appear as
        ' asterisks in the report.
        AppendParagraph(document, "Normal", $"Connection String: {MaskConnectionString(_connectionString)}")

        ' Add file settings
        AppendParagraph(document, "Normal", $"File has headers: {_persistedData.SharedSettingsPage1.DataFileHasHeaders}")
        AppendParagraph(document, "Normal", $"File delimiter: {_persistedData.SharedSettingsPage1.DataFileDelimiter}")

        ' Add the required fields found in the configuration
        If result.RequiredFields IsNot Nothing AndAlso result.RequiredFields.Count > 0 Then
            ' Required fields and duplicate rules are printed only when their lists are non-empty.
            ' Indentation comes from leading spaces, not list formatting.
            AppendParagraph(document, "Normal", "Required Fields:")
            For Each reqField In result.RequiredFields
                AppendParagraph(document, "Normal", $"  - {reqField}")
            Next
        End If

        ' Add the duplicate rules found in the configuration (if any)
        If result.DuplicateRules IsNot Nothing AndAlso result.DuplicateRules.Count > 0 Then
            AppendParagraph(document, "Normal", "Duplicate Rules:")
            For Each rule In result.DuplicateRules
                AppendParagraph(document, "Normal", $"  - {rule.RuleName}")

                ' A rule's match fields are joined with a comma and space on one line under the
                ' rule name.
                If rule.MatchFields IsNot Nothing AndAlso rule.MatchFields.Count > 0 Then
                    AppendParagraph(document, "Normal", $"    Match Fields: {String.Join(", ", rule.MatchFields)}")
                End If
            Next
        End If

        ' Add mapped fields summary
        AppendParagraph(document, "Normal", $"Mapped Fields Count: {result.MappedHeadersCount}")

        ' MappedHeadersCount is printed as given. The list below skips mappings without a
        ' MappedMelriBexField, so the count and the number of listed lines can differ.
        If result.MappedFields IsNot Nothing AndAlso result.MappedFields.Count > 0 Then
            AppendParagraph(document, "Normal", "Mapped Fields:")
            For Each mf In result.MappedFields
                If mf.MappedMelriBexField IsNot Nothing Then
                    Dim enumValue As DataIntegrationWizardMelriBexFields = CType(mf.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields)

                    Dim fieldName As String

                    ' This uses the same prefix stripping as the issue tables, applied only for
                    ' subdivision imports.
                    If _persistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                        fieldName = GetEnumDescription(enumValue).Replace("Legal: ", String.Empty).Replace("Subdivisions: ", String.Empty)
                    Else
                        fieldName = GetEnumDescription(enumValue)
                    End If

                    ' Each line shows the file column name, an arrow, then the display name.
                    AppendParagraph(document, "Normal", $"  - {mf.FileFieldName} → {fieldName}")
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sets the text of a table cell.
    ''' </summary>
    Private Sub SetCellText(document As DevExpress.XtraRichEdit.API.Native.Document, table As Table, row As Integer, col As Integer, text As String)
        ' Row and column are zero-based, and row 0 is the header in every table built here.
        Dim cellRange = table.Rows(row).Cells(col).Range
        ' The text is inserted at the start of the empty cell's range.
        document.InsertText(cellRange.Start, text)

        ' Apply Normal style to the cell paragraph
        Dim cellPara = document.Paragraphs.Get(cellRange.Start)
        ' The cell paragraph is reset to Normal at level 0, so table text stays out of the TOC
        ' regardless of the style the cell started with.
        If cellPara IsNot Nothing Then
            cellPara.OutlineLevel = 0 ' Remove direct outline level override
            Dim normalStyle = document.ParagraphStyles("Normal")
            If normalStyle IsNot Nothing Then cellPara.Style = normalStyle
        End If
    End Sub

#End Region

End Class
End Namespace

' Collects the results of validating a delimited receipt data file and writes them out as three
' plain-text reports. The caller passes each line, in order, to AnalyzeDataFileLine. Each line is
' filed as blank, wrong field count, duplicate or missing its document number, or else merged into
' a Receipt keyed by its document number. Receipt-level problems come from filters over Receipts
' and from lists held by the base class. After the last line, ReportAnalyzeReceiptResults stamps
' the run times and writes the summary, non-critical and critical files. The issue lists and the
' private Lines lookup build up across calls and nothing in this class clears them, so each
' instance covers a single analysis pass.
Imports DocuPro.Common.POCO

Namespace POCO
Public Class AnalyzeReceiptResults
	Inherits ProcessReceiptsResultsBase

#Region "Class Level Variables"

	''' <summary>
	''' Base names for the three report files; each writer appends the run's StartTime as 14 digits
	''' (year through seconds) and ".txt", so two runs started in the same second produce the same
	''' file names.
	''' </summary>
	Private Const analyze_receipts_summary_file_name As String = "Analyze Receipt Data - Summary"
	Private Const analyze_receipts_critical_issues_file_name As String = "Analyze Receipt Data - Critical Issues"
	Private Const analyze_receipts_non_critical_issues_file_name As String = "Analyze Receipt Data - Non Critical Issues"

#End Region

#Region "Public Properties"

	Public Property LinesThatAreBlank As New List(Of StringIntegerContainer)
	''' <summary>
	''' Holds one item per repeated line text, matched ignoring case, and records only the repeats,
	''' never the first occurrence of the text.
	''' </summary>
	Public Property DuplicateLines As New List(Of DuplicateLineValidationItem)
	Public Property LinesWithoutDocumentNumbers As New List(Of StringIntegerContainer)
	''' <summary>
	''' Like the next two properties, this runs a fresh filter over Receipts on every access and
	''' returns a new list, so the result reflects receipts added since the last call.
	''' </summary>
	Public ReadOnly Property ReceiptsWithoutInstrumentNames As List(Of Receipt)
		Get
			Return Receipts.Where(Function(r) r.IsMissingInstrumentNameOrCode).ToList
		End Get
	End Property
	Public ReadOnly Property ReceiptsWithoutChargeTotal As List(Of Receipt)
		Get
			Return Receipts.Where(Function(r) r.IsMissingChargeTotal).ToList
		End Get
	End Property
	Public ReadOnly Property ReceiptsWithInvalidChargeTotal As List(Of Receipt)
		Get
			Return Receipts.Where(Function(r) r.HasInvalidChargeTotal).ToList
		End Get
	End Property
	''' <summary>
	''' Holds the trimmed text of every non-blank line with the right field count that was not itself a
	''' repeat. It is the lookup for duplicate detection. List.Contains scans the whole list, so
	''' each check costs time in proportion to the lines kept so far.
	''' </summary>
	Private Property Lines As New List(Of String)

#End Region

#Region "Constructors"

	''' <summary>
	''' The issue lists start empty and are filled only by AnalyzeDataFileLine.
	''' </summary>
	Public Sub New(dbConnectionString As String, wizardSettings As DataIntegrationWizardSettings)
		MyBase.New(dbConnectionString, wizardSettings)
	End Sub

#End Region

#Region "Public Methods"

	''' <summary>
	''' Classifies one raw line and stops at the first category that applies, in this order: blank,
	''' wrong field count, duplicate, missing document number, then valid receipt data. Line numbers
	''' are stored as given, so the caller decides whether they start at 0 or 1.
	''' </summary>
	Public Sub AnalyzeDataFileLine(dataFileLine As String, lineNumber As Integer)
		' A line of only spaces or tabs counts as blank, and its original untrimmed text is kept.
		If String.IsNullOrWhiteSpace(dataFileLine.Trim) Then
			LinesThatAreBlank.Add(New StringIntegerContainer(dataFileLine, lineNumber))
			Exit Sub
		End If

		' The setting "vbtab" in any letter case selects a tab; any other setting goes through
		' CChar, which keeps only its first character, so a setting of ",;" would split on commas
		' only.
		Dim fields As String() = dataFileLine.Split(CChar(If(UserSettings.SharedSettingsPage1.DataFileDelimiter.Equals("vbtab", StringComparison.OrdinalIgnoreCase), vbTab, UserSettings.SharedSettingsPage1.DataFileDelimiter)))

		' Lines with the wrong field count return before the duplicate check, so they are never
		' added to Lines; two identical malformed lines are both listed here and neither appears
		' as a duplicate.
		If fields.Length <> ExpectedFieldCount Then
			If fields.Length > ExpectedFieldCount Then
				'Extra fields
				LinesWithExtraFields.Add(New LineWithIncorrectFieldCount() With {.LineNumber = lineNumber, .LineText = dataFileLine, .ExpectedFieldCount = ExpectedFieldCount, .ActualFieldCount = fields.Length})
				Exit Sub
			Else
				'Missing fields
				LinesWithMissingFields.Add(New LineWithIncorrectFieldCount() With {.LineNumber = lineNumber, .LineText = dataFileLine, .ExpectedFieldCount = ExpectedFieldCount, .ActualFieldCount = fields.Length})
				Exit Sub
			End If
		End If

		' The duplicate check runs before the document number check, so if a line lacking a
		' document number is repeated, only its first occurrence is listed as missing the number
		' and the later ones are listed as duplicates.
		Dim lineIsDuplicated As Boolean = _CheckForDuplicateLine(dataFileLine, lineNumber)
		If lineIsDuplicated Then Exit Sub

		' Because of the Trim, a document number field containing only spaces is treated as
		' missing.
		Dim documentNumber As String = fields(DocumentNumberFieldIndex).Trim
		If String.IsNullOrWhiteSpace(documentNumber) Then
			'A document number must be provided on every line.
			LinesWithoutDocumentNumbers.Add(New StringIntegerContainer(dataFileLine, lineNumber))
			Exit Sub
		End If

		'Check if document has already been created (when grouping multiple lines into 1).
		Dim documentReceipt As Receipt = Receipts.SingleOrDefault(Function(r) r.DocumentNumber.Equals(documentNumber, StringComparison.OrdinalIgnoreCase))
		If documentReceipt Is Nothing Then
			'Create new document.
			documentReceipt = New Receipt(documentNumber, UserSettings, ConnectionString)
			' The first line of a document is analysed before its receipt joins Receipts; every
			' later line with the same number goes through the Else branch into the existing
			' receipt.
			documentReceipt.AnalyzeReceiptLine(fields, lineNumber)
			Receipts.Add(documentReceipt)
		Else
			documentReceipt.AnalyzeReceiptLine(fields, lineNumber)
		End If

	End Sub

	''' <summary>
	''' Must be called after every line has been analysed, because each report reads the accumulated
	''' lists and counts directly.
	''' </summary>
	Public Sub ReportAnalyzeReceiptResults(args As Args.DataIntegrationWizardArgs, processStartTime As Date, processEndTime As Date)
		If Not IO.Directory.Exists(UserSettings.SharedSettingsPage1.OutputFileFolder) Then IO.Directory.CreateDirectory(UserSettings.SharedSettingsPage1.OutputFileFolder)
		' The times are set before any writer runs because every file name and report title is
		' built from StartTime, and the titles also use EndTime.
		StartTime = processStartTime
		EndTime = processEndTime
		_WriteSummaryResults(args)
		_WriteNonCriticalResults(args)
		_WriteCriticalResults(args)
	End Sub


#End Region

#Region "Private Methods"

	Private Sub _WriteSummaryResults(args As Args.DataIntegrationWizardArgs)
		' Returns without writing the summary when there are no user settings.
		If UserSettings Is Nothing Then Exit Sub

		' The summary name joins the base name and timestamp with an underscore, while the other
		' two reports use a space.
		Dim fileName As String = $"{analyze_receipts_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
		Dim outputFilePath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)

		Dim sb As New Text.StringBuilder
		' The lazy pattern "<.*?>" removes each tag on its own, so "<b>Title</b>" becomes "Title";
		' "." does not match a newline, so a tag that spans lines is left in place.
		Dim reportTitle As String = Text.RegularExpressions.Regex.Replace(Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
		sb.AppendLine(reportTitle)
		' "N0" formats with group separators and no decimals according to the current culture, for
		' example 1234 as "1,234" in en-US.
		sb.AppendLine($"Number of lines in source file (includes header): {LinesInFile.ToString("N0")}")
		sb.AppendLine($"Number of documents found in source files: {Receipts.Count.ToString("N0")}")
		' The two filters below cover a positive total and a missing or zero total, so a receipt
		' with a negative total, such as -5, is counted in neither line and the two counts can add
		' up to less than the document count.
		sb.AppendLine($"Number of documents with Receipt data: {Receipts.Where(Function(r) r.ChargeTotal.HasValue AndAlso r.ChargeTotal.Value > 0).Count.ToString("N0")}")
		sb.AppendLine($"Number of documents without Receipt data (or charge amount is 0): {Receipts.Where(Function(r) Not r.ChargeTotal.HasValue OrElse r.ChargeTotal.Value = 0).Count.ToString("N0")}")
		sb.AppendLine()
		sb.AppendLine("******************* Critical Issues - Must be fixed before moving on *******************")
		sb.AppendLine()
		sb.AppendLine($"Number of lines with missing fields (count does not match 1st row): {LinesWithMissingFields.Count.ToString("N0")}")
		sb.AppendLine($"Number of lines with extra fields (count does not match 1st row): {LinesWithExtraFields.Count.ToString("N0")}")
		sb.AppendLine($"Number of lines without Document Numbers: {LinesWithoutDocumentNumbers.Count.ToString("N0")}")
		sb.AppendLine($"Number of Receipts missing the Customer Name: {ReceiptsMissingCustomerName.Count.ToString("N0")}")
		sb.AppendLine($"Number of Receipts missing the Charge Total: {ReceiptsMissingChargeTotal.Count.ToString("N0")}")
		sb.AppendLine($"Number of Receipts with an invalid Charge Total: {ReceiptsWithInvalidChargeTotal.Count.ToString("N0")}")
		sb.AppendLine()
		sb.AppendLine("****************************************************************************************")
		sb.AppendLine()
		sb.AppendLine("******************* Non Critical Issues - Proceed with caution *******************")
		sb.AppendLine()
		sb.AppendLine($"Number of lines duplicated: {DuplicateLines.Count.ToString("N0")}")
		sb.AppendLine($"Number of blank lines: {LinesThatAreBlank.Count.ToString("N0")}")
		' This count is printed when either the instrument name or the instrument code is mapped,
		' whereas the detailed non-critical section below requires the name to be mapped.
		If IsInstrumentNameFieldMapped OrElse IsInstrumentCodeFieldMapped Then sb.AppendLine($"Number of lines without the mapped Instrument: {ReceiptsMissingInstrument.Count.ToString("N0")}")
		sb.AppendLine($"Number of Documents with a Charge Total of $0.00: {ReceiptsWithZeroAmountChargeTotal.Count.ToString("N0")}")
		sb.AppendLine()
		sb.AppendLine("****************************************************************************************")
		Core.Common.WriteAllTextToFile(sb.ToString, outputFilePath)

	End Sub

	''' <summary>
	''' Each section is added only when its list is non-empty, and somethingWasOutput records
	''' whether any was added so the file never holds only a title.
	''' </summary>
	Private Sub _WriteNonCriticalResults(args As Args.DataIntegrationWizardArgs)

		Dim fileName As String = $"{analyze_receipts_non_critical_issues_file_name} {StartTime.ToString("yyyyMMddHHmmss")}.txt"
		Dim outputFilePath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)

		Dim sb As New Text.StringBuilder
		Dim somethingWasOutput As Boolean
		Dim reportTitle As String = Text.RegularExpressions.Regex.Replace(Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
		sb.AppendLine(reportTitle)

		If IsInstrumentNameFieldMapped AndAlso ReceiptsMissingInstrument.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {ReceiptsMissingInstrument.Count.ToString("N0")} lines where the instrument name is mapped but not supplied:")
			sb.AppendLine()
			' Receipts are listed in the order given by the default string comparer on document
			' number, not in file order.
			For Each r As Receipt In ReceiptsMissingInstrument.OrderBy(Function(rec) rec.DocumentNumber).ToList
				sb.AppendLine($"{vbTab}Document Number: {r.DocumentNumber}")
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If


		If ReceiptsWithZeroAmountChargeTotal.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {ReceiptsWithZeroAmountChargeTotal.Count.ToString("N0")} receipts with a charge total of $0.00:")
			sb.AppendLine()
			For Each r As Receipt In ReceiptsWithZeroAmountChargeTotal.OrderBy(Function(rec) rec.DocumentNumber).ToList
				sb.AppendLine($"{vbTab}Document Number: {r.DocumentNumber}")
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		' Duplicates are listed in the order their first repeat was found, and each entry shows
		' only the line numbers of the repeats.
		If DuplicateLines.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {DuplicateLines.Count.ToString("N0")} duplicated lines:")
			sb.AppendLine()
			For Each item As DuplicateLineValidationItem In DuplicateLines
				sb.AppendLine($"{vbTab}Line Text: {item.LineText}")
				sb.AppendLine($"{vbTab}Number of times duplicated: {item.NumberOfOccurrences}")
				sb.AppendLine($"{vbTab}Duplicated on lines: ")
				For Each lineNumber As Integer In item.LineNumbers
					sb.AppendLine($"{vbTab}{vbTab}{lineNumber}")
				Next
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		If LinesThatAreBlank.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {LinesThatAreBlank.Count.ToString("N0")} blank lines:")
			sb.AppendLine()
			' Blank lines are sorted by line number, and their text is not printed because it
			' contains only whitespace.
			For Each item As StringIntegerContainer In LinesThatAreBlank.OrderBy(Function(r) r.IntegerValue).ToList
				sb.AppendLine($"{vbTab}Line Number: {item.IntegerValue}")
			Next
			sb.AppendLine()
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		' Without this fallback, a clean run would produce a file containing only the title.
		If Not somethingWasOutput Then
			sb.AppendLine("***** There were no non-critical issues found *****")
		End If

		Core.Common.WriteAllTextToFile(sb.ToString, outputFilePath)

	End Sub

	''' <summary>
	''' Writes the critical sections in a fixed order: field-count problems, missing document
	''' numbers, then receipt-level problems. Each section appears only when it has entries, and a
	''' fallback line is written when none do.
	''' </summary>
	Private Sub _WriteCriticalResults(args As Args.DataIntegrationWizardArgs)

		Dim fileName As String = $"{analyze_receipts_critical_issues_file_name} {StartTime.ToString("yyyyMMddHHmmss")}.txt"
		Dim outputFilePath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)

		Dim sb As New Text.StringBuilder
		Dim somethingWasOutput As Boolean
		Dim reportTitle As String = Text.RegularExpressions.Regex.Replace(Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
		sb.AppendLine(reportTitle)

		If LinesWithMissingFields.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {LinesWithMissingFields.Count.ToString("N0")} lines with missing fields:")
			sb.AppendLine()
			' Each entry shows the expected and actual field counts side by side, for example 12
			' expected against 11 actual, which is enough to locate the missing delimiter.
			For Each item As LineWithIncorrectFieldCount In LinesWithMissingFields.OrderBy(Function(r) r.LineNumber).ToList
				sb.AppendLine($"{vbTab}Line Number: {item.LineNumber}")
				sb.AppendLine($"{vbTab}Line Text: {item.LineText}")
				sb.AppendLine($"{vbTab}Expected Field Count: {item.ExpectedFieldCount}")
				sb.AppendLine($"{vbTab}Actual Field Count: {item.ActualFieldCount}")
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		If LinesWithExtraFields.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {LinesWithExtraFields.Count.ToString("N0")} lines with extra fields:")
			sb.AppendLine()
			For Each item As LineWithIncorrectFieldCount In LinesWithExtraFields.OrderBy(Function(r) r.LineNumber).ToList
				sb.AppendLine($"{vbTab}Line Number: {item.LineNumber}")
				sb.AppendLine($"{vbTab}Line Text: {item.LineText}")
				sb.AppendLine($"{vbTab}Expected Field Count: {item.ExpectedFieldCount}")
				sb.AppendLine($"{vbTab}Actual Field Count: {item.ActualFieldCount}")
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		If LinesWithoutDocumentNumbers.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {LinesWithoutDocumentNumbers.Count.ToString("N0")} lines missing the document number:")
			sb.AppendLine()
			For Each item As StringIntegerContainer In LinesWithoutDocumentNumbers.OrderBy(Function(r) r.IntegerValue).ToList
				sb.AppendLine($"{vbTab}Line Number: {item.IntegerValue}")
				sb.AppendLine($"{vbTab}Line Text: {item.StringValue}")
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		If ReceiptsMissingCustomerName.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {ReceiptsMissingCustomerName.Count.ToString("N0")} receipts missing the customer name:")
			sb.AppendLine()
			For Each r As Receipt In ReceiptsMissingCustomerName.OrderBy(Function(rec) rec.DocumentNumber).ToList
				sb.AppendLine($"{vbTab}Document Number: {r.DocumentNumber}")
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		If ReceiptsMissingChargeTotal.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {ReceiptsMissingChargeTotal.Count.ToString("N0")} receipts missing the charge total:")
			sb.AppendLine()
			For Each r As Receipt In ReceiptsMissingChargeTotal.OrderBy(Function(rec) rec.DocumentNumber).ToList
				sb.AppendLine($"{vbTab}Document Number: {r.DocumentNumber}")
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		If ReceiptsWithInvalidChargeTotal.Any Then
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			sb.AppendLine($"There were {ReceiptsWithInvalidChargeTotal.Count.ToString("N0")} receipts with an invalid charge total:")
			sb.AppendLine()
			For Each r As Receipt In ReceiptsWithInvalidChargeTotal.OrderBy(Function(rec) rec.DocumentNumber).ToList
				sb.AppendLine($"{vbTab}Document Number: {r.DocumentNumber}")
				' The value shown is MappedChargeTotal, the receipt's mapped charge total, so the
				' report shows what was supplied.
				sb.AppendLine($"{vbTab}Total Provided: {r.MappedChargeTotal}")
				sb.AppendLine()
			Next
			sb.AppendLine("*******************************************************************************")
			sb.AppendLine()
			somethingWasOutput = True
		End If

		If Not somethingWasOutput Then
			sb.AppendLine("***** There were no critical issues found *****")
		End If

		Core.Common.WriteAllTextToFile(sb.ToString, outputFilePath)

	End Sub

	''' <summary>
	''' Returns True when the trimmed line was already kept, and in that case records it under
	''' DuplicateLines. Otherwise it adds the trimmed text to Lines and returns False, so the first
	''' occurrence of any text is treated as the original.
	''' </summary>
	Private Function _CheckForDuplicateLine(line As String, lineNumber As Integer) As Boolean

		' The lookup into Lines compares trimmed text with ordinal, case-sensitive equality, so
		' "A|B" and "A|B " match but "a|b" and "A|B" do not.
		If Lines.Contains(line.Trim) Then
			' This lookup uses the untrimmed text and ignores case, and items are created only
			' when none matches, so at most one item matches and SingleOrDefault cannot find two.
			' A repeat whose surrounding whitespace differs from an earlier repeat starts a
			' separate item.
			Dim item As DuplicateLineValidationItem = DuplicateLines.SingleOrDefault(Function(m) m.LineText.Equals(line, StringComparison.OrdinalIgnoreCase))
			If item Is Nothing Then
				' NumberOfOccurrences counts repeats only: a text that appears on three lines, say
				' 4, 9 and 15, ends with a count of 2 and line numbers 9 and 15.
				item = New DuplicateLineValidationItem With {.LineText = line, .NumberOfOccurrences = 1}
				item.LineNumbers.Add(lineNumber)
				DuplicateLines.Add(item)
			Else
				item.NumberOfOccurrences += 1
				item.LineNumbers.Add(lineNumber)
			End If
			Return True
		Else
			' Only first occurrences are added here, so Lines never holds the same trimmed text
			' twice.
			Lines.Add(line.Trim)
		End If

		Return False

	End Function

#End Region

End Class
End Namespace

' Reads a delimited text file whose first line is a header and checks each data row against the
' mapped field settings. It then either reports the problems only (analyze, validate) or also
' builds and saves one entity per accepted row (import). Each public entry point creates a
' ProcessingResult and maps trimmed header names to column positions without regard to case. It
' then walks the data rows, building a record per row keyed by MelriBex field name plus two hidden
' "__" keys, and then looks for duplicates within the file and against existing records. Per-call
' sets of line numbers track rows with critical issues, rows not added, and required fields found
' blank; the duplicate checks and the import pass read those sets, so validation must finish
' before them. Derived classes supply CreateEntity, PopulateEntityField and SaveEntity, which
' ImportFile calls in that order for each accepted record, while the BackgroundWorker is polled
' for cancellation and receives progress counts.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Extensions.DuplicateRuleExtensions
Imports DataIntegrationWizard.Helpers
Imports DataIntegrationWizard.Models.Import
Imports DataIntegrationWizard.Models.Export
Imports DataIntegrationWizard.POCO
Imports DataIntegrationWizard.Rules
Imports DataIntegrationWizard.Validation

Namespace Core

    ''' <summary>
    ''' Base class for Supporting Table and Lob field importers.
    ''' Contains common logic for validation, field mapping, and file processing.
    ''' Derived classes must implement entity-specific operations.
    ''' </summary>
    Public MustInherit Class SupportingTableImporter

        ''' <summary>
        ''' Derived classes must implement this to create a new entity instance.
        ''' The returned object will be used with PopulateEntityField and SaveEntity.
        ''' </summary>
        Protected MustOverride Function CreateEntity() As Object

        ''' <summary>
        ''' Derived classes must implement this to populate entity fields from the file record.
        ''' Handles any entity-specific field logic (e.g., LOB encoding).
        ''' </summary>
        ''' <param name="entity">The entity object to populate</param>
        ''' <param name="melriBexField">The MelriBex field enum</param>
        ''' <param name="fieldValue">The value from the file</param>
        ''' <param name="record">The full record dictionary for context (e.g., to find mapped value when multiple file fields map to same MelriBex field)</param>
        ''' <param name="docProFieldName">The MelriBex field name (handles case where multiple file fields map to same MelriBex field)</param>
        ''' <param name="convertToUpper">Whether to convert string values to uppercase</param>
        Protected MustOverride Sub PopulateEntityField(entity As Object, melriBexField As DataIntegrationWizardMelriBexFields, fieldValue As String, record As Dictionary(Of String, Object), docProFieldName As String, convertToUpper As Boolean)

        ''' <summary>
        ''' Derived classes must implement this to save the entity to the database.
        ''' </summary>
        ''' <param name="entity">The entity object to save</param>
        ''' <param name="connectionString">Database connection string</param>
        Protected MustOverride Sub SaveEntity(entity As Object, connectionString As String)

        ''' <summary>
        ''' Analyzes an import file without importing records.
        ''' Shows ALL issues including duplicates within file.
        ''' </summary>
        Public Function AnalyzeImportFile(importFilePath As String,
                                         outputDirectory As String,
                                         tableName As String,
                                         entityFriendlyName As String,
                                         connectionString As String,
                                         persistedData As DataIntegrationWizardSettings,
                                         requiredFields As List(Of String),
                                         duplicateRules As List(Of DuplicateRule),
                                         worker As BackgroundWorker) As ProcessingResult

            ' Analyze mode only collects issues. Unlike validate and import, it keeps no set of
            ' lines with critical issues, so a row that fails a type, range or length check still
            ' takes part in the in-file duplicate grouping, and no counts of rows that would be
            ' added are computed.
            Dim result = New ProcessingResult(ImportOperation.Analyze, tableName, entityFriendlyName)
            result.RequiredFields = requiredFields
            result.DuplicateRules = duplicateRules
            result.MappedFields = persistedData.MappedFieldSettings.MappedFields
            ' Counts every entry in the mapped field list, including entries whose MelriBex
            ' field is not set.
            result.MappedHeadersCount = If(persistedData.MappedFieldSettings.MappedFields IsNot Nothing, persistedData.MappedFieldSettings.MappedFields.Count, 0)

            ' File.ReadLines is lazy. FirstOrDefault reads just the header, and the later Skip(1)
            ' loop enumerates the sequence again, which reads the file from its start.
            Dim allLines = File.ReadLines(importFilePath)
            Dim headerLine = allLines.FirstOrDefault()
            ' Nothing is returned only when the file has no lines at all. A file holding just a
            ' header passes this check and yields a result with zero records.
            If headerLine Is Nothing Then Throw New InvalidOperationException("File is empty.")

            Dim headers = ImportHelpers.SplitDelimitedLine(headerLine, persistedData.SharedSettingsPage1.DataFileDelimiter)
            Dim headerCount = headers.Length
            Dim headerIndexMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

            ' Blank header cells get no entry, and when two columns share a name (ignoring case
            ' and surrounding spaces) the later column wins. Example: headers "Code", " Name ",
            ' "code" give Code→2 and Name→1.
            For i As Integer = 0 To headers.Length - 1
                Dim header = headers(i).Trim()
                If Not String.IsNullOrWhiteSpace(header) Then
                    headerIndexMap(header) = i
                End If
            Next

            ' Validate required headers exist
            _ValidateRequiredHeaders(headerLine, headerIndexMap, requiredFields, persistedData, result)

            ' Collect all records first
            Dim allRecords As New List(Of Dictionary(Of String, String))
            ' The sets hold MelriBex field names rather than file column names, so the duplicate
            ' pass can compare them directly with a rule's match fields.
            Dim recordsWithRequiredFieldIssues As New Dictionary(Of Integer, HashSet(Of String)) ' Line number -> set of required field names with issues
            Dim lineNumber As Integer = 1
            ' Counts every data line read, including lines skipped for structural problems or
            ' lines that threw, so it is the file's data line count and not the number of usable
            ' records.
            Dim recordCount As Integer = 0

            For Each line As String In allLines.Skip(1)
                ' On cancellation the partial result is returned with only the record count set.
                ' No report is built, so OutputFilePath stays unset.
                If worker.CancellationPending Then
                    result.Summary.RecordCountInFile = recordCount
                    Return result
                End If


                lineNumber += 1
                recordCount += 1

                Try
                    Dim fields = ImportHelpers.SplitDelimitedLine(line, persistedData.SharedSettingsPage1.DataFileDelimiter)

                    ' Structural validations
                    If fields.Length < headerCount Then
                        ' A row must have exactly as many fields as the header. Example: a
                        ' 5-column header and a 4-field row gives "Missing Fields". Rejected rows
                        ' never reach allRecords, so they take no part in the duplicate checks.
                        result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Structural - Missing Fields", lineNumber, line, $"Row has {fields.Length} fields but header has {headerCount} fields."))
                        Continue For
                    End If

                    If fields.Length > headerCount Then
                        result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Structural - Too Many Fields", lineNumber, line, $"Row has {fields.Length} fields but header has {headerCount} fields."))
                        Continue For
                    End If

                    ' Validate required field values
                    For Each requiredFileFieldName In requiredFields
                        ' Required fields are file column names, while the issue set below stores
                        ' MelriBex field names. A required field that is not mapped, or is
                        ' mapped to no MelriBex field, is never checked.
                        Dim requiredMappedField = persistedData.MappedFieldSettings.MappedFields.FirstOrDefault(Function(mf) mf.FileFieldName.Equals(requiredFileFieldName, StringComparison.OrdinalIgnoreCase))
                        If requiredMappedField IsNot Nothing AndAlso requiredMappedField.MappedMelriBexField IsNot Nothing Then
                            If headerIndexMap.ContainsKey(requiredFileFieldName) Then
                                Dim index = headerIndexMap(requiredFileFieldName)
                                Dim value = ImportHelpers.GetStringField(fields, index)

                                ' Only a Nothing or empty string is reported here. A value is not
                                ' checked for whitespace at this point.
                                If String.IsNullOrEmpty(value) Then
                                    result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Required Field Missing", lineNumber, line, $"Required field '{requiredFileFieldName}' is missing or blank.") With {.FieldName = requiredFileFieldName, .ProvidedValue = value})

                                    ' Track which required field had the issue
                                    If Not recordsWithRequiredFieldIssues.ContainsKey(lineNumber) Then
                                        recordsWithRequiredFieldIssues(lineNumber) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                    End If
                                    ' Stored by MelriBex field name because duplicate rules
                                    ' list their match fields by that name, and the in-file check
                                    ' compares against this set.
                                    recordsWithRequiredFieldIssues(lineNumber).Add(requiredMappedField.MappedMelriBexField.MelriBexFieldName)
                                End If
                            End If
                        End If
                    Next

                    ' Build record and validate data types
                    Dim record As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                    ' Only mappings with a MelriBex field other than None contribute to the
                    ' record. A mapping whose column is missing from the header leaves its key
                    ' out, and later lookups treat a missing key as an empty string.
                    For Each mappedField In persistedData.MappedFieldSettings.MappedFields
                        If mappedField.MappedMelriBexField IsNot Nothing AndAlso mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.None Then
                            Dim sharedFileFieldName = mappedField.FileFieldName

                            If headerIndexMap.ContainsKey(sharedFileFieldName) Then
                                Dim index = headerIndexMap(sharedFileFieldName)
                                Dim value = ImportHelpers.GetStringField(fields, index)

                                ' Keyed by MelriBex field name. When two file columns map to
                                ' the same MelriBex field, the later mapping in the list
                                ' overwrites the earlier value.
                                record(mappedField.MappedMelriBexField.MelriBexFieldName) = value

                                ' Validate data type
                                Dim dataType = mappedField.MappedMelriBexField.DataType
                                ' Type checks are skipped for blank values, so an empty optional
                                ' column never produces a type issue. Blank required columns are
                                ' reported by the loop above.
                                If Not String.IsNullOrWhiteSpace(dataType) AndAlso Not String.IsNullOrWhiteSpace(value) Then
                                    ' The first matching test wins, so a type name matched by both
                                    ' the numeric and the date/time substring tests is checked as
                                    ' numeric only. Boolean is tested last and needs an exact
                                    ' name.
                                    If _IsNumericType(dataType) Then
                                        ' Validate numeric types
                                        Dim numericValue As Decimal
                                        ' Decimal.TryParse without a culture uses the current
                                        ' culture's number format. So whether "1,234.50" parses
                                        ' depends on the machine's regional settings.
                                        If Not Decimal.TryParse(value, numericValue) Then
                                            result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Data Type Validation - Numeric", lineNumber, line, $"Value '{value}' cannot be converted to numeric type '{dataType}'.") With {
                                                .FieldName = sharedFileFieldName,
                                                .ProvidedValue = value
                                            })
                                        End If
                                    ElseIf _IsDateTimeType(dataType) Then
                                        ' Validate datetime types
                                        Dim dateValue As DateTime
                                        ' DateTime.TryParse also follows the current culture. A
                                        ' value such as "03/04/2024" is accepted, but which day
                                        ' and month it means depends on the regional settings.
                                        If Not DateTime.TryParse(value, dateValue) Then
                                            result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Data Type Validation - DateTime", lineNumber, line, $"Value '{value}' cannot be converted to date/time type '{dataType}'.") With {
                                                .FieldName = sharedFileFieldName,
                                                .ProvidedValue = value
                                            })
                                        End If
                                    ElseIf _IsBooleanType(dataType) Then
                                        ' Validate boolean types
                                        Dim valueLower = value.Trim().ToLowerInvariant()
                                        ' Six spellings are accepted after trimming and
                                        ' lowercasing. Example: " YES " passes as "yes", while "y"
                                        ' or "on" is reported.
                                        If Not (valueLower = "true" OrElse valueLower = "1" OrElse valueLower = "yes" OrElse
                                        valueLower = "false" OrElse valueLower = "0" OrElse valueLower = "no") Then
                                            result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Data Type Validation - Boolean", lineNumber, line, $"Value '{value}' is not a valid boolean. Valid values: true/false, 1/0, yes/no.") With {
                                                .FieldName = sharedFileFieldName,
                                                .ProvidedValue = value
                                            })
                                        End If
                                    End If
                                End If

                                ' Validate string lengths
                                If _IsStringType(dataType) Then
                                    ' Analyze reports the truncation but keeps the full value in
                                    ' the record, which was assigned above. Example: MaxLength
                                    ' "10" and a 12-character value give an AdjustedValue of the
                                    ' first 10 characters and a NonCritical issue.
                                    Dim maxLength = mappedField.MappedMelriBexField.MaxLength
                                    If Not String.IsNullOrWhiteSpace(maxLength) Then
                                        Dim maxLengthInt As Integer
                                        ' A MaxLength that is not an integer, such as "max", fails
                                        ' TryParse, so no length check is made for that field.
                                        If Integer.TryParse(maxLength, maxLengthInt) Then
                                            If Not String.IsNullOrEmpty(value) AndAlso value.Length > maxLengthInt Then
                                                Dim truncated = value.Substring(0, maxLengthInt)
                                                result.Issues.Add(New ValidationIssue(SeverityLevel.NonCritical, "String Length Truncation", lineNumber, line, $"Value exceeds maximum length of {maxLengthInt} characters and will be truncated.") With {
                                                    .FieldName = sharedFileFieldName,
                                                    .ProvidedValue = value,
                                                    .AdjustedValue = truncated
                                                })
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    Next

                    ' The two "__" keys carry the line number and raw text through the duplicate
                    ' pass so issues can cite them. ImportFile later filters keys by that prefix.
                    record("__LineNumber__") = lineNumber.ToString()
                    record("__RawLine__") = line
                    allRecords.Add(record)

                Catch ex As Exception
                    ' An exception on one line is recorded with its line number and text, and
                    ' processing moves on to the next line. The line is not added to allRecords.
                    result.Exceptions.Add(New LineProcessingException(ImportOperation.Analyze, lineNumber, line, ex))
                Finally
                    ' The Finally block also runs when Continue For leaves the Try block, so
                    ' progress is reported once for every data line, including structurally
                    ' rejected ones.
                    worker.ReportProgress(recordCount)
                End Try
            Next

            ' Check for duplicates in file (always check for analyze mode)
            worker.ReportProgress(recordCount, "Checking for duplicates in file...")
            If duplicateRules IsNot Nothing AndAlso duplicateRules.Count > 0 Then
                ' Shared across all rules, so once a line is reported as an in-file duplicate by
                ' any rule, later rules neither group nor report it. Each line therefore gets at
                ' most one in-file duplicate issue. The earliest line of a group is never flagged
                ' and stays eligible for later rules.
                Dim recordsFlaggedAsDuplicates As New HashSet(Of Integer)

                For Each rule In duplicateRules
                    If worker.CancellationPending Then
                        result.Summary.RecordCountInFile = recordCount
                        Return result
                    End If

                    ' Check if all match fields can be mapped
                    Dim canMapFields = True
                    ' A rule is skipped without any issue when any of its match fields has no
                    ' mapping to that MelriBex name, or the mapped column is not in the header.
                    For Each matchField In rule.MatchFields
                        Dim matchMappedField = persistedData.MappedFieldSettings.MappedFields.FirstOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso
                                                                                                                mf.MappedMelriBexField.MelriBexFieldName.Equals(matchField, StringComparison.OrdinalIgnoreCase))
                        If matchMappedField Is Nothing Then
                            canMapFields = False
                            Exit For
                        End If
                        If Not headerIndexMap.ContainsKey(matchMappedField.FileFieldName) Then
                            canMapFields = False
                            Exit For
                        End If
                    Next

                    If Not canMapFields Then Continue For

                    ' Group records by match field values
                    ' Key is the concatenated normalized match field values, value is list of records
                    Dim matchGroups As New Dictionary(Of String, List(Of Dictionary(Of String, String)))

                    ' Records are visited in file order, so each group list is in ascending line
                    ' order and group(0) is the earliest occurrence.
                    For Each fileRecord In allRecords
                        Dim currentLineNumber = Integer.Parse(fileRecord("__LineNumber__"))

                        If recordsFlaggedAsDuplicates.Contains(currentLineNumber) Then Continue For

                        ' Skip records that have a required field issue for this rule
                        Dim hasRequiredFieldIssue = False
                        ' A record whose blank required field is one of this rule's match fields
                        ' is left out of this rule's grouping only. Example: with a rule on Code,
                        ' a line whose required Code was blank is not grouped, but it can still be
                        ' grouped by a rule on Name.
                        If recordsWithRequiredFieldIssues.ContainsKey(currentLineNumber) Then
                            For Each matchFieldName In rule.MatchFields
                                If recordsWithRequiredFieldIssues(currentLineNumber).Contains(matchFieldName) Then
                                    hasRequiredFieldIssue = True
                                    Exit For
                                End If
                            Next
                        End If
                        If hasRequiredFieldIssue Then Continue For

                        ' Build the group key from match field values
                        Dim keyParts As New List(Of String)
                        Dim hasBlankField As Boolean = False

                        For Each matchFieldName In rule.MatchFields
                            Dim fileValue = If(fileRecord.ContainsKey(matchFieldName), fileRecord(matchFieldName), String.Empty)
                            If String.IsNullOrWhiteSpace(fileValue) Then
                                hasBlankField = True
                            End If
                            keyParts.Add(ImportHelpers.NormalizeForComparison(fileValue))
                        Next

                        ' Special case: skip if a match field is blank and there's only one match field
                        If hasBlankField AndAlso rule.MatchFields.Count = 1 Then Continue For

                        ' The key joins one normalized part per match field in rule order. In a
                        ' multi-field rule, blank parts still count, so two rows that are both
                        ' blank in Name and equal in normalized Code land in the same group.
                        Dim groupKey = String.Join("|", keyParts)

                        If Not matchGroups.ContainsKey(groupKey) Then
                            matchGroups(groupKey) = New List(Of Dictionary(Of String, String))
                        End If

                        matchGroups(groupKey).Add(fileRecord)
                    Next

                    ' Report duplicates - all records in groups with more than one record
                    For Each group In matchGroups.Values
                        If group.Count > 1 Then
                            ' Compare all records in the group against each other
                            For i = 0 To group.Count - 1

                                If worker.CancellationPending Then
                                    result.Summary.RecordCountInFile = recordCount
                                    Return result
                                End If

                                Dim record1 = group(i)
                                For j = i + 1 To group.Count - 1
                                    If worker.CancellationPending Then
                                        result.Summary.RecordCountInFile = recordCount
                                        Return result
                                    End If

                                    Dim record2 = group(j)
                                    Dim firstLineNumber = Integer.Parse(record1("__LineNumber__"))
                                    Dim duplicateLineNumber = Integer.Parse(record2("__LineNumber__"))
                                    Dim rawLine = record2("__RawLine__")

                                    If Not recordsFlaggedAsDuplicates.Contains(duplicateLineNumber) Then
                                        ' The issue takes the rule's own severity. In analyze mode
                                        ' nothing else changes, since no row is marked as
                                        ' excluded.
                                        result.Issues.Add(New ValidationIssue(rule.Severity, $"Duplicate (In File) - {rule.RuleName}", duplicateLineNumber, rawLine, $"Duplicate found with line {firstLineNumber}. Rule: {rule.RuleName}"))

                                        ' Mark as flagged duplicate
                                        recordsFlaggedAsDuplicates.Add(duplicateLineNumber)
                                    End If
                                Next
                            Next
                        End If
                    Next
                Next
            End If

            ' The record count is set here, after all lines are read, because the returns above
            ' exit early with the partial count they have at that moment.
            result.Summary.RecordCountInFile = recordCount

            ' Cancellation during the duplicate pass ends the loops without an early return being
            ' reached in every case, so this check keeps the report from being built.
            If worker.CancellationPending Then Return result

            worker.ReportProgress(recordCount, "Generating Report...")

            ' Generate report
            Dim reporter As New SupportingTableReporter()
            ' The report builder receives the whole result, including issues, exceptions and
            ' summary, and its returned path is stored for the caller.
            result.OutputFilePath = reporter.BuildResultsDocx(result, outputDirectory, importFilePath, persistedData, connectionString)

            Return result
        End Function

        ''' <summary>
        ''' Validates an import file without importing records.
        ''' Shows ALL issues including duplicates within file.
        ''' For duplicate checking against database, uses provided existing records.
        ''' </summary>
        Public Function ValidateImportFile(importFilePath As String,
                                         outputDirectory As String,
                                         tableName As String,
                                         entityFriendlyName As String,
                                         connectionString As String,
                                         persistedData As DataIntegrationWizardSettings,
                                         requiredFields As List(Of String),
                                         duplicateRules As List(Of DuplicateRule),
                                         existingRecordsProvider As Func(Of List(Of Dictionary(Of String, Object))),
                                         worker As BackgroundWorker) As ProcessingResult

            ' Validate predicts the import's outcome. It marks every line that would be rejected,
            ' so the summary can report how many rows would and would not be added, without saving
            ' anything.
            Dim result = New ProcessingResult(ImportOperation.Validate, tableName, entityFriendlyName)
            result.RequiredFields = requiredFields
            result.DuplicateRules = duplicateRules
            result.MappedFields = persistedData.MappedFieldSettings.MappedFields
            result.MappedHeadersCount = If(persistedData IsNot Nothing AndAlso persistedData.MappedFieldSettings IsNot Nothing AndAlso persistedData.MappedFieldSettings.MappedFields IsNot Nothing, persistedData.MappedFieldSettings.MappedFields.Count, 0)

            Dim allLines = File.ReadLines(importFilePath)
            Dim headerLine = allLines.FirstOrDefault()
            If headerLine Is Nothing Then Throw New InvalidOperationException("File is empty.")

            'Parse headers

            Dim headers = ImportHelpers.SplitDelimitedLine(headerLine, persistedData.SharedSettingsPage1.DataFileDelimiter)
            Dim headerIndexMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim headerCount As Integer = headers.Length

            For i As Integer = 0 To headers.Length - 1
                Dim header = headers(i).Trim()
                If Not String.IsNullOrWhiteSpace(header) Then
                    headerIndexMap(header) = i
                End If
            Next


            ' Validate required headers exist
            _ValidateRequiredHeaders(headerLine, headerIndexMap, requiredFields, persistedData, result)

            ' Get existing records from provider (empty list if null)
            Dim existingRecords = If(existingRecordsProvider?.Invoke(), New List(Of Dictionary(Of String, Object)))

            ' Collect and validate all records
            Dim allRecords As New List(Of Dictionary(Of String, String))

            ' Lines that would be rejected for validation or critical duplicates go in the
            ' critical set, and lines that threw go in recordsWithoutAdd. The "would not add"
            ' count is the sum of the two set sizes.
            Dim recordsWithCriticalIssues As New HashSet(Of Integer)
            Dim recordsWithoutAdd As New HashSet(Of Integer)
            Dim recordsWithRequiredFieldIssues As New Dictionary(Of Integer, HashSet(Of String)) ' Line number -> set of required field names with issues
            Dim recordCount As Integer = 0
            Dim lineNumber As Integer = 1

            For Each line As String In allLines.Skip(1)
                If worker.CancellationPending Then
                    result.Summary.RecordCountInFile = recordCount
                    ' On cancellation the counts cover only the lines read so far. Example: 10
                    ' lines read, 2 critical and 1 that threw give WouldNotAdd 3 and WouldAdd 7.
                    result.Summary.RecordCountWouldNotAdd = recordsWithCriticalIssues.Count + recordsWithoutAdd.Count
                    result.Summary.RecordCountWouldAdd = recordCount - result.Summary.RecordCountWouldNotAdd
                    Return result
                End If


                recordCount += 1
                lineNumber += 1

                Try
                    Dim fields = ImportHelpers.SplitDelimitedLine(line, persistedData.SharedSettingsPage1.DataFileDelimiter)

                    ' A structural failure marks the line critical and skips the rest. Since the
                    ' row never reaches allRecords, it is counted as not added but plays no part
                    ' in duplicate checks.
                    If Not _ValidateStructuralIssues(fields, headerCount, lineNumber, line, result, recordsWithCriticalIssues) Then
                        Continue For
                    End If


                    ' Blank required values mark the line critical and record the MelriBex names,
                    ' so the in-file duplicate pass leaves the row out of rules that match on
                    ' those fields.
                    _ValidateRequiredFieldValues(fields, headerIndexMap, requiredFields, persistedData, lineNumber, line, result, recordsWithCriticalIssues, recordsWithRequiredFieldIssues)

                    ' Passing False for uppercasing keeps the values as truncated but not
                    ' uppercased, while type and range failures mark the line critical.
                    Dim record = _ValidateAndBuildRecord(fields, headerIndexMap, persistedData, lineNumber, line, result, recordsWithCriticalIssues, False)

                    record("__LineNumber__") = lineNumber.ToString()
                    record("__RawLine__") = line
                    allRecords.Add(record)

                Catch ex As Exception
                    result.Exceptions.Add(New LineProcessingException(ImportOperation.Validate, lineNumber, line, ex))
                    ' A line that threw is counted as not added, even though nothing is recorded
                    ' for it in the critical set.
                    recordsWithoutAdd.Add(lineNumber)
                Finally
                    worker.ReportProgress(recordCount)
                End Try
            Next

            ' Check for duplicates in file (always check for validate mode)
            worker.ReportProgress(recordCount, "Checking for duplicates in file...")
            ' In-file duplicates are found before database duplicates, so a line marked critical
            ' by a critical in-file rule is skipped by the database check that follows.
            _CheckInFileDuplicates(allRecords, duplicateRules, headerIndexMap, persistedData, recordsWithRequiredFieldIssues, recordsWithCriticalIssues, result, worker, recordCount)

            ' Check for database duplicates (only if we have existing records and duplicate rules)
            If duplicateRules IsNot Nothing AndAlso duplicateRules.Count > 0 AndAlso existingRecords.Count > 0 Then
                For Each record In allRecords
                    If worker.CancellationPending Then
                        result.Summary.RecordCountInFile = recordCount
                        result.Summary.RecordCountWouldNotAdd = recordsWithCriticalIssues.Count + recordsWithoutAdd.Count
                        result.Summary.RecordCountWouldAdd = recordCount - result.Summary.RecordCountWouldNotAdd
                        Return result
                    End If


                    Dim tempLineNumber = Integer.Parse(record("__LineNumber__"))
                    Dim tempRawLine = record("__RawLine__")

                    ' Skip records with critical issues - they would not be added
                    If recordsWithCriticalIssues.Contains(tempLineNumber) Then Continue For

                    ' With the import wording turned off, the message only states that a duplicate
                    ' was found. A critical database match adds the line to the critical set,
                    ' which lowers the "would add" count.
                    _CheckDatabaseDuplicateForRecord(record, tempLineNumber, tempRawLine, existingRecords, duplicateRules, headerIndexMap, persistedData, result, recordsWithCriticalIssues, False)
                Next
            End If

            ' Calculate counts
            result.Summary.RecordCountInFile = recordCount
            ' Example: 100 data lines, 6 lines in the critical set and 2 that threw give
            ' WouldNotAdd 8 and WouldAdd 92.
            result.Summary.RecordCountWouldNotAdd = recordsWithCriticalIssues.Count + recordsWithoutAdd.Count
            result.Summary.RecordCountWouldAdd = recordCount - result.Summary.RecordCountWouldNotAdd

            ' A cancellation that arrives during the final checks still stops before the report is
            ' built. The counts above are already filled in by then.
            If worker.CancellationPending Then Return result

            worker.ReportProgress(recordCount, "Generating Report...")

            ' Generate report
            Dim reporter As New SupportingTableReporter()
            result.OutputFilePath = reporter.BuildResultsDocx(result, outputDirectory, importFilePath, persistedData, connectionString)

            Return result
        End Function

        ''' <summary>
        ''' Imports records from a file into the database.
        ''' Calls CreateEntity() to get new entity instances, then PopulateEntityField() and SaveEntity() from derived class.
        ''' </summary>
        Public Function ImportFile(importFilePath As String,
                                   outputDirectory As String,
                                   tableName As String,
                                   entityFriendlyName As String,
                                   connectionString As String,
                                   persistedData As DataIntegrationWizardSettings,
                                   requiredFields As List(Of String),
                                   duplicateRules As List(Of DuplicateRule),
                                   existingRecordsProvider As Func(Of List(Of Dictionary(Of String, Object))),
                                   convertToUpper As Boolean,
                                   worker As BackgroundWorker) As ProcessingResult

            ' Import runs the same validation as ValidateImportFile, then saves each record that
            ' has no critical issue through the derived class. Failures are counted per line
            ' rather than stopping the run.
            Dim result = New ProcessingResult(ImportOperation.Import, tableName, entityFriendlyName)
            result.RequiredFields = requiredFields
            result.DuplicateRules = duplicateRules
            result.MappedFields = persistedData.MappedFieldSettings.MappedFields
            ' Include ALL mapped headers
            result.MappedHeadersCount = If(persistedData.MappedFieldSettings.MappedFields IsNot Nothing, persistedData.MappedFieldSettings.MappedFields.Count, 0)

            ' As in the other entry points, the lazy line sequence is read once for the header and
            ' again, from the start, for the data rows.
            Dim allLines = File.ReadLines(importFilePath)
            Dim headerLine = allLines.FirstOrDefault()
            If headerLine Is Nothing Then Throw New InvalidOperationException("File is empty.")

            'Parse Headers

            Dim headers = ImportHelpers.SplitDelimitedLine(headerLine, persistedData.SharedSettingsPage1.DataFileDelimiter)
            Dim headerIndexMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim headerCount = headers.Length

            For i As Integer = 0 To headers.Length - 1
                Dim header = headers(i).Trim()
                If Not String.IsNullOrWhiteSpace(header) Then
                    headerIndexMap(header) = i
                End If
            Next

            ' Validate required headers exist
            _ValidateRequiredHeaders(headerLine, headerIndexMap, requiredFields, persistedData, result)

            ' Get existing records from provider (empty list if null)
            Dim existingRecords = If(existingRecordsProvider?.Invoke(), New List(Of Dictionary(Of String, Object)))

            ' Collect all records first
            Dim addedCount As Integer = 0
            ' A HashSet, so a line counted through more than one path, for example a structural
            ' failure that is also reached later, still adds one to RecordCountNotAdded.
            Dim recordsWithoutAdd As New HashSet(Of Integer)
            ' Filled during validation and both duplicate checks. The import pass skips every line
            ' found here.
            Dim recordsWithCriticalIssues As New HashSet(Of Integer)
            Dim recordsWithRequiredFieldIssues As New Dictionary(Of Integer, HashSet(Of String)) ' Line number -> set of required field names with issues
            Dim allRecords As New List(Of Dictionary(Of String, String))
            Dim recordCount As Integer = 0
            Dim lineNumber As Integer = 1

            For Each line As String In allLines.Skip(1)
                If worker.CancellationPending Then
                    result.Summary.RecordCountInFile = recordCount
                    result.Summary.RecordCountAdded = addedCount
                    result.Summary.RecordCountNotAdded = recordsWithoutAdd.Count
                    Return result
                End If

                recordCount += 1
                lineNumber += 1

                Try

                    Dim fields = ImportHelpers.SplitDelimitedLine(line, persistedData.SharedSettingsPage1.DataFileDelimiter)

                    If Not _ValidateStructuralIssues(fields, headerCount, lineNumber, line, result, recordsWithCriticalIssues) Then
                        ' In import mode a structurally rejected line is also counted as not added
                        ' right away, because it never reaches the import pass.
                        recordsWithoutAdd.Add(lineNumber)
                        Continue For
                    End If

                    _ValidateRequiredFieldValues(fields, headerIndexMap, requiredFields, persistedData, lineNumber, line, result, recordsWithCriticalIssues, recordsWithRequiredFieldIssues)

                    ' The uppercasing flag is passed here, so string-typed values in the record
                    ' are truncated first and then uppercased. This is the form the entity later
                    ' receives.
                    Dim record = _ValidateAndBuildRecord(fields, headerIndexMap, persistedData, lineNumber, line, result, recordsWithCriticalIssues, convertToUpper)

                    record("__LineNumber__") = lineNumber.ToString()
                    record("__RawLine__") = line
                    allRecords.Add(record)

                    ' Check for database duplicates for this record
                    _CheckDatabaseDuplicateForRecord(record, lineNumber, line, existingRecords, duplicateRules, headerIndexMap, persistedData, result, recordsWithCriticalIssues, True)

                Catch ex As Exception
                    result.Exceptions.Add(New LineProcessingException(ImportOperation.Import, lineNumber, line, ex))
                    recordsWithoutAdd.Add(lineNumber)
                Finally
                    ' Progress during this first pass carries the running line count with a
                    ' "Validating records..." message.
                    worker.ReportProgress(recordCount, "Validating records...")
                End Try
            Next

            worker.ReportProgress(recordCount, "Checking for duplicates in file...")
            ' Runs after all rows are collected, so lines marked critical by a critical in-file
            ' rule are known before any entity is saved.
            _CheckInFileDuplicates(allRecords, duplicateRules, headerIndexMap, persistedData, recordsWithRequiredFieldIssues, recordsWithCriticalIssues, result, worker, recordCount)

            ' Import valid records
            worker.ReportProgress(0, "Importing records...")

            ' Restarts the progress count for the import pass. Each record in allRecords adds one,
            ' whether it is skipped, saved or fails.
            Dim importedCount = 0
            For Each record In allRecords
                Dim lineNum = Integer.Parse(record("__LineNumber__"))
                Dim rawLine = record("__RawLine__")

                If worker.CancellationPending Then
                    result.Summary.RecordCountInFile = recordCount
                    result.Summary.RecordCountAdded = addedCount
                    result.Summary.RecordCountNotAdded = recordsWithoutAdd.Count
                    Return result
                End If


                ' Lines marked critical at any stage (required value, type or range, database or
                ' in-file duplicate) are skipped here and counted as not added.
                If recordsWithCriticalIssues.Contains(lineNum) Then
                    ' Record already failed, skip
                    recordsWithoutAdd.Add(lineNum)
                    importedCount += 1
                    worker.ReportProgress(importedCount, "Importing records...")
                    Continue For
                End If

                ' Each record gets its own Try block, so an exception from the derived class's
                ' hooks affects only that line.
                Try


                    ' Get fields again from original line
                    Dim fields = ImportHelpers.SplitDelimitedLine(rawLine, persistedData.SharedSettingsPage1.DataFileDelimiter)

                    ' Create record of values from file, excluding special fields
                    ' This allows entities to look up values by field name when handling unmapped fields
                    Dim recordByFileFieldName = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    ' The copied keys are MelriBex field names, since the record was built
                    ' keyed that way. A MelriBex field whose name starts with "__" would be
                    ' dropped too.
                    For Each kvp As KeyValuePair(Of String, String) In record
                        If Not kvp.Key.StartsWith("__") Then ' Exclude special fields like __LineNumber__
                            ' The dictionary handed to PopulateEntityField holds the validated,
                            ' possibly truncated and uppercased values, not the raw file text.
                            recordByFileFieldName(kvp.Key) = kvp.Value
                        End If
                    Next

                    ' Ask concrete class to create a new entity instance
                    Dim modifiedEntity As Object = CreateEntity()

                    ' Walks the mapped fields in order, so when two map to the same MelriBex
                    ' field, PopulateEntityField is called once for each, both times with the same
                    ' built value.
                    For Each mf In persistedData.MappedFieldSettings.MappedFields

                        ' Cancelling here leaves the current entity unsaved. Entities saved
                        ' earlier stay saved and are reflected in addedCount.
                        If worker.CancellationPending Then
                            result.Summary.RecordCountInFile = recordCount
                            result.Summary.RecordCountAdded = addedCount
                            result.Summary.RecordCountNotAdded = recordsWithoutAdd.Count
                            Return result
                        End If

                        If mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.None Then
                            Dim fileFieldName = mf.FileFieldName
                            ' The enum value is handed to the derived class so it can decide which
                            ' entity property the value goes to.
                            Dim melriBexField = CType(mf.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields)

                            ' A mapping whose column is not in the header is never passed to
                            ' PopulateEntityField, so that entity field keeps whatever
                            ' CreateEntity set.
                            If headerIndexMap.ContainsKey(fileFieldName) Then
                                Dim index = headerIndexMap(fileFieldName)
                                Dim sharedValue = ImportHelpers.GetStringField(fields, index)

                                ' Check the built record (keyed by MelriBex field names) to handle case where
                                ' multiple file fields map to the same MelriBex field
                                Dim docProFieldName = mf.MappedMelriBexField.MelriBexFieldName
                                ' The built record wins over the raw field. Example: MaxLength 5
                                ' and raw "abcdefg" gives "abcde", or "ABCDE" when uppercasing was
                                ' on during validation.
                                If recordByFileFieldName.ContainsKey(docProFieldName) Then
                                    sharedValue = recordByFileFieldName(docProFieldName).ToString()
                                End If

                                ' Let concrete class handle entity-specific field logic
                                PopulateEntityField(modifiedEntity, melriBexField, sharedValue, recordByFileFieldName, docProFieldName, convertToUpper)
                            End If
                        End If
                    Next

                    ' Ask concrete class to save the entity
                    SaveEntity(modifiedEntity, connectionString)
                    ' Counted only after SaveEntity returns without throwing.
                    addedCount += 1


                Catch ex As Exception
                    ' A failure in CreateEntity, PopulateEntityField or SaveEntity records the
                    ' line as an exception and counts it as not added. The loop continues with the
                    ' next record.
                    result.Exceptions.Add(New LineProcessingException(ImportOperation.Import, lineNum, rawLine, ex))
                    recordsWithoutAdd.Add(lineNum)
                Finally
                    ' Runs for saved and failed records alike, while skipped critical records
                    ' report their own progress before Continue For.
                    importedCount += 1
                    worker.ReportProgress(importedCount, "Importing records...")
                End Try
            Next

            ' Progress goes back to the total line count for the report step.
            worker.ReportProgress(recordCount, "Generating Report...")

            ' Add imported records
            result.Summary.RecordCountInFile = recordCount
            ' The counts are filled in before the cancellation check, so a result returned on
            ' cancellation still carries final figures.
            result.Summary.RecordCountAdded = addedCount
            result.Summary.RecordCountNotAdded = recordsWithoutAdd.Count

            ' Generate report
            If worker.CancellationPending Then Return result

            ' The report is built only when the run was not cancelled, and it includes every issue
            ' and exception gathered during validation and import.
            Dim reporter As New SupportingTableReporter()
            result.OutputFilePath = reporter.BuildResultsDocx(result, outputDirectory, importFilePath, persistedData, connectionString)

            Return result
        End Function

        ''' <summary>
        ''' Matches substrings after lowercasing, so "bigint", "smallmoney" and "decimal(18,2)" all
        ''' count as numeric.
        ''' </summary>
        Private Function _IsNumericType(dataType As String) As Boolean
            If String.IsNullOrWhiteSpace(dataType) Then Return False
            Dim dt = dataType.ToLowerInvariant()
            Return dt.Contains("int") OrElse dt.Contains("decimal") OrElse dt.Contains("numeric") OrElse
               dt.Contains("float") OrElse dt.Contains("real") OrElse dt.Contains("money")
        End Function

        ''' <summary>
        ''' Substring matching makes "datetime2", "smalldatetime", "date" and "time" all date/time
        ''' types. Callers test numeric names first.
        ''' </summary>
        Private Function _IsDateTimeType(dataType As String) As Boolean
            If String.IsNullOrWhiteSpace(dataType) Then Return False
            Dim dt = dataType.ToLowerInvariant()
            Return dt.Contains("date") OrElse dt.Contains("time")
        End Function

        ''' <summary>
        ''' Needs an exact name after lowercasing. "BIT" matches, but "bit(1)" or a name with
        ''' surrounding spaces does not.
        ''' </summary>
        Private Function _IsBooleanType(dataType As String) As Boolean
            If String.IsNullOrWhiteSpace(dataType) Then Return False
            Dim dt = dataType.ToLowerInvariant()
            Return dt = "bit" OrElse dt = "boolean" OrElse dt = "bool"
        End Function

        ''' <summary>
        ''' Substring matching accepts names with length suffixes, such as "nvarchar(100)" or
        ''' "char(10)". Any name containing "text" also counts.
        ''' </summary>
        Private Function _IsStringType(dataType As String) As Boolean
            If String.IsNullOrWhiteSpace(dataType) Then Return False
            Dim dt = dataType.ToLowerInvariant()
            Return dt.Contains("char") OrElse dt.Contains("varchar") OrElse dt.Contains("nvarchar") OrElse dt.Contains("text") OrElse dt.Contains("ntext")
        End Function

        ''' <summary>
        ''' Checks if a record matches an existing database record based on duplicate rules.
        ''' A rule with a single match field never matches when that field is blank in the file or the database.
        ''' </summary>
        Private Function _CheckDatabaseDuplicateForRecord(record As Dictionary(Of String, String),
                                                          lineNumber As Integer,
                                                          rawLine As String,
                                                          existingRecords As List(Of Dictionary(Of String, Object)),
                                                          duplicateRules As List(Of DuplicateRule),
                                                          headerIndexMap As Dictionary(Of String, Integer),
                                                          persistedData As DataIntegrationWizardSettings,
                                                          result As ProcessingResult,
                                                          recordsWithCriticalIssues As HashSet(Of Integer),
                                                          Optional isImportContext As Boolean = False) As Boolean
            ' Returns True only when a critical rule matches. A non-critical match adds an issue
            ' and keeps searching, so the method then ends with False.
            If duplicateRules Is Nothing OrElse duplicateRules.Count = 0 OrElse existingRecords.Count = 0 Then Return False

            ' Existing records form the outer loop and rules the inner one. So with a non-critical
            ' rule, a file record gets one issue for each existing record it matches. Example: two
            ' matching existing rows produce two issues.
            For Each existingRecord In existingRecords
                For Each rule In duplicateRules
                    ' Check if all match fields can be mapped
                    Dim canMapFields = True
                    ' The same mapping test as in the in-file check. A rule whose match fields
                    ' cannot all be resolved to a header column never matches any existing record.
                    For Each matchField In rule.MatchFields
                        Dim matchMappedField = persistedData.MappedFieldSettings.MappedFields.FirstOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso
                                                                                                                mf.MappedMelriBexField.MelriBexFieldName.Equals(matchField, StringComparison.OrdinalIgnoreCase))
                        If matchMappedField Is Nothing OrElse Not headerIndexMap.ContainsKey(matchMappedField.FileFieldName) Then
                            canMapFields = False
                            Exit For
                        End If
                    Next

                    If Not canMapFields Then Continue For

                    ' Check if values match between file record and database record
                    Dim allFieldsMatch As Boolean = True

                    For Each matchField In rule.MatchFields
                        ' The file value comes from the built record, so it is compared after
                        ' truncation and, during import, after uppercasing.
                        Dim fileValue = If(record.ContainsKey(matchField), record(matchField), String.Empty)
                        ' A missing key or a Nothing database value both end up counted as blank
                        ' by the single-field test below.
                        Dim dbValue = If(existingRecord.ContainsKey(matchField), existingRecord(matchField)?.ToString(), String.Empty)

                        ' Special case: if all match fields are blank in both file and DB, it's a match
                        ' But if there's only one match field and it's blank in either file or DB, it's not a match
                        If rule.MatchFields.Count = 1 AndAlso (String.IsNullOrWhiteSpace(fileValue) OrElse String.IsNullOrWhiteSpace(dbValue)) Then
                            allFieldsMatch = False
                            Exit For
                        End If

                        ' Normalize empty/null values for comparison
                        Dim normalizedFileValue = ImportHelpers.NormalizeForComparison(fileValue)
                        Dim normalizedDbValue = ImportHelpers.NormalizeForComparison(dbValue)

                        ' If values don't match, this field doesn't match
                        If normalizedFileValue <> normalizedDbValue Then
                            allFieldsMatch = False
                            Exit For
                        End If
                    Next

                    If allFieldsMatch Then
                        ' Duplicate found in database
                        Dim message As String
                        ' Only import mode says whether the record is skipped, and the wording
                        ' follows the rule's severity.
                        If isImportContext Then
                            ' For import: indicate whether record was skipped or will be imported
                            If rule.Severity = SeverityLevel.Critical Then
                                message = $"Duplicate found in database. Record skipped. Rule: {rule.RuleName}"
                                ' For critical: record is not added

                            Else
                                message = $"Duplicate found in database. Record will be imported. Rule: {rule.RuleName}"
                                ' For non-critical: record is still imported
                            End If
                        Else
                            ' For validate/analyze: just show duplicate found
                            message = $"Duplicate found in database. Rule: {rule.RuleName}"
                        End If

                        result.Issues.Add(New ValidationIssue(rule.Severity, $"Duplicate (In Database) - {rule.RuleName}", lineNumber, rawLine, message))

                        ' A critical match marks the line and stops the search, so such a line
                        ' gets at most one database duplicate issue. A non-critical match falls
                        ' through to the next rule.
                        If rule.Severity = SeverityLevel.Critical Then
                            recordsWithCriticalIssues.Add(lineNumber)
                            Return True
                        End If
                    End If
                Next
            Next

            Return False
        End Function

        ''' <summary>
        ''' Checks for duplicates within the file itself.
        ''' Shows ALL duplicates in file (no limit) for both validate and import modes.
        ''' Duplicates from critical rules are tracked as records with critical issues.
        ''' </summary>
        Private Sub _CheckInFileDuplicates(fileRecords As List(Of Dictionary(Of String, String)),
                                           duplicateRules As List(Of DuplicateRule),
                                           headerIndexMap As Dictionary(Of String, Integer),
                                           persistedData As DataIntegrationWizardSettings,
                                           recordsWithRequiredFieldIssues As Dictionary(Of Integer, HashSet(Of String)),
                                           recordsWithCriticalIssues As HashSet(Of Integer),
                                           result As ProcessingResult,
                                           worker As BackgroundWorker,
                                           recordCount As Integer)
            ' Without rules there is nothing to group, and no line is marked.
            If duplicateRules Is Nothing OrElse duplicateRules.Count = 0 Then Return

            ' Shared by all rules in one call, so a line is reported at most once as an in-file
            ' duplicate across all rules.
            Dim recordsFlaggedAsDuplicates As New HashSet(Of Integer)

            ' Returning on cancellation leaves the summary to the caller, which checks
            ' cancellation again and returns its own partial counts.
            For Each rule In duplicateRules
                If worker.CancellationPending Then Return

                ' Check if all match fields can be mapped
                Dim canMapFields = True
                For Each matchField In rule.MatchFields
                    Dim matchMappedField = persistedData.MappedFieldSettings.MappedFields.FirstOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso
                                                                                                            mf.MappedMelriBexField.MelriBexFieldName.Equals(matchField, StringComparison.OrdinalIgnoreCase))
                    If matchMappedField Is Nothing Then
                        canMapFields = False
                        Exit For
                    End If
                    If Not headerIndexMap.ContainsKey(matchMappedField.FileFieldName) Then
                        canMapFields = False
                        Exit For
                    End If
                Next

                If Not canMapFields Then Continue For

                ' Group records by match field values
                ' Key is the concatenated normalized match field values, value is list of records
                Dim matchGroups As New Dictionary(Of String, List(Of Dictionary(Of String, String)))

                ' Rows are grouped in file order, so the earliest line of each group is the one
                ' the others are reported against.
                For Each fileRecord In fileRecords
                    Dim currentLineNumber = Integer.Parse(fileRecord("__LineNumber__"))

                    If recordsFlaggedAsDuplicates.Contains(currentLineNumber) Then Continue For

                    ' Skip records that have a required field issue for this rule
                    Dim hasRequiredFieldIssue = False
                    If recordsWithRequiredFieldIssues.ContainsKey(currentLineNumber) Then
                        For Each matchFieldName In rule.MatchFields
                            If recordsWithRequiredFieldIssues(currentLineNumber).Contains(matchFieldName) Then
                                hasRequiredFieldIssue = True
                                Exit For
                            End If
                        Next
                    End If
                    If hasRequiredFieldIssue Then Continue For

                    ' Build the group key from match field values
                    Dim keyParts As New List(Of String)
                    Dim hasBlankField As Boolean = False

                    For Each matchFieldName In rule.MatchFields
                        Dim fileValue = If(fileRecord.ContainsKey(matchFieldName), fileRecord(matchFieldName), String.Empty)
                        If String.IsNullOrWhiteSpace(fileValue) Then
                            hasBlankField = True
                        End If
                        keyParts.Add(ImportHelpers.NormalizeForComparison(fileValue))
                    Next

                    ' Special case: skip if a match field is blank and there's only one match field
                    If hasBlankField AndAlso rule.MatchFields.Count = 1 Then Continue For

                    ' Example: a rule on Code and Type with normalized values for A and X gives
                    ' the key "A|X". Rows that share that key form one group.
                    Dim groupKey = String.Join("|", keyParts)

                    If Not matchGroups.ContainsKey(groupKey) Then
                        matchGroups(groupKey) = New List(Of Dictionary(Of String, String))
                    End If

                    matchGroups(groupKey).Add(fileRecord)
                Next

                ' Report duplicates - all records in groups with more than one record
                For Each group In matchGroups.Values
                    ' Groups with a single record hold no duplicate and are passed over.
                    If group.Count > 1 Then
                        ' Compare all records in the group against each other
                        For i = 0 To group.Count - 1

                            If worker.CancellationPending Then Return

                            Dim record1 = group(i)
                            For j = i + 1 To group.Count - 1
                                If worker.CancellationPending Then Return

                                Dim record2 = group(j)
                                Dim firstLineNumber = Integer.Parse(record1("__LineNumber__"))
                                Dim lineNumber = Integer.Parse(record2("__LineNumber__"))
                                Dim rawLine = record2("__RawLine__")

                                If Not recordsFlaggedAsDuplicates.Contains(lineNumber) Then
                                    ' Duplicate found in file - only critical rules keep the record from being added
                                    result.Issues.Add(New ValidationIssue(rule.Severity, $"Duplicate (In File) - {rule.RuleName}", lineNumber, rawLine, $"Duplicate found with line {firstLineNumber}. Rule: {rule.RuleName}"))

                                    ' Only a critical rule makes the later line a rejected row. A
                                    ' non-critical duplicate is reported but still counts toward
                                    ' rows added.
                                    If rule.Severity = SeverityLevel.Critical Then
                                        recordsWithCriticalIssues.Add(lineNumber)
                                    End If

                                    ' Mark as flagged duplicate
                                    recordsFlaggedAsDuplicates.Add(lineNumber)
                                End If
                            Next
                        Next
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Validates that a date/time value falls within SQL Server's valid range for the given data type.
        ''' </summary>
        ''' <param name="dateValue">The date/time value to validate</param>
        ''' <param name="dataType">The SQL Server data type (e.g., "datetime", "date", "smalldatetime")</param>
        ''' <param name="errorMessage">Output parameter containing error message if validation fails</param>
        ''' <returns>True if valid, False if out of range</returns>
        Private Function _ValidateDateTimeRange(dateValue As DateTime, dataType As String, ByRef errorMessage As String) As Boolean
            ' Only called after the value has parsed and the type name is non-blank, so dataType
            ' is not Nothing here.
            Dim dt = dataType.ToLowerInvariant()

            ' Smalldatetime has a much smaller range (1900-01-01 to 2079-06-06)
            If dt.Contains("smalldatetime") Then
                Dim smallDateTimeMin As New DateTime(1900, 1, 1)
                ' The upper bound has no fractional seconds, so a value like 23:59:59.5 on the
                ' last allowed day is rejected. Example: 1899-12-31 fails.
                Dim smallDateTimeMax As New DateTime(2079, 6, 6, 23, 59, 59)

                If dateValue < smallDateTimeMin OrElse dateValue > smallDateTimeMax Then
                    errorMessage = $"Value '{dateValue}' is outside the valid range for smalldatetime (1900-01-01 to 2079-06-06)."
                    Return False
                End If
                ' Datetime has an old range that starts near the Gregorian calendar
            ElseIf dt = "datetime" Then
                ' Example: 1752-12-31 is reported, while 1753-01-01 00:00 passes.
                Dim datetimeMin As New DateTime(1753, 1, 1)
                Dim datetimeMax As New DateTime(9999, 12, 31, 23, 59, 59)

                If dateValue < datetimeMin OrElse dateValue > datetimeMax Then
                    errorMessage = $"Value '{dateValue}' is outside the valid range for datetime (1753-01-01 to 9999-12-31)."
                    Return False
                End If
                ' Datetime2 and date accept the full range of dates up to 9999-12-31 (year 1 to 9999)
            ElseIf dt.Contains("datetime2") OrElse dt = "date" Then
                ' The lower bound equals DateTime's own minimum, so only the upper bound can fail
                ' here, and only for a value with fractional seconds in the final second of
                ' 9999-12-31.
                Dim fullRangeMin As New DateTime(1, 1, 1)
                Dim fullRangeMax As New DateTime(9999, 12, 31, 23, 59, 59)

                If dateValue < fullRangeMin OrElse dateValue > fullRangeMax Then
                    errorMessage = $"Value '{dateValue}' is outside the valid range for {dt} (0001-01-01 to 9999-12-31)."
                    Return False
                End If
            End If

            ' Reached when no range was exceeded or the type has no range check. errorMessage is
            ' then left as the caller set it.
            Return True
        End Function


        Private Sub _ValidateRequiredHeaders(headerLine As String,
                                             headerIndexMap As Dictionary(Of String, Integer),
                                             requiredFields As List(Of String),
                                             persistedData As DataIntegrationWizardSettings,
                                             result As ProcessingResult)

            For Each requiredFileFieldName In requiredFields
                Dim mappedField = persistedData.MappedFieldSettings.MappedFields.FirstOrDefault(Function(mf) mf.FileFieldName.Equals(requiredFileFieldName, StringComparison.OrdinalIgnoreCase))
                If mappedField IsNot Nothing AndAlso mappedField.MappedMelriBexField IsNot Nothing Then
                    If Not headerIndexMap.ContainsKey(requiredFileFieldName) Then
                        result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Required Field Missing", 1, headerLine, $"Required field '{requiredFileFieldName}' does not exist in file headers.") With {.FieldName = requiredFileFieldName})
                    End If
                End If
            Next
        End Sub


        ''' <summary>
        ''' Returns False and marks the line critical when the field count differs from the
        ''' header's. Example: header 6 and row 7 gives "Too Many Fields". Callers skip the row's
        ''' other checks on False.
        ''' </summary>
        Private Function _ValidateStructuralIssues(fields As String(), headerCount As Integer, lineNumber As Integer, rawLine As String, result As ProcessingResult, recordsWithCriticalIssues As HashSet(Of Integer)) As Boolean
            If fields.Length < headerCount Then
                result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Structural - Missing Fields", lineNumber, rawLine, $"Row has {fields.Length} fields but header has {headerCount} fields."))
                recordsWithCriticalIssues.Add(lineNumber)
                Return False
            End If

            If fields.Length > headerCount Then
                result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Structural - Too Many Fields", lineNumber, rawLine, $"Row has {fields.Length} fields but header has {headerCount} fields."))
                recordsWithCriticalIssues.Add(lineNumber)
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Does the same check as AnalyzeImportFile's inline loop, and also marks the line critical
        ''' so validate and import count it as not added.
        ''' </summary>
        Private Sub _ValidateRequiredFieldValues(fields As String(), headerIndexMap As Dictionary(Of String, Integer), requiredFields As List(Of String), persistedData As DataIntegrationWizardSettings, lineNumber As Integer, rawLine As String, result As ProcessingResult, recordsWithCriticalIssues As HashSet(Of Integer), recordsWithRequiredFieldIssues As Dictionary(Of Integer, HashSet(Of String)))
            For Each requiredFileFieldName In requiredFields
                Dim mappedField = persistedData.MappedFieldSettings.MappedFields.FirstOrDefault(Function(mf) mf.FileFieldName.Equals(requiredFileFieldName, StringComparison.OrdinalIgnoreCase))
                If mappedField IsNot Nothing AndAlso mappedField.MappedMelriBexField IsNot Nothing Then
                    If headerIndexMap.ContainsKey(requiredFileFieldName) Then
                        Dim index = headerIndexMap(requiredFileFieldName)
                        Dim value = ImportHelpers.GetStringField(fields, index)

                        If String.IsNullOrEmpty(value) Then
                            result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Required Field Missing", lineNumber, rawLine, $"Required field '{requiredFileFieldName}' is missing or blank.") With {.FieldName = requiredFileFieldName, .ProvidedValue = value})
                            recordsWithCriticalIssues.Add(lineNumber)
                            If Not recordsWithRequiredFieldIssues.ContainsKey(lineNumber) Then
                                recordsWithRequiredFieldIssues(lineNumber) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            End If
                            recordsWithRequiredFieldIssues(lineNumber).Add(mappedField.MappedMelriBexField.MelriBexFieldName)
                        End If
                    End If
                End If
            Next
        End Sub


        ''' <summary>
        ''' Builds the record and, unlike the inline code in AnalyzeImportFile, checks numeric and
        ''' date ranges, stores the truncated value and can uppercase it. Every failure marks the
        ''' line critical.
        ''' </summary>
        Private Function _ValidateAndBuildRecord(fields As String(), headerIndexMap As Dictionary(Of String, Integer), persistedData As DataIntegrationWizardSettings, lineNumber As Integer, rawLine As String, result As ProcessingResult, recordsWithCriticalIssues As HashSet(Of Integer), convertToUpper As Boolean) As Dictionary(Of String, String)
            Dim record As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each mf In persistedData.MappedFieldSettings.MappedFields
                If mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.None Then
                    Dim fileFieldName = mf.FileFieldName
                    If headerIndexMap.ContainsKey(fileFieldName) Then
                        Dim index = headerIndexMap(fileFieldName)
                        Dim value = ImportHelpers.GetStringField(fields, index)
                        Dim dataType = mf.MappedMelriBexField.DataType

                        ' Validate data type
                        If Not String.IsNullOrWhiteSpace(dataType) AndAlso Not String.IsNullOrWhiteSpace(value) Then
                            If _IsNumericType(dataType) Then
                                Dim numericValue As Decimal
                                If Not Decimal.TryParse(value, numericValue) Then
                                    result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Data Type Validation - Numeric", lineNumber, rawLine, $"Value '{value}' cannot be converted to numeric type '{dataType}'.") With {.FieldName = fileFieldName, .ProvidedValue = value})
                                    recordsWithCriticalIssues.Add(lineNumber)
                                Else
                                    ' Validate value is within valid range for SQL Server data type
                                    Dim rangeError As String = String.Empty
                                    ' The range is checked only after a value parses. Example:
                                    ' type "tinyint" with value "300" parses as a Decimal, then
                                    ' fails the 0 to 255 range.
                                    If Not _ValidateNumericRange(numericValue, dataType, rangeError) Then
                                        result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Data Type Validation - Numeric Range", lineNumber, rawLine, rangeError) With {.FieldName = fileFieldName, .ProvidedValue = value})
                                        recordsWithCriticalIssues.Add(lineNumber)
                                    End If
                                End If
                            ElseIf _IsDateTimeType(dataType) Then
                                Dim dateValue As DateTime
                                If Not DateTime.TryParse(value, dateValue) Then
                                    result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Data Type Validation - DateTime", lineNumber, rawLine, $"Value '{value}' cannot be converted to date/time type '{dataType}'.") With {.FieldName = fileFieldName, .ProvidedValue = value})
                                    recordsWithCriticalIssues.Add(lineNumber)
                                Else
                                    ' Validate value is within valid range for SQL Server data type
                                    Dim rangeError As String = String.Empty
                                    ' Example: type "smalldatetime" with "1850-05-01" parses as a
                                    ' DateTime but falls before 1900-01-01, so the line is marked
                                    ' critical.
                                    If Not _ValidateDateTimeRange(dateValue, dataType, rangeError) Then
                                        result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Data Type Validation - DateTime Range", lineNumber, rawLine, rangeError) With {.FieldName = fileFieldName, .ProvidedValue = value})
                                        recordsWithCriticalIssues.Add(lineNumber)
                                    End If
                                End If
                            ElseIf _IsBooleanType(dataType) Then
                                Dim valueLower = value.Trim().ToLowerInvariant()
                                If Not (valueLower = "true" OrElse valueLower = "1" OrElse valueLower = "yes" OrElse
                                valueLower = "false" OrElse valueLower = "0" OrElse valueLower = "no") Then
                                    result.Issues.Add(New ValidationIssue(SeverityLevel.Critical, "Data Type Validation - Boolean", lineNumber, rawLine, $"Value '{value}' is not a valid boolean. Valid values: true/false, 1/0, yes/no.") With {.FieldName = fileFieldName, .ProvidedValue = value})
                                    recordsWithCriticalIssues.Add(lineNumber)
                                End If
                            End If
                        End If
                        ' The length rule is applied even when the type checks above were skipped
                        ' for a blank value. The IsNullOrEmpty guard leaves empty values
                        ' untouched.
                        If _IsStringType(dataType) Then
                            Dim maxLength = mf.MappedMelriBexField.MaxLength
                            If Not String.IsNullOrWhiteSpace(maxLength) Then
                                Dim maxLengthInt As Integer
                                If Integer.TryParse(maxLength, maxLengthInt) Then
                                    If Not String.IsNullOrEmpty(value) AndAlso value.Length > maxLengthInt Then
                                        Dim truncated = value.Substring(0, maxLengthInt)
                                        result.Issues.Add(New ValidationIssue(SeverityLevel.NonCritical, "String Length Truncation", lineNumber, rawLine, $"Value exceeds maximum length of {maxLengthInt} characters and will be truncated.") With {.FieldName = fileFieldName, .ProvidedValue = value, .AdjustedValue = truncated})
                                        ' Storing the truncated value means the duplicate checks
                                        ' and the saved entity all see the shortened text.
                                        value = truncated
                                    End If
                                End If
                            End If
                            If convertToUpper Then
                                ' Uppercasing follows truncation and uses the current culture.
                                ' Only string-typed fields are changed, so numeric and date text
                                ' stays as read.
                                value = value.ToUpper()
                            End If
                        End If
                        ' When two mappings point at the same MelriBex field, the later one in the
                        ' list overwrites the earlier value.
                        record(mf.MappedMelriBexField.MelriBexFieldName) = value
                    End If
                End If
            Next
            Return record
        End Function


        ''' <summary>
        ''' Compares exact lowercased type names, so "INT" is checked but "int(11)" is not. Types
        ''' without a branch, such as decimal, numeric, float and real, always pass.
        ''' </summary>
        Private Function _ValidateNumericRange(numericValue As Decimal, dataType As String, ByRef errorMessage As String) As Boolean
            Dim dt = dataType.ToLowerInvariant()

            If dt = "tinyint" Then
                If numericValue < 0 OrElse numericValue > 255 Then
                    errorMessage = $"Value '{numericValue}' is outside the valid range for tinyint (0 to 255)."
                    Return False
                End If
            ElseIf dt = "smallint" Then
                If numericValue < -32768 OrElse numericValue > 32767 Then
                    errorMessage = $"Value '{numericValue}' is outside the valid range for smallint (-32,768 to 32,767)."
                    Return False
                End If
            ElseIf dt = "int" Then
                ' The Long literals widen to Decimal for the comparison. Example: 2147483648 fails
                ' and -2147483648 passes.
                If numericValue < -2147483648L OrElse numericValue > 2147483647L Then
                    errorMessage = $"Value '{numericValue}' is outside the valid range for int (-2,147,483,648 to 2,147,483,647)."
                    Return False
                End If
            ElseIf dt = "bigint" Then
                ' Long's limits widen to Decimal. Example: 9223372036854775808 parses as a Decimal
                ' but exceeds Long.MaxValue and is reported.
                If numericValue < Long.MinValue OrElse numericValue > Long.MaxValue Then
                    errorMessage = $"Value '{numericValue}' is outside the valid range for bigint."
                    Return False
                End If
            ElseIf dt = "smallmoney" Then
                ' Example: 214748.3648 is one ten-thousandth above the upper limit and is
                ' reported.
                If numericValue < -214748.3648D OrElse numericValue > 214748.3647D Then
                    errorMessage = $"Value '{numericValue}' is outside the valid range for smallmoney (-214,748.3648 to 214,748.3647)."
                    Return False
                End If
            ElseIf dt = "money" Then
                If numericValue < -922337203685477.5808D OrElse numericValue > 922337203685477.5807D Then
                    errorMessage = $"Value '{numericValue}' is outside the valid range for money."
                    Return False
                End If
            End If

            ' Reaching here means the value is within range or the type has no listed limits.
            ' errorMessage is left unchanged.
            Return True
        End Function

    End Class

End Namespace

' Builds a plain-text summary of a data integration run and writes it as a .txt file to the
' configured output folder. _WriteProcessDataSummaryResults takes its counts from the results
' object passed in. The file name, title and report layout come from this instance's UserSettings,
' StartTime and EndTime, so those must be set before the call. The report has a counts section and
' then a critical-issues section, and the legal indexing choice, the invalid instrument and
' subdivision options and the mapped fields decide which lines appear. Dispose detaches this
' instance's city-added and subdivision-added handlers from the shared event aggregator.
Imports System.IO
Imports System.Text.RegularExpressions
Imports DataIntegrationWizard.Enums
Imports DocuPro.Common.Core
Imports DocuPro.Common.Enums

Namespace POCO
    Partial Public Class DataIntegrationProcessDataResults
        Implements IDisposable

        ''' <summary>
        ''' Builds the whole report in a StringBuilder and writes it with a single call at the end,
        ''' so a failure partway through writes no file at all. Only results and Me.UserSettings are
        ''' checked for Nothing before use; args is used as given.
        ''' </summary>
        Private Sub _WriteProcessDataSummaryResults(args As DocuPro.Common.Arguments.DataIntegrationWizardDataArgs, results As DataIntegrationProcessDataResults)
            If results Is Nothing OrElse Me.UserSettings Is Nothing Then
                Return
            End If
            ' The file name ends with StartTime formatted as yyyyMMddHHmmss, so it follows the
            ' run's start time rather than the time the report is written.
            Dim processDataSummaryFileName As String = $"{process_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            ' The path is formed from OutputFileFolder and the timestamped name. Two calls with
            ' the same StartTime therefore target the same path.
            Dim processDataSummaryFilePath As String = Path.Combine(Me.UserSettings.SharedSettingsPage1.OutputFileFolder, processDataSummaryFileName)
            Dim buffer As New System.Text.StringBuilder
            ' Each flag is True only when exactly one mapped field targets that MelriBex field.
            ' SingleOrDefault throws if two mapped fields target the same field, so this code
            ' relies on each field being mapped at most once.
            Dim hasPT55ToMap As Boolean = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf As DataIntegrationWizardMappedField) mf.MappedMelriBexField.Field = MelriBexFields.PT55Number) IsNot Nothing
            Dim hasBirthsToMap As Boolean = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf As DataIntegrationWizardMappedField) mf.MappedMelriBexField.Field = MelriBexFields.BirthsCount) IsNot Nothing
            Dim hasDeathsToMap As Boolean = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf As DataIntegrationWizardMappedField) mf.MappedMelriBexField.Field = MelriBexFields.DeathsCount) IsNot Nothing
            ' The formatted title can contain tags. The lazy pattern "<.*?>" removes each tag on
            ' its own, so "<b>Run</b> done" becomes "Run done" and the text between tags is kept.
            Dim plainTitleText As String = Regex.Replace(Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
            buffer.AppendLine(plainTitleText)
            ' "N0" prints whole numbers with group separators taken from the current culture, for
            ' example 12345 becomes "12,345" under en-US.
            buffer.AppendLine($"Number of lines in source file (includes header): {results.LinesInFile.ToString("N0")}")
            buffer.AppendLine($"Number of documents found in source file: {results.Documents.Count.ToString("N0")}")
            buffer.AppendLine($"Number of documents that were created: {results.DocumentsToCreate.Count.ToString("N0")}")
            buffer.AppendLine($"Number of documents that were not created due to invalid instrument mapping option selection: {results.DocumentsToSkip.Count.ToString("N0")}")
            buffer.AppendLine($"Number of instruments that were created: {results.NumberOfInstrumentsToCreate.ToString("N0")}")
            buffer.AppendLine($"Number of instruments that were not created due to invalid instrument mapping option selection: {results.NumberOfInstrumentsToSkip.ToString("N0")}")
            buffer.AppendLine($"Number of related documents that were created: {results.NumberOfRelatedDocumentsToCreate.ToString("N0")}")
            buffer.AppendLine($"Number of grantees that were created: {results.NumberOfGranteesToCreate.ToString("N0")}")
            buffer.AppendLine($"Number of grantors that were created: {results.NumberOfGrantorsToCreate.ToString("N0")}")
            buffer.AppendLine($"Number of party addresses that were created: {results.NumberOfPartyAddressesToCreate.ToString("N0")}")
            buffer.AppendLine($"Number of legals that were created: {results.LegalsToCreate.Count.ToString("N0")}")
            ' The subdivision created and skipped lines are written whatever the legal indexing
            ' option. The city lines that follow appear only for CityAndSubdivision.
            buffer.AppendLine($"Number of subdivisions that were created: {results.SubdivisionsToCreate.Count.ToString("N0")}")
            buffer.AppendLine($"Number of subdivisions that were not created due to invalid subdivision mapping option selection: {results.SubdivisionsToSkip.Count.ToString("N0")}")
            If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
                buffer.AppendLine($"Number of cities that were created: {results.CitiesToCreate.Count.ToString("N0")}")
                buffer.AppendLine($"Number of cities that were not created due to invalid city mapping option selection: {results.CitiesToSkip.Count.ToString("N0")}")
            End If
            ' The PT55, Birth and Death blocks appear only when the matching field is mapped,
            ' which keeps the report free of counts that could not apply to this run.
            If hasPT55ToMap Then
                buffer.AppendLine($"Number of PT55 records that were created: {results.PT55RecordsToCreate.Count.ToString("N0")}")
                buffer.AppendLine($"Number of PT55 records that were not created: {results.PT55RecordsToSkip.Count.ToString("N0")}")
                buffer.AppendLine($"Number of PT55 Party Name records that were created: {results.NumberOfPT55PartyNamesToCreate.ToString("N0")}")
            End If
            If hasBirthsToMap Then
                buffer.AppendLine($"Number of Birth records that were created: {results.BirthRecordsToCreate.Count.ToString("N0")}")
                buffer.AppendLine($"Number of Birth records that were not created due to having an invalid Gender: {results.BirthRecordsToSkipDueToInvalidGender.Count.ToString("N0")}")
                buffer.AppendLine($"Number of Birth records that were not created due to the Gender missing: {results.BirthRecordsToSkipDueToMissingGender.Count.ToString("N0")}")
            End If
            If hasDeathsToMap Then
                buffer.AppendLine($"Number of Death records that were created: {results.DeathRecordsToCreate.Count.ToString("N0")}")
                buffer.AppendLine($"Number of Death records that were not created due to having an invalid Gender: {results.DeathRecordsToSkipDueToInvalidGender.Count.ToString("N0")}")
                buffer.AppendLine($"Number of Death records that were not created due to the Gender missing: {results.DeathRecordsToSkipDueToMissingGender.Count.ToString("N0")}")
            End If
            buffer.AppendLine()
            ' Everything below this banner counts records that were not saved, grouped by cause.
            buffer.AppendLine("******************* Critical Issues - Caused Records Not To Save *******************")
            buffer.AppendLine()
            buffer.AppendLine($"Number of documents that already exist in MelriBex (Document Number + Department): {results.DocumentsThatExistInMelriBex.Count.ToString("N0")}")
            buffer.AppendLine($"Number of lines missing the document number: {results.LinesWithoutDocumentNumbers.Count.ToString("N0")}")
            buffer.AppendLine($"Number of documents where an error occurred while processing: {results.DocumentsWithProcessingErrors.Count.ToString("N0")}")
            buffer.AppendLine($"Number of documents where an error occurred while saving: {results.DocumentsWithSaveErrors.Count.ToString("N0")}")
            ' Instrument issues are reported only when InstrumentNameFieldIndex is 0 or above.
            ' UseDefaultAndLog writes no line here. AddAndLog reports only the missing-name count.
            If results.InstrumentNameFieldIndex >= 0 Then
                If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizard.Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    buffer.AppendLine($"Number of documents without the mapped instrument (name): {results.InstrumentsMissingInstrumentNames.Count.ToString("N0")}")
                ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizard.Enums.DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizard.Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                    ' SkipDocumentAndLog is the only option that also reports mapped instruments
                    ' absent from MelriBex. An option value not tested here writes no instrument
                    ' line.
                    buffer.AppendLine($"Number of documents without the mapped instrument (name): {results.InstrumentsMissingInstrumentNames.Count.ToString("N0")}")
                    buffer.AppendLine($"Number of documents where the mapped instrument does not exist in MelriBex: {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")}")
                End If
            End If
            ' Subdivision and city issues are reported only when legal indexing is enabled and the
            ' invalid-subdivision option is DoNotAddAndLog. SubdivisionOnly reports missing
            ' subdivisions, and any other enabled option reports both the city/subdivision
            ' mismatches and the missing cities.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.None Then
                If UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog Then
                    If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.SubdivisionOnly Then
                        buffer.AppendLine($"Number of subdivisions that do not exist in MelriBex: {results.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")}")
                    Else
                        buffer.AppendLine($"Number of cities where the provided subdivision does not belong to the city: {results.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")}")
                        buffer.AppendLine($"Number of cities that do not exist in MelriBex: {results.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")}")
                    End If
                End If
            End If
            If hasPT55ToMap Then
                ' This line is written only when at least one PT55 record was skipped. The Birth
                ' and Death lines below are written even when their counts are zero.
                If results.PT55RecordsToSkip.Any Then
                    buffer.AppendLine($"Number of PT55 records where the instrument is NOT marked as a PT55 Instrument in MelriBex: {results.PT55RecordsToSkip.Count.ToString("N0")}")
                End If
            End If
            If hasBirthsToMap Then
                ' These repeat the Birth skip counts from the first section, placed again under
                ' the critical-issues heading.
                buffer.AppendLine($"Number of Birth records that have an invalid Gender: {results.BirthRecordsToSkipDueToInvalidGender.Count.ToString("N0")}")
                buffer.AppendLine($"Number of Birth records where the Gender is not provided: {results.BirthRecordsToSkipDueToMissingGender.Count.ToString("N0")}")
            End If
            If hasDeathsToMap Then
                buffer.AppendLine($"Number of Death records that have an invalid Gender: {results.DeathRecordsToSkipDueToInvalidGender.Count.ToString("N0")}")
                buffer.AppendLine($"Number of Death records where the Gender is not provided: {results.DeathRecordsToSkipDueToMissingGender.Count.ToString("N0")}")
            End If
            buffer.AppendLine()
            ' The closing row of asterisks ends the critical-issues section that the banner above
            ' opened.
            buffer.AppendLine("****************************************************************************************")
            ' The file is written only after every line has been appended, using the text
            ' accumulated in buffer.
            Core.Common.WriteAllTextToFile(buffer.ToString(), processDataSummaryFilePath)
        End Sub

        ''' <summary>
        ''' Dispose only unsubscribes the two event handlers from DocuProEventAggregator and
        ''' releases nothing else held by this instance.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of Events.CityAdded).Unsubscribe(AddressOf handle_city_added)
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of Events.SubdivisionAdded).Unsubscribe(AddressOf handle_subdivision_added)
        End Sub
    End Class
End Namespace

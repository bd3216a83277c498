' Builds a plain-text report of the non-critical issues found while processing data and saves it
' in the configured output folder. The one method starts from the review summary with its markup
' stripped. It then adds a starred block for each issue category that has entries in the passed
' results object. Which categories it checks depends on the legal-indexing mode and on the
' invalid-subdivision and invalid-instrument options in this instance's UserSettings. A flag
' records whether any block was written, and the text is saved once at the end.
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports DataIntegrationWizard.Core
Imports DataIntegrationWizard.Enums
Imports DocuPro.Common.Arguments
Imports DocuPro.Common.Enums
Imports DocuPro.Resources
Imports DataIntegrationWizard.Tables

Namespace POCO
    Partial Public Class DataIntegrationProcessDataResults
        Implements IDisposable

        ''' <summary>
        ''' The issue collections are read from the results parameter, but StartTime, EndTime and
        ''' UserSettings are read from this instance, so both must be filled before the call. Blocks
        ''' appear in a fixed order: missing subdivisions or cities, instrument problems, then
        ''' legals with no subdivision or city name.
        ''' </summary>
        Private Sub _WriteProcessDataNonCriticalIssueResults(args As DataIntegrationWizardDataArgs, results As DataIntegrationProcessDataResults)
            ' The name is the fixed prefix plus StartTime in yyyyMMddHHmmss form, so reports from
            ' runs with different start times get different files.
            Dim file_name As String = $"{process_data_non_critical_issues_file_name} {StartTime.ToString("yyyyMMddHHmmss")}.txt"
            ' If OutputFileFolder is an absolute path, the file goes directly inside it; otherwise
            ' the path is relative to the process's current directory.
            Dim file_path As String = System.IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, file_name)
            Dim sb As New StringBuilder
            ' A Boolean starts as False. Every block that is written sets it to True, and it is
            ' read only by the final check, which adds the closing line.
            Dim non_critical_issue_found As Boolean

            ' The lazy pattern removes each tag on its own, so "<b>Title</b> run" becomes "Title
            ' run"; a greedy pattern would delete everything from the first "<" to the last ">".
            ' The dot does not match a newline, so a tag that spans two lines stays in the text.
            Dim scrubbed_processing_information As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)

            sb.AppendLine(scrubbed_processing_information)

            ' Missing subdivisions and cities are reported only in a non-Standard indexing mode,
            ' and only when the subdivision option is AddAndLog; any other option skips this whole
            ' section.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.Standard Then
                If UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog Then
                    ' DataTableLookup reports only missing subdivisions. Every other non-Standard
                    ' mode reports missing cities and also invalid subdivision/city pairs.
                    If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.DataTableLookup Then
                        If results.SubdivisionsThatDoNotExistInMelriBex.Any Then
                            sb.AppendLine("*******************************************************************************")
                            sb.AppendLine()
                            ' "N0" formats the count with the current culture's group separator
                            ' and no decimals; for example, 1234 prints as "1,234" under an
                            ' English culture.
                            sb.AppendLine($"There were {results.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")} subdivisions that do not exist in MelriBex:")
                            sb.AppendLine()
                            ' Entries are sorted by LineNumber, so the report lists them in the
                            ' order they appear in the source data, whatever order the collection
                            ' was filled in.
                            For Each subdivision In results.SubdivisionsThatDoNotExistInMelriBex.OrderBy(Function(r) r.LineNumber).ToList()
                                sb.AppendLine($"{vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
                                sb.AppendLine($"{vbTab}Line Number: {subdivision.LineNumber}")
                                sb.AppendLine()
                            Next
                            sb.AppendLine("*******************************************************************************")
                            sb.AppendLine()
                            non_critical_issue_found = True
                        End If
                    Else
                        If results.CitiesThatDoNotExistInMelriBex.Any Then
                            sb.AppendLine("*******************************************************************************")
                            sb.AppendLine()
                            sb.AppendLine($"There were {results.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")} cities that do not exist in MelriBex:")
                            sb.AppendLine()
                            For Each city In results.CitiesThatDoNotExistInMelriBex.OrderBy(Function(r) r.LineNumber).ToList()
                                sb.AppendLine($"{vbTab}City Name: {city.CityEntity.CityName}")
                                sb.AppendLine($"{vbTab}Line Number: {city.LineNumber}")
                                sb.AppendLine()
                            Next
                            sb.AppendLine("*******************************************************************************")
                            sb.AppendLine()
                            non_critical_issue_found = True
                        End If
                        ' This check does not depend on the city check above, so one report can
                        ' hold both blocks.
                        If results.SubdivisionsWithInvalidCityCombination.Any Then
                            sb.AppendLine("*******************************************************************************")
                            sb.AppendLine()
                            sb.AppendLine($"There were {results.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")} subdivisions with invalid city combinations:")
                            sb.AppendLine()
                            For Each subdivision In results.SubdivisionsWithInvalidCityCombination.OrderBy(Function(r) r.LineNumber).ToList()
                                sb.AppendLine($"{vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
                                ' The mapped city name is printed only in TextLookupWithoutCounty
                                ' mode. In the other modes that reach this line, an entry shows
                                ' just the subdivision name and line number.
                                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.TextLookupWithoutCounty Then
                                    sb.AppendLine($"{vbTab}City Name: {subdivision.MappedCityName}")
                                End If
                                sb.AppendLine($"{vbTab}Line Number: {subdivision.LineNumber}")
                                sb.AppendLine()
                            Next
                            sb.AppendLine("*******************************************************************************")
                            sb.AppendLine()
                            non_critical_issue_found = True
                        End If
                    End If
                End If
            End If

            ' Instrument problems are reported only when InstrumentNameFieldIndex is greater than
            ' zero; a zero or negative index skips every instrument block below.
            If results.InstrumentNameFieldIndex > 0 Then
                If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    ' The check runs on the instrument collection, but the header count and the
                    ' entries come from the documents collection. The number printed is therefore
                    ' a count of documents, and it can differ from the number of instruments.
                    If results.MappedInstrumentsThatDoNotExistInMelriBex.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")} documents containing instruments that do not exist in MelriBex:")
                        sb.AppendLine()
                        ' Sorting is by DocumentNumber rather than by line number, so a document's
                        ' entry shows the line number of its instrument, not its own position in
                        ' the file.
                        For Each document_instrument In results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.OrderBy(Function(r) r.DocumentEntity.DocumentNumber).ToList()
                            sb.AppendLine($"{vbTab}Document Number: {document_instrument.DocumentEntity.DocumentNumber}")
                            sb.AppendLine($"{vbTab}Instrument Name: {document_instrument.Instrument.MappedInstrumentName}")
                            sb.AppendLine($"{vbTab}Line Number: {document_instrument.Instrument.LineNumber}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        non_critical_issue_found = True
                    End If
                ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                    If results.MappedInstrumentsThatDoNotExistInMelriBex.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")} documents containing instruments that do not exist in MelriBex:")
                        sb.AppendLine()
                        For Each document_instrument In results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.OrderBy(Function(r) r.DocumentEntity.DocumentNumber).ToList()
                            sb.AppendLine($"{vbTab}Document Number: {document_instrument.DocumentEntity.DocumentNumber}")
                            sb.AppendLine($"{vbTab}Instrument Name: {document_instrument.Instrument.MappedInstrumentName}")
                            sb.AppendLine($"{vbTab}Line Number: {document_instrument.Instrument.LineNumber}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        non_critical_issue_found = True
                    End If
                    ' Only UseDefaultAndLog reaches this check. Because no mapped name exists for
                    ' these entries, each one shows the raw LineText instead.
                    If results.InstrumentsMissingInstrumentNames.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {results.DocumentsWithInstrumentsMissingInstrumentNames.Count.ToString("N0")} documents with no instrument:")
                        sb.AppendLine()
                        For Each document_instrument In results.DocumentsWithInstrumentsMissingInstrumentNames.OrderBy(Function(r) r.DocumentEntity.DocumentNumber).ToList()
                            sb.AppendLine($"{vbTab}Document Number: {document_instrument.DocumentEntity.DocumentNumber}")
                            sb.AppendLine($"{vbTab}Line Number: {document_instrument.Instrument.LineNumber}")
                            sb.AppendLine($"{vbTab}Line Text: {document_instrument.Instrument.LineText}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        non_critical_issue_found = True
                    End If
                ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                End If
            End If

            ' Unlike the first section, these missing-name checks do not depend on the
            ' invalid-subdivision option. They run in any non-Standard indexing mode.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.Standard Then
                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.DataTableLookup Then
                    ' In DataTableLookup mode only a missing subdivision name is reported, which
                    ' matches the first section, where cities are not checked in this mode.
                    If results.SubdivisionsWhereNameNotProvided.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {results.LegalsWithSubdivisionsWhereNameNotProvided.Count.ToString("N0")} legals missing the subdivision:")
                        sb.AppendLine()
                        ' The check uses SubdivisionsWhereNameNotProvided, but the entries are the
                        ' legals, sorted by the line number of each legal's subdivision.
                        For Each legal In results.LegalsWithSubdivisionsWhereNameNotProvided.OrderBy(Function(r) r.Subdivision.LineNumber).ToList()
                            sb.AppendLine($"{vbTab}Line Number: {legal.Subdivision.LineNumber}")
                            sb.AppendLine($"{vbTab}Line Text: {legal.Subdivision.LineText}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        non_critical_issue_found = True
                    End If
                Else
                    ' In the other non-Standard modes, a missing city name is checked first. The
                    ' legals are listed by the line number of their city entry, and each entry
                    ' includes the raw line text.
                    If results.CitesWhereNameNotProvided.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {results.LegalsWithCitiesWhereNameNotProvided.Count.ToString("N0")} legals missing the city:")
                        sb.AppendLine()
                        For Each legal In results.LegalsWithCitiesWhereNameNotProvided.OrderBy(Function(r) r.City.LineNumber).ToList()
                            sb.AppendLine($"{vbTab}Line Number: {legal.City.LineNumber}")
                            sb.AppendLine($"{vbTab}Line Text: {legal.City.LineText}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        non_critical_issue_found = True
                    End If
                    ' This block is the same as the DataTableLookup subdivision block, so a legal
                    ' missing both its city and its subdivision can appear in both lists.
                    If results.SubdivisionsWhereNameNotProvided.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {results.LegalsWithSubdivisionsWhereNameNotProvided.Count.ToString("N0")} legals missing the subdivision:")
                        sb.AppendLine()
                        For Each legal In results.LegalsWithSubdivisionsWhereNameNotProvided.OrderBy(Function(r) r.Subdivision.LineNumber).ToList()
                            sb.AppendLine($"{vbTab}Line Number: {legal.Subdivision.LineNumber}")
                            sb.AppendLine($"{vbTab}Line Text: {legal.Subdivision.LineText}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        non_critical_issue_found = True
                    End If
                End If
            End If

            ' The closing line is added only when no block was written, so an empty report still
            ' contains the summary and this line.
            If non_critical_issue_found = False Then
                sb.AppendLine("***** There were no critical issues found *****")
            End If

            ' The report is written on every call, whether or not any issue was found, to the path
            ' built from StartTime above.
            Common.WriteAllTextToFile(sb.ToString, file_path)
        End Sub

    End Class
End Namespace

' Builds a plain-text report of the critical problems found by a validation or processing run and
' writes it to the configured output folder. The partial class holds the collections filled
' earlier in the run (lines without document numbers, documents with errors, unknown instruments,
' customers, cities and subdivisions, skipped PT55, birth and death records). WriteCriticalResults
' reads those collections together with the user settings and the run's start and end times, and
' appends one starred section for each non-empty category that the current settings enable. When
' no section is written, a single no-issues line follows the header instead.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MoreLinq
Imports DevExpress.Utils
Imports DocuPro.Common.POCO

Namespace POCO
Partial Public Class ProcessDataResultsBase

#Region " Protected Methods "

    ''' <summary>
    ''' Every section has the same shape: a row of stars, a blank line, a count header, one entry
    ''' per item, then stars and a blank line again. Each section sets writtenSomething, which
    ''' decides whether the closing no-issues line is added. The collections are only read, so this
    ''' should run after the run has filled them and StartTime and EndTime are set.
    ''' </summary>
    Protected Sub WriteCriticalResults(ByVal args As DataIntegrationWizard.Args.DataIntegrationWizardArgs)
        ' VB starts a Boolean local at False, so it stays False unless some section below is
        ' written.
        Dim writtenSomething As Boolean
        Dim outputFileName As String

        ' The validation and processing runs use different base names, so the two reports never
        ' share a file name for the same start time.
        If Me.IsValidating Then
            ' The "yyyyMMddHHmmss" stamp is 14 digits running from year to second, so two runs
            ' that start in the same second get the same file name.
            outputFileName = String.Format("{0}_{1}.txt", Me.validate_data_critical_issues_file_name, Me.StartTime.ToString("yyyyMMddHHmmss"))
        Else
            outputFileName = String.Format("{0}_{1}.txt", Me.process_data_critical_issues_file_name, Me.StartTime.ToString("yyyyMMddHHmmss"))
        End If
        ' The report is placed in the output folder chosen on the first shared settings page.
        Dim outputFile = Path.Combine(Me.UserSettings.SharedSettingsPage1.OutputFileFolder, outputFileName)

        ' The whole report is built in memory and written to disk in one call at the end.
        Dim sb As StringBuilder = New StringBuilder()

        ' SingleOrDefault returns Nothing when no mapped field targets the field, and throws
        ' InvalidOperationException when two or more do. Mappings with no MelriBex field are
        ' filtered out first, so their Field is never read.
        Dim bornMappedField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.BirthGender)
        Dim diedMappedField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.DeathGender)
        ' These two flags later decide whether the birth and death gender sections can appear at
        ' all, whatever those collections hold.
        Dim hasBornField As Boolean = bornMappedField IsNot Nothing
        Dim hasDiedField As Boolean = diedMappedField IsNot Nothing

        ' The shared review text is made for display and carries markup. The lazy pattern "<.*?>"
        ' removes each tag on its own, so "<b>Start:</b> 10:00" becomes "Start: 10:00" and the
        ' text between tags is kept.
        Dim stepTimeString = Regex.Replace(DataIntegrationWizard.Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, Me.UserSettings, Me.StartTime, Me.EndTime), "<.*?>", String.Empty)

        sb.AppendLine(stepTimeString)

        ' This section is written no matter what the settings are, because a line without a
        ' document number cannot be tied to any document.
        If Me.LinesWithoutDocumentNumbers.Any Then
            sb.AppendLine("*******************************************************************************")
            sb.AppendLine()
            ' "N0" formats with group separators and no decimals in the current culture, so 1234
            ' becomes "1,234" under en-US.
            sb.AppendLine($"There were {Me.LinesWithoutDocumentNumbers.Count.ToString("N0")} lines missing the document number:")
            sb.AppendLine()
            ' Entries are sorted by their line number held in IntegerValue, so the report follows
            ' the order of the input file. StringValue holds the raw line text.
            For Each lineWithoutDocumentNumber In Me.LinesWithoutDocumentNumbers.OrderBy(Function(r) r.IntegerValue).ToList()
                sb.AppendLine($"{vbTab}Line Number: {lineWithoutDocumentNumber.IntegerValue}")
                sb.AppendLine($"{vbTab}Line Text: {lineWithoutDocumentNumber.StringValue}")
                sb.AppendLine()
            Next
            sb.AppendLine("*******************************************************************************")
            sb.AppendLine()
            writtenSomething = True
        End If

        ' Which existence problem counts as critical depends on the step 2 choice. Creating new
        ' documents conflicts with documents that already exist, and updating conflicts with
        ' documents that are missing. Any other choice writes neither section.
        If Me.UserSettings.Step2Choice = DataIntegrationWizard.Enums.DataIntegrationWizardStep2Choice.CreateNew Then
            If Me.DocumentsThatExistInMelriBex.Any() Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {Me.DocumentsThatExistInMelriBex.Count.ToString("N0")} documents that already exist in MelriBex:")
                sb.AppendLine()
                ' Entries are ordered by document number. Duplicates are not removed, so one
                ' document can appear more than once if the collection holds it twice.
                For Each doc In Me.DocumentsThatExistInMelriBex.OrderBy(Function(r) r.DocumentNumber).ToList()
                    sb.AppendLine($"{vbTab}Document Number: {doc.DocumentNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                writtenSomething = True
            End If
        ElseIf Me.UserSettings.Step2Choice = DataIntegrationWizard.Enums.DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting Then
            ' This is the reverse of the section above: when updating, a document number must
            ' already exist in MelriBex.
            If Me.DocumentsThatDoNotExistInMelriBex.Any() Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {Me.DocumentsThatDoNotExistInMelriBex.Count.ToString("N0")} documents that do not exist in MelriBex:")
                sb.AppendLine()
                For Each doc In Me.DocumentsThatDoNotExistInMelriBex.OrderBy(Function(r) r.DocumentNumber).ToList()
                    sb.AppendLine($"{vbTab}Document Number: {doc.DocumentNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                writtenSomething = True
            End If
        End If

        ' Processing and save failures are kept in separate collections and sections, so one
        ' document can show up in both. Each entry prints the stored ProcessingError or SaveError
        ' text.
        If Me.DocumentsWithProcessingErrors.Any Then
            sb.AppendLine("*******************************************************************************")
            sb.AppendLine()
            sb.AppendLine($"There were {Me.DocumentsWithProcessingErrors.Count.ToString("N0")} documents where an error occurred while processing:")
            sb.AppendLine()
            For Each doc In Me.DocumentsWithProcessingErrors.OrderBy(Function(r) r.DocumentNumber).ToList()
                sb.AppendLine($"{vbTab}Document Number: {doc.DocumentNumber}")
                sb.AppendLine($"{vbTab}Error: {doc.ProcessingError}")
                sb.AppendLine()
            Next
            sb.AppendLine("*******************************************************************************")
            sb.AppendLine()
            writtenSomething = True
        End If

        ' Unlike the earlier sections, each entry here pairs the document number with the
        ' SaveError recorded for it.
        If Me.DocumentsWithSaveErrors.Any Then
            sb.AppendLine("*******************************************************************************")
            sb.AppendLine()
            sb.AppendLine($"There were {Me.DocumentsWithSaveErrors.Count.ToString("N0")} documents where an error occurred while saving:")
            sb.AppendLine()
            For Each doc In Me.DocumentsWithSaveErrors.OrderBy(Function(r) r.DocumentNumber).ToList()
                sb.AppendLine($"{vbTab}Document Number: {doc.DocumentNumber}")
                sb.AppendLine($"{vbTab}Error: {doc.SaveError}")
                sb.AppendLine()
            Next
            sb.AppendLine("*******************************************************************************")
            sb.AppendLine()
            writtenSomething = True
        End If

        ' This runs only when a name or code column is mapped (index 0 or above).
        If Me.InstrumentNameFieldIndex >= 0 OrElse Me.InstrumentCodeFieldIndex >= 0 Then
            ' AddAndLog lists only the documents that lack an instrument name or code. Every other
            ' option goes to the Else branch below.
            If Me.UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizard.Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                If Me.InstrumentsMissingInstrumentNameOrCode.Any() Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()
                    ' The header count is taken from the documents collection, while the condition
                    ' above tests the instruments collection.
                    sb.AppendLine($"There were {Me.DocumentsWithInstrumentsMissingInstrumentNameOrCode.Count.ToString("N0")} documents with no instrument:")
                    sb.AppendLine()
                    For Each doc In Me.DocumentsWithInstrumentsMissingInstrumentNameOrCode.OrderBy(Function(r) r.DocumentNumber).ToList()
                        sb.AppendLine($"{vbTab}Document Number: {doc.DocumentNumber}")
                        ' The line number and text come from the document's Instrument, which
                        ' points the reader to the source line that had no name or code.
                        sb.AppendLine($"{vbTab}Line Number: {doc.Instrument.LineNumber}")
                        sb.AppendLine($"{vbTab}Line Text: {doc.Instrument.LineText}")
                        sb.AppendLine()
                    Next

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()
                    writtenSomething = True
                End If
            Else
                ' Under AddAndLog only documents with no instrument name or code are reported.
                ' Instruments unknown to MelriBex are reported only under SkipDocumentAndLog.
                ' Any other option reports neither.
                If Me.UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizard.Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                    If Me.InstrumentsMissingInstrumentNameOrCode.Any() Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {Me.DocumentsWithInstrumentsMissingInstrumentNameOrCode.Count.ToString("N0")} documents with no instrument:")
                        sb.AppendLine()
                        For Each doc In Me.DocumentsWithInstrumentsMissingInstrumentNameOrCode.OrderBy(Function(r) r.DocumentNumber).ToList()
                            sb.AppendLine($"{vbTab}Document Number: {doc.DocumentNumber}")
                            sb.AppendLine($"{vbTab}Line Number: {doc.Instrument.LineNumber}")
                            sb.AppendLine($"{vbTab}Line Text: {doc.Instrument.LineText}")
                            sb.AppendLine()
                        Next

                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        writtenSomething = True
                    End If

                    ' The header counts affected documents, but the list below shows distinct
                    ' instrument values. For example, three documents that share one unknown name
                    ' give a count of 3 and a single name line.
                    If Me.MappedInstrumentsThatDoNotExistInMelriBex.Any() Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {Me.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")} documents containing instruments that do not exist in MelriBex:")
                        sb.AppendLine()
                        ' The name column is checked first, so when both name and code are mapped
                        ' only names are listed. When only the code column is mapped, codes are
                        ' listed.
                        If Me.InstrumentNameFieldIndex >= 0 Then
                            ' Distinct followed by Order By gives each unknown name once, in
                            ' sorted order.
                            For Each i In (From x In Me.MappedInstrumentsThatDoNotExistInMelriBex.Select(Function(d) d.MappedInstrumentName).Distinct Order By x).ToList()
                                sb.AppendLine($"{vbTab}Instrument Name: {i}")
                            Next
                        ElseIf Me.InstrumentCodeFieldIndex >= 0 Then
                            ' This does the same as the name branch, written in query syntax: each
                            ' unknown code appears once, in sorted order.
                            For Each i In (From d In Me.MappedInstrumentsThatDoNotExistInMelriBex Select x = d.MappedInstrumentCode Distinct Order By x).ToList()
                                sb.AppendLine($"{vbTab}Instrument Code: {i}")
                            Next
                        End If
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        writtenSomething = True
                    End If
                End If
            End If
        End If

        ' A comparison with -1 here is the same as the ">= 0" test used for the instrument
        ' columns, meaning the customer name column is mapped.
        If Me.CustomerNameFieldIndex > -1 Then
            If Me.DocumentsWithMappedCustomersThatDoNotExistInMelriBex.Any() Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {Me.DocumentsWithMappedCustomersThatDoNotExistInMelriBex.Count.ToString("N0")} documents containing customers that do not exist in MelriBex:")
                sb.AppendLine()
                ' Customer names are de-duplicated and sorted, so the header's document count can
                ' be larger than the number of names listed.
                For Each i In (From x In Me.DocumentsWithMappedCustomersThatDoNotExistInMelriBex.Select(Function(d) d.MappedCustomerName).Distinct Order By x).ToList()
                    sb.AppendLine($"{vbTab}Customer Name: {i}")
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                writtenSomething = True
            End If
        End If

        ' Legal sections appear only when legal indexing is on and the subdivision option is
        ' DoNotAddAndLog. Together these mean the items were kept out and need reporting.
        If Not Me.UserSettings.SharedSettingsPage1.LegalIndexing = DataIntegrationWizard.Enums.LegalIndexingOptions.NoLegals Then
            If Me.UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizard.Enums.DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog Then
                ' With Subdivision indexing only unknown subdivisions are reported. City checks
                ' run only under CityAndSubdivision.
                If Me.UserSettings.SharedSettingsPage1.LegalIndexing = DataIntegrationWizard.Enums.LegalIndexingOptions.Subdivision Then
                    If Me.SubdivisionsThatDoNotExistInMelriBex.Any() Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {Me.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")} subdivisions that do not exist in MelriBex:")
                        sb.AppendLine()
                        ' Entries are sorted by source line number and are not de-duplicated, so a
                        ' subdivision that repeats on several lines appears once per line.
                        For Each r In Me.SubdivisionsThatDoNotExistInMelriBex.OrderBy(Function(l) l.LineNumber).ToList()
                            sb.AppendLine($"{vbTab}Subdivision Name: {r.MappedSubdivisionName}")
                            If Me.UserSettings.SharedSettingsPage1.LegalIndexing = DataIntegrationWizard.Enums.LegalIndexingOptions.CityAndSubdivision Then
                                sb.AppendLine($"{vbTab}City Name: {r.MappedCityName}")
                            End If
                            sb.AppendLine($"{vbTab}Line Number: {r.LineNumber}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        writtenSomething = True
                    End If
                ElseIf Me.UserSettings.SharedSettingsPage1.LegalIndexing = DataIntegrationWizard.Enums.LegalIndexingOptions.CityAndSubdivision Then
                    ' Under CityAndSubdivision two separate sections can be written: cities that
                    ' are unknown, and subdivisions whose city pairing is not valid.
                    If Me.CitiesThatDoNotExistInMelriBex.Any() Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {Me.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")} cities that do not exist in MelriBex:")
                        sb.AppendLine()
                        For Each r In Me.CitiesThatDoNotExistInMelriBex.OrderBy(Function(l) l.LineNumber).ToList()
                            ' The city name is read from the stored CityEntity, not from a mapped
                            ' name field like the subdivision entries use.
                            sb.AppendLine($"{vbTab}City Name: {r.CityEntity.CityName}")
                            sb.AppendLine($"{vbTab}Line Number: {r.LineNumber}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        writtenSomething = True
                    End If

                    ' This section lists subdivisions whose city pairing was rejected, sorted by
                    ' line number like the sections before it.
                    If Me.SubdivisionsWithInvalidCityCombination.Any() Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine($"There were {Me.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")} subdivisions with invalid city combinations:")
                        sb.AppendLine()
                        For Each r In Me.SubdivisionsWithInvalidCityCombination.OrderBy(Function(l) l.LineNumber).ToList()
                            sb.AppendLine($"{vbTab}Subdivision Name: {r.MappedSubdivisionName}")
                            ' This branch is reached only under CityAndSubdivision, so this test
                            ' is always true here and the city name is always printed.
                            If Me.UserSettings.SharedSettingsPage1.LegalIndexing = DataIntegrationWizard.Enums.LegalIndexingOptions.CityAndSubdivision Then
                                sb.AppendLine($"{vbTab}City Name: {r.MappedCityName}")
                            End If
                            sb.AppendLine($"{vbTab}Line Number: {r.LineNumber}")
                            sb.AppendLine()
                        Next
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        writtenSomething = True
                    End If
                End If
            End If
        End If

        ' The PT55 section does not depend on any setting. It appears whenever PT55 records were
        ' skipped because their instrument is not marked as PT55 in MelriBex.
        If Me.PT55RecordsToSkip.Any() Then
            sb.AppendLine("*******************************************************************************")
            sb.AppendLine()
            ' The count is the number of skipped records, while the list below shows each
            ' instrument name only once.
            sb.AppendLine($"There were {Me.PT55RecordsToSkip.Count.ToString("N0")} PT55 records with an instrument that is not marked as a PT55 instrument in MelriBex:")
            sb.AppendLine()
            ' Names are de-duplicated and sorted, so many skipped records that share one
            ' instrument give a single entry.
            For Each i In (From x In Me.PT55RecordsToSkip.Select(Function(d) d.InstrumentName).Distinct Order By x).ToList()
                sb.AppendLine($"{vbTab}Instrument Name: {i}")
            Next
            sb.AppendLine("*******************************************************************************")
            sb.AppendLine()
            writtenSomething = True
        End If

        ' The birth gender section needs a mapping to the BirthGender field. Without that mapping
        ' the section is left out even if the collection has entries.
        If hasBornField Then
            If Me.BirthRecordsToSkipDueToInvalidGender.Any() Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {Me.BirthRecordsToSkipDueToInvalidGender.Count.ToString("N0")} birth records containing an invalid gender:")
                sb.AppendLine()
                ' Sorting uses the nested BirthAndDeath line number, and each entry shows the
                ' gender value exactly as it was supplied.
                For Each r In Me.BirthRecordsToSkipDueToInvalidGender.OrderBy(Function(l) l.BirthAndDeath.LineNumber).ToList()
                    sb.AppendLine($"{vbTab}Document Number: {r.DocumentNumber}")
                    sb.AppendLine($"{vbTab}Provided Gender: {r.BirthAndDeath.MappedGender}")
                    sb.AppendLine($"{vbTab}Line Number: {r.BirthAndDeath.LineNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                writtenSomething = True
            End If
        End If

        ' This mirrors the birth section, using the DeathGender mapping and the death records
        ' collection.
        If hasDiedField Then
            If Me.DeathRecordsToSkipDueToInvalidGender.Any() Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine($"There were {Me.DeathRecordsToSkipDueToInvalidGender.Count.ToString("N0")} death records containing an invalid gender:")
                sb.AppendLine()
                For Each r In Me.DeathRecordsToSkipDueToInvalidGender.OrderBy(Function(l) l.BirthAndDeath.LineNumber).ToList()
                    sb.AppendLine($"{vbTab}Document Number: {r.DocumentNumber}")
                    sb.AppendLine($"{vbTab}Provided Gender: {r.BirthAndDeath.MappedGender}")
                    sb.AppendLine($"{vbTab}Line Number: {r.BirthAndDeath.LineNumber}")
                    sb.AppendLine()
                Next
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                writtenSomething = True
            End If
        End If

        ' When every section above was skipped, this line follows the header, so the file is never
        ' left without a result.
        If Not writtenSomething Then
            sb.AppendLine("***** There were no critical issues found *****")
        End If

        ' The report is written in one call after all sections are built, so the file gets the
        ' full report and nothing is written part-way through.
        DataIntegrationWizard.Core.Common.WriteAllTextToFile(sb.ToString(), outputFile)
    End Sub

#End Region

End Class
End Namespace

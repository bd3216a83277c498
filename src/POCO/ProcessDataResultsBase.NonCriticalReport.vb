' Builds a plain-text report of the non-critical issues found during a validation or processing
' run and writes it to the output folder. The method names the file from the run mode and start
' time, then strips markup from the shared review header. It then appends one bannered section for
' each issue collection that has entries and whose governing setting allows it. Which sections can
' appear depends on the legal indexing mode, the invalid subdivision and instrument options,
' whether instrument and customer fields are mapped, and whether the birth or death gender fields
' are mapped. The issue collections and field indexes come from the class's shared state and are
' only read here, and a flag makes sure a run with no issues still produces a file holding a
' single notice.
Imports System.IO
Imports System.Text
Imports DataIntegrationWizard.Core.Common
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Interfaces.MelriBex

Namespace POCO
    Partial Public Class ProcessDataResultsBase

        ''' <summary>
        ''' Every section written below follows one layout: an asterisk rule, a blank line, a count
        ''' line, a blank line, the entries each followed by a blank line, then a closing rule and a
        ''' blank line. Keeping that layout makes the sections read alike in the finished file.
        ''' </summary>
        Protected Sub WriteNonCriticalResults(args As Args.DataIntegrationWizardArgs)
            ' The prefix depends on whether this is a validation run or a processing run, so the
            ' two kinds of report never share a name. The suffix is the start time as a 14-digit
            ' stamp (four-digit year, then month, day, 24-hour hour, minute and second), so runs
            ' started in different seconds get different files.
            Dim fileName As String = ""

            If IsValidating Then
                fileName = String.Format("{0}_{1}.txt", validate_data_non_critical_issues_file_name, StartTime.ToString("yyyyMMddHHmmss"))
            Else
                fileName = String.Format("{0}_{1}.txt", process_data_non_critical_issues_file_name, StartTime.ToString("yyyyMMddHHmmss"))
            End If

            ' The report lands in the configured output folder, and Path.Combine supplies the
            ' separator between the folder and the file name.
            Dim fullPath As String = Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)

            Dim sb As New StringBuilder
            ' SingleOrDefault returns Nothing when no mapped field targets BirthGender, and it
            ' throws when more than one does. At most one mapping per gender field is therefore
            ' expected.
            Dim godMode = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.BirthGender)
            Dim skgGodMode = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DeathGender)

            ' These two flags only decide whether the birth and death missing-gender sections near
            ' the end are considered at all.
            Dim isRunningGodMode As Boolean = godMode IsNot Nothing
            Dim isRunningSkgGodMode As Boolean = skgGodMode IsNot Nothing

            ' set up data integration wizard title
            Dim header As String = GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True,
                                                          UserSettings,
                                                          StartTime, EndTime)

            ' The regex removes every non-greedy match of "<...>", so a header such as
            ' "<b>Title</b>" becomes "Title". Any literal text in the header that sits between
            ' angle brackets is removed as well.
            Dim hasLotOfText = Text.RegularExpressions.Regex.Replace(header, "<.*?>", String.Empty)

            sb.AppendLine(hasLotOfText)

            ' Each section that writes output sets this flag, and the check at the end uses it to
            ' decide whether to add the "no issues" line.
            Dim atLeastOneNonCriticalIssueFound As Boolean = False

            ' The existence and combination sections for subdivisions and cities are reported only
            ' when legal indexing is on and unknown subdivisions are set to be added and logged.
            ' The missing-name sections further down do not depend on this option.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.NoLegals AndAlso
                    UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog Then
                ' Subdivision mode reports only unknown subdivisions, while CityAndSubdivision
                ' mode reports unknown cities and bad city/subdivision pairs. Any other indexing
                ' value reaches neither branch and writes nothing here.
                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision Then
                    If SubdivisionsThatDoNotExistInMelriBex.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        ' The "N0" format adds group separators and drops decimals under the
                        ' current culture, so a count of 1234 prints as "1,234" where the comma is
                        ' the group separator.
                        sb.AppendLine(String.Format("There were {0} subdivisions that do not exist in MelriBex:", SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")))
                        sb.AppendLine()

                        ' Entries are sorted by line number so the report follows the order of the
                        ' source file. ToList takes a snapshot of the sorted entries before the
                        ' loop writes them.
                        For Each sub2 As Subdivision In SubdivisionsThatDoNotExistInMelriBex.OrderBy(Function(r) r.LineNumber).ToList
                            sb.AppendLine(String.Format("{0}Subdivision Name: {1}", vbTab, sub2.MappedSubdivisionName))
                            sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, sub2.LineNumber))
                            sb.AppendLine()
                        Next

                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()

                        atLeastOneNonCriticalIssueFound = True
                    End If
                ElseIf UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
                    If CitiesThatDoNotExistInMelriBex.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine(String.Format("There were {0} cities that do not exist in MelriBex:", CitiesThatDoNotExistInMelriBex.Count.ToString("N0")))
                        sb.AppendLine()

                        For Each cityItem As City In CitiesThatDoNotExistInMelriBex.OrderBy(Function(r) r.LineNumber).ToList
                            ' For cities, the reported name comes from the city entity rather than
                            ' from a separate mapped-name property.
                            sb.AppendLine(String.Format("{0}City Name: {1}", vbTab, cityItem.CityEntity.CityName))
                            sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, cityItem.LineNumber))
                            sb.AppendLine()
                        Next

                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()

                        atLeastOneNonCriticalIssueFound = True
                    End If

                    If SubdivisionsWithInvalidCityCombination.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine(String.Format("There were {0} subdivisions with invalid city combinations:", SubdivisionsWithInvalidCityCombination.Count.ToString("N0")))
                        sb.AppendLine()

                        For Each sub2 As Subdivision In SubdivisionsWithInvalidCityCombination.OrderBy(Function(r) r.LineNumber).ToList
                            sb.AppendLine(String.Format("{0}Subdivision Name: {1}", vbTab, sub2.MappedSubdivisionName))

                            ' Inside this branch the indexing mode is already CityAndSubdivision,
                            ' so every entry here prints its city name.
                            If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
                                sb.AppendLine(String.Format("{0}City Name: {1}", vbTab, sub2.MappedCityName))
                            End If

                            sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, sub2.LineNumber))
                            sb.AppendLine()
                        Next

                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()

                        atLeastOneNonCriticalIssueFound = True
                    End If
                End If
            End If

            ' An index of 0 or above counts as mapped, as in the customer check below. Instrument
            ' sections are written only for the three options tested in this chain.
            If (Me.InstrumentNameFieldIndex >= 0 OrElse Me.InstrumentCodeFieldIndex >= 0) AndAlso
                    UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                ' In AddAndLog mode every affected document gets its own entry, ordered by
                ' document number, with its instrument's line number.
                If MappedInstrumentsThatDoNotExistInMelriBex.Any Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()
                    ' The test uses MappedInstrumentsThatDoNotExistInMelriBex, but the count
                    ' and the list come from the document collection. The list has one entry per
                    ' document, so an instrument shared by several documents is repeated.
                    sb.AppendLine(String.Format("There were {0} documents containing instruments that do not exist in MelriBex:", DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")))
                    sb.AppendLine()

                    For Each doc As Document In DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.OrderBy(Function(r) r.DocumentNumber).ToList
                        sb.AppendLine(String.Format("{0}Document Number: {1}", vbTab, doc.DocumentNumber))

                        ' The name and code lines are each written only when that field is mapped,
                        ' so a document can show both, one, or neither.
                        If Me.InstrumentNameFieldIndex >= 0 Then
                            sb.AppendLine(String.Format("{0}Instrument Name: {1}", vbTab, doc.Instrument.MappedInstrumentName))
                        End If

                        If Me.InstrumentCodeFieldIndex >= 0 Then
                            sb.AppendLine(String.Format("{0}Instrument Code: {1}", vbTab, doc.Instrument.MappedInstrumentCode))
                        End If

                        sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, doc.Instrument.LineNumber))
                        sb.AppendLine()
                    Next

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    atLeastOneNonCriticalIssueFound = True
                End If
            ElseIf (Me.InstrumentNameFieldIndex >= 0 OrElse Me.InstrumentCodeFieldIndex >= 0) AndAlso
                    UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                ' In UseDefaultAndLog mode the entries are distinct instrument values rather than
                ' one per document. For example, documents mapped to "Deed", "Deed" and "Lien"
                ' produce two lines, "Deed" then "Lien", while the count line above still reports
                ' three documents.
                If MappedInstrumentsThatDoNotExistInMelriBex.Any Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()
                    sb.AppendLine(String.Format("There were {0} documents containing instruments that do not exist in MelriBex:", DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")))
                    sb.AppendLine()

                    ' When both fields are mapped, names take precedence and codes are not listed.
                    ' No line numbers or document numbers are printed in this mode.
                    If InstrumentNameFieldIndex >= 0 Then
                        Dim justDocs = (From d In DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex
                                        Select d.Instrument.MappedInstrumentName).Distinct.OrderBy(Function(i) i).ToList

                        For Each doc As String In justDocs
                            sb.AppendLine(String.Format("{0}Instrument Name: {1}", vbTab, doc))
                        Next
                    ElseIf InstrumentCodeFieldIndex >= 0 Then
                        Dim justDocs = (From d In DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex
                                        Select d.Instrument.MappedInstrumentCode).Distinct.OrderBy(Function(i) i).ToList

                        For Each doc As String In justDocs
                            sb.AppendLine(String.Format("{0}Instrument Code: {1}", vbTab, doc))
                        Next
                    End If

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    atLeastOneNonCriticalIssueFound = True
                End If

                ' This section appears only under UseDefaultAndLog. Like the sections above it, it
                ' tests one collection and then counts and lists from the matching document
                ' collection, and each entry includes the source line text so the blank value can
                ' be found.
                If InstrumentsMissingInstrumentNameOrCode.Any Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()
                    sb.AppendLine(String.Format("There were {0} documents with no instrument:", DocumentsWithInstrumentsMissingInstrumentNameOrCode.Count.ToString("N0")))
                    sb.AppendLine()

                    For Each doc As Document In DocumentsWithInstrumentsMissingInstrumentNameOrCode.OrderBy(Function(r) r.DocumentNumber).ToList
                        sb.AppendLine(String.Format("{0}Document Number: {1}", vbTab, doc.DocumentNumber))
                        sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, doc.Instrument.LineNumber))
                        sb.AppendLine(String.Format("{0}Line Text: {1}", vbTab, doc.Instrument.LineText))
                        sb.AppendLine()
                    Next

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    atLeastOneNonCriticalIssueFound = True
                End If
            ElseIf (Me.InstrumentNameFieldIndex >= 0 OrElse Me.InstrumentCodeFieldIndex >= 0) AndAlso
                    UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                ' do nothing about this
            End If

            ' Missing-name sections depend only on the indexing mode, not on the invalid
            ' subdivision option, so they can appear even when unknown subdivisions are not being
            ' added.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.NoLegals Then
                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision Then
                    If SubdivisionsWhereNameNotProvided.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        ' The test reads SubdivisionsWhereNameNotProvided, while the count and the
                        ' entries come from LegalsWithSubdivisionsWhereNameNotProvided, sorted by
                        ' the subdivision's line number.
                        sb.AppendLine(String.Format("There were {0} legals missing the subdivision:", LegalsWithSubdivisionsWhereNameNotProvided.Count.ToString("N0")))
                        sb.AppendLine()

                        For Each legal As DataIntegrationWizardLegal In LegalsWithSubdivisionsWhereNameNotProvided.OrderBy(Function(r) r.Subdivision.LineNumber).ToList
                            sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, legal.Subdivision.LineNumber))
                            sb.AppendLine(String.Format("{0}Line Text: {1}", vbTab, legal.Subdivision.LineText))
                            sb.AppendLine()
                        Next

                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()

                        atLeastOneNonCriticalIssueFound = True
                    End If
                ElseIf UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
                    ' In city mode the missing-city section comes first, followed by the same
                    ' missing-subdivision section used in subdivision-only mode.
                    If CitesWhereNameNotProvided.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine(String.Format("There were {0} legals missing the city:", LegalsWithCitiesWhereNameNotProvided.Count.ToString("N0")))
                        sb.AppendLine()

                        For Each legal As DataIntegrationWizardLegal In LegalsWithCitiesWhereNameNotProvided.OrderBy(Function(r) r.City.LineNumber).ToList
                            sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, legal.City.LineNumber))
                            sb.AppendLine(String.Format("{0}Line Text: {1}", vbTab, legal.City.LineText))
                            sb.AppendLine()
                        Next

                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()

                        atLeastOneNonCriticalIssueFound = True
                    End If

                    If SubdivisionsWhereNameNotProvided.Any Then
                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()
                        sb.AppendLine(String.Format("There were {0} legals missing the subdivision:", LegalsWithSubdivisionsWhereNameNotProvided.Count.ToString("N0")))
                        sb.AppendLine()

                        For Each legal As DataIntegrationWizardLegal In LegalsWithSubdivisionsWhereNameNotProvided.OrderBy(Function(r) r.Subdivision.LineNumber).ToList
                            sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, legal.Subdivision.LineNumber))
                            sb.AppendLine(String.Format("{0}Line Text: {1}", vbTab, legal.Subdivision.LineText))
                            sb.AppendLine()
                        Next

                        sb.AppendLine("*******************************************************************************")
                        sb.AppendLine()

                        atLeastOneNonCriticalIssueFound = True
                    End If
                End If
            End If

            ' This section has no settings gate, so it appears whenever related documents are
            ' missing. Its entries are sorted by related document number and carry no line number.
            If RelatedDocumentsToCreateThatDoNotExistInMelriBex.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()
                sb.AppendLine(String.Format("There were {0} realted documents that do not exist:", RelatedDocumentsToCreateThatDoNotExistInMelriBex.Count.ToString("N0")))
                sb.AppendLine()

                For Each relatedDoc In RelatedDocumentsToCreateThatDoNotExistInMelriBex.OrderBy(Function(r) r.MappedRelatedDocumentNumber).ToList
                    sb.AppendLine(String.Format("{0}Related Document Number: {1}", vbTab, relatedDoc.MappedRelatedDocumentNumber))
                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                atLeastOneNonCriticalIssueFound = True
            End If

            If isRunningGodMode Then
                ' This section is considered only when BirthGender is mapped, so unmapped gender
                ' is never reported as missing. Entries are sorted by the birth and death line
                ' number.
                If BirthRecordsWithMissingGender.Any Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()
                    sb.AppendLine(String.Format("There were {0} birth records where the gender was not provided:", BirthRecordsWithMissingGender.Count.ToString("N0")))
                    sb.AppendLine()

                    For Each doc As Document In BirthRecordsWithMissingGender.OrderBy(Function(r) r.BirthAndDeath.LineNumber).ToList
                        sb.AppendLine(String.Format("{0}Document Number: {1}", vbTab, doc.DocumentNumber))
                        sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, doc.BirthAndDeath.LineNumber))
                        sb.AppendLine()
                    Next

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    atLeastOneNonCriticalIssueFound = True
                End If
            End If

            If isRunningSkgGodMode Then
                ' This mirrors the birth check and is gated on the DeathGender mapping.
                If DeathRecordsWithMissingGender.Any Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()
                    sb.AppendLine(String.Format("There were {0} death records where the gender was not provided:", DeathRecordsWithMissingGender.Count.ToString("N0")))
                    sb.AppendLine()

                    For Each doc As Document In DeathRecordsWithMissingGender.OrderBy(Function(r) r.BirthAndDeath.LineNumber).ToList
                        sb.AppendLine(String.Format("{0}Document Number: {1}", vbTab, doc.DocumentNumber))
                        sb.AppendLine(String.Format("{0}Line Number: {1}", vbTab, doc.BirthAndDeath.LineNumber))
                        sb.AppendLine()
                    Next

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    atLeastOneNonCriticalIssueFound = True
                End If
            End If

            ' A value greater than -1 is the same test as 0 or above, so this matches the mapped
            ' test used for the instrument fields.
            If CustomerNameFieldIndex > -1 Then
                If DocumentsWithMappedCustomersThatAreBlank.Any Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()
                    sb.AppendLine(String.Format("There were {0} documents with no customer:", DocumentsWithMappedCustomersThatAreBlank.Count.ToString("N0")))
                    sb.AppendLine()

                    For Each doc As Document In DocumentsWithMappedCustomersThatAreBlank.OrderBy(Function(r) r.DocumentNumber).ToList
                        sb.AppendLine(String.Format("{0}Document Number: {1}", vbTab, doc.DocumentNumber))
                        sb.AppendLine()
                    Next

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    atLeastOneNonCriticalIssueFound = True
                End If
            End If

            ' When no section was written, the file holds the header followed by this one line.
            If Not atLeastOneNonCriticalIssueFound Then
                sb.AppendLine("***** There were no non-critical issues found *****")
            End If

            ' The file is written on every call, whether or not any issue sections were added.
            WriteAllTextToFile(sb.ToString, fullPath)
        End Sub
    End Class
End Namespace

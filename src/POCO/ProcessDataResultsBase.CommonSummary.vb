Namespace POCO
Partial Public Class ProcessDataResultsBase

    ''' <summary>
    ''' Appends one plain count line for each logged issue that does not stop a document, with no
    ''' headers or separators. The instrument, subdivision and legal-indexing options and the three
    ''' mapping flags decide which lines appear. Only the related-documents count is written
    ''' unconditionally.
    ''' </summary>
    Private Sub _WriteCommonSummaryNonCriticalResults(outputBuilder As System.Text.StringBuilder,
                                                      hasBirthMapped As Boolean,
                                                      hasDeathMapped As Boolean)

        'InstrumentsWithMappedInstrumentAndMissingMappedInstrument
        If InstrumentNameFieldIndex >= 0 OrElse InstrumentCodeFieldIndex >= 0 Then
            ' The instrument counts are split between this method and
            ' _WriteCommonSummaryCriticalResults according to the option. Under AddAndLog, the
            ' unknown-instrument count goes here and the missing name-or-code count is critical.
            ' Under UseDefaultAndLog, both go here. Under SkipDocumentAndLog, both are critical.
            ' Each count therefore appears exactly once for these three options and not at all for
            ' any other value.
            If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                outputBuilder.AppendLine(String.Format("Number of documents where the mapped instrument does not exist in MelriBex: {0}",
                                                       DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")))
            ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                ' This text matches the AddAndLog branch word for word. Keep the two in step if
                ' the wording changes.
                outputBuilder.AppendLine(String.Format("Number of documents where the mapped instrument does not exist in MelriBex: {0}",
                                                       DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")))

                outputBuilder.AppendLine(String.Format("Number of documents without the mapped instrument: {0}",
                                                       InstrumentsMissingInstrumentNameOrCode.Count.ToString("N0")))
            ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                ' We already have a count of each skipped record based off the instrument that does not exist
            End If
        End If

        'SubdivisionCombinations or CitySubdivisionCombinations
        If UserSettings.SharedSettingsPage1.LegalIndexing <> Enums.LegalIndexingOptions.NoLegals Then
            'LegalsWithSubdivision
            If UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = Enums.DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog Then
                ' The subdivision and city existence counts appear here only under AddAndLog.
                ' _WriteCommonSummaryCriticalResults writes the same lines under DoNotAddAndLog,
                ' so in a given run they show in one section or in neither.
                If UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.Subdivision Then
                    outputBuilder.AppendLine(String.Format("Number of subdivisions that do not exist in MelriBex: {0}",
                                                           Me.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")))
                ElseIf UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.CityAndSubdivision Then
                    'LegalsWithCity
                    outputBuilder.AppendLine(String.Format("Number of cities that do not exist in MelriBex: {0}",
                                                           Me.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")))
                    'LegalSubdivision
                    outputBuilder.AppendLine(String.Format("Number of cities where the provided subdivision does not belong to the city: {0}",
                                                           Me.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")))
                End If
            End If

            'LegalsWithoutSubdivision or CitiesAndSubdivisionsWithoutCity
            If UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.CityAndSubdivision Then
                'LegalsWithoutCity
                outputBuilder.AppendLine(String.Format("Number of legals with cities that were not provided: {0}",
                                                       Me.CitesWhereNameNotProvided.Count.ToString("N0")))
                'LegalsWithoutSubdivision
                outputBuilder.AppendLine(String.Format("Number of legals with subdivisions that were not provided: {0}",
                                                       Me.SubdivisionsWhereNameNotProvided.Count.ToString("N0")))
            ElseIf UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.Subdivision Then
                'LegalsWithoutSubdivision
                outputBuilder.AppendLine(String.Format("Number of legals with subdivisions that were not provided: {0}",
                                                       Me.SubdivisionsWhereNameNotProvided.Count.ToString("N0")))
            End If
        End If

        'BirthRecordsWithNullGenders
        If hasBirthMapped Then
            ' A missing gender counts as non-critical here. An invalid gender is counted in
            ' _WriteCommonSummaryCriticalResults and again in the main items as records not
            ' created. hasBirthMapped and hasDeathMapped come from the caller and gate all three
            ' places.
            outputBuilder.AppendLine(String.Format("Number of Birth records where the Gender is not provided: {0}",
                                                   BirthRecordsWithMissingGender.Count.ToString("N0")))
        End If

        'DeathRecordsWithNullGenders
        If hasDeathMapped Then
            outputBuilder.AppendLine(String.Format("Number of Death records where the Gender is not provided: {0}",
                                                   DeathRecordsWithMissingGender.Count.ToString("N0")))
        End If

        'DocumentsWithMappedCustomerButMissingCustomerName
        If Me.CustomerNameFieldIndex > -1 Then
            ' Blank customer names are counted whenever a customer column is mapped, even when the
            ' count is zero. Customers unknown to MelriBex are reported in the critical section
            ' instead.
            outputBuilder.AppendLine(String.Format("Number of documents missing the mapped customer (name): {0}",
                                                   DocumentsWithMappedCustomersThatAreBlank.Count.ToString("N0")))
        End If

        'NumberOfRelatedDocumentsThatDoNotExist
        outputBuilder.AppendLine(String.Format("Number of related documents that don't exist: {0}",
                                               Me.RelatedDocumentsToCreateThatDoNotExistInMelriBex.Count.ToString("N0")))
    End Sub

    ''' <summary>
    ''' Appends one count line for each issue that keeps a document from being processed. The
    ''' missing-document-number, processing-error and save-error counts are always written, zeros
    ''' included; every other line depends on mappings and options.
    ''' </summary>
    Private Sub _WriteCommonSummaryCriticalResults(outputBuilder As System.Text.StringBuilder,
                                                   hasPt55Mapped As Boolean,
                                                   hasBirthMapped As Boolean,
                                                   hasDeathMapped As Boolean)

        'DocumentsWithoutDocumentNumber
        outputBuilder.AppendLine(String.Format("Number of lines missing the document number: {0}",
                                               LinesWithoutDocumentNumbers.Count.ToString("N0")))

        'InstrumentsWithMappedInstrumentAndMissingMappedInstrument
        If InstrumentNameFieldIndex >= 0 OrElse InstrumentCodeFieldIndex >= 0 Then
            ' UseDefaultAndLog writes nothing here, because both of its instrument counts are
            ' written by _WriteCommonSummaryNonCriticalResults.
            If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                outputBuilder.AppendLine(String.Format("Number of documents without the mapped instrument: {0}",
                                                           InstrumentsMissingInstrumentNameOrCode.Count.ToString("N0")))
            ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
            ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                ' Under SkipDocumentAndLog, both instrument problems are critical: a document with
                ' no instrument name or code, and a document whose instrument does not exist.
                outputBuilder.AppendLine(String.Format("Number of documents without the mapped instrument: {0}",
                                                       InstrumentsMissingInstrumentNameOrCode.Count.ToString("N0")))
                outputBuilder.AppendLine(String.Format("Number of documents where the mapped instrument does not exist in MelriBex: {0}",
                                                       DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")))
            End If

        End If

        'DocumentsWithMappedCustomerAndMissingMappedCustomer
        If Me.CustomerNameFieldIndex > -1 AndAlso Me.DocumentsWithMappedCustomersThatDoNotExistInMelriBex.Any Then
            ' This is the only count in the three summary methods that is left out when its
            ' collection is empty. With a customer column mapped and no unknown customers, no line
            ' is written at all.
            outputBuilder.AppendLine(String.Format("Number of documents where the mapped customer does not exist in MelriBex: {0}",
                                                   Me.DocumentsWithMappedCustomersThatDoNotExistInMelriBex.Count.ToString("N0")))
        End If

        ' This mirrors the AddAndLog block of the non-critical summary, but checks DoNotAddAndLog,
        ' so the same three lines land here instead. Only Subdivision and CityAndSubdivision
        ' produce output; any other non-NoLegals value writes nothing.
        If UserSettings.SharedSettingsPage1.LegalIndexing <> Enums.LegalIndexingOptions.NoLegals AndAlso
       UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = Enums.DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog Then
            'LegalsWithSubdivision
            If UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.Subdivision Then
                outputBuilder.AppendLine(String.Format("Number of subdivisions that do not exist in MelriBex: {0}",
                                                       Me.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")))
            ElseIf UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.CityAndSubdivision Then
                'LegalsWithCity
                outputBuilder.AppendLine(String.Format("Number of cities that do not exist in MelriBex: {0}",
                                                       Me.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")))
                'LegalSubdivision
                outputBuilder.AppendLine(String.Format("Number of cities where the provided subdivision does not belong to the city: {0}",
                                                       Me.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")))
            End If

        End If

        ' PT55RecordsToSkip is counted here and again in _WriteCommonSummaryMainItems with the
        ' negative action text. When hasPt55Mapped is True, the same number therefore appears
        ' twice in the summary.
        If hasPt55Mapped Then
            'PT55RecordsThatDoNotExist
            outputBuilder.AppendLine(String.Format("Number of PT55 records where the instrument is NOT marked as a PT55 Instrument in MelriBex or the Instrument does not exist in MelriBex: {0}",
                                                   PT55RecordsToSkip.Count.ToString("N0")))
        End If

        'BirthRecordsWithInvalidGenders
        If hasBirthMapped Then
            ' This uses the same collection as the Birth not-created line in
            ' _WriteCommonSummaryMainItems, so the two lines always show the same number.
            outputBuilder.AppendLine(String.Format("Number of Birth records that have an invalid Gender: {0}",
                                                   BirthRecordsToSkipDueToInvalidGender.Count.ToString("N0")))
        End If


        'DeathRecordsWithInvalidGenders
        If hasDeathMapped Then
            ' As with births, DeathRecordsToSkipDueToInvalidGender is repeated in the main items
            ' as Death records not created.
            outputBuilder.AppendLine(String.Format("Number of Death records that have an invalid Gender: {0}",
                                                       DeathRecordsToSkipDueToInvalidGender.Count.ToString("N0")))
        End If

        'DocumentsThatHasProcessingErrors
        outputBuilder.AppendLine(String.Format("Number of documents where there were processing errors: {0}",
                                               DocumentsWithProcessingErrors.Count.ToString("N0")))


        'DocumentSaveErrors
        outputBuilder.AppendLine(String.Format("Number of documents where there were errors saving to the database/file system: {0}",
                                               DocumentsWithSaveErrors.Count.ToString("N0")))

    End Sub

    ''' <summary>
    ''' Appends the created-item counts. Each line puts positiveActionText or negativeActionText
    ''' into the same "that {0} created" sentence. For example, positiveActionText "will be" with a
    ''' count of 5000 gives "Number of instruments that will be created: 5,000" under en-US.
    ''' </summary>
    Private Sub _WriteCommonSummaryMainItems(outputBuilder As System.Text.StringBuilder,
                                             positiveActionText As String,
                                             negativeActionText As String,
                                             hasPt55Mapped As Boolean,
                                             hasBirthMapped As Boolean,
                                             hasDeathMapped As Boolean)

        ' The first five lines are always written and read integer properties. Most of the later
        ' lines count collections.
        outputBuilder.AppendLine(String.Format("Number of instruments that {0} created: {1}",
                                               positiveActionText,
                                               NumberOfInstrumentsToCreate.ToString("N0")))
        outputBuilder.AppendLine(String.Format("Number of related documents that {0} created: {1}",
                                               positiveActionText,
                                               NumberOfRelatedDocumentsToCreate.ToString("N0")))
        outputBuilder.AppendLine(String.Format("Number of grantors that {0} created: {1}",
                                               positiveActionText,
                                               NumberOfGrantorsToCreate.ToString("N0")))
        outputBuilder.AppendLine(String.Format("Number of grantees that {0} created: {1}",
                                               positiveActionText,
                                               NumberOfGranteesToCreate.ToString("N0")))
        outputBuilder.AppendLine(String.Format("Number of party addresses that {0} created: {1}",
                                               positiveActionText,
                                               NumberOfPartyAddressesToCreate.ToString("N0")))

        ' The legals line and the subdivisions line share this condition, so they always appear
        ' together. Cities are added only for CityAndSubdivision.
        If UserSettings.SharedSettingsPage1.LegalIndexing <> Enums.LegalIndexingOptions.NoLegals Then
            outputBuilder.AppendLine(String.Format("Number of legals that {0} created: {1}",
                                           positiveActionText,
                                           LegalsToCreate.Count.ToString("N0")))
        End If
        If UserSettings.SharedSettingsPage1.LegalIndexing <> Enums.LegalIndexingOptions.NoLegals Then
            outputBuilder.AppendLine(String.Format("Number of subdivisions that {0} created: {1}",
                                           positiveActionText,
                                           SubdivisionsToCreate.Count.ToString("N0")))
        End If
        If UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.CityAndSubdivision Then
            outputBuilder.AppendLine(String.Format("Number of cities that {0} created: {1}",
                                           positiveActionText,
                                           CitiesToCreate.Count.ToString("N0")))

            ' CitiesToSkip takes the negative text. For example, with "were not" and 3 skipped
            ' cities, it reads "Number of cities that were not created due to invalid city mapping
            ' option selection: 3".
            outputBuilder.AppendLine(String.Format("Number of cities that {0} created due to invalid city mapping option selection: {1}",
                                                   negativeActionText,
                                                   CitiesToSkip.Count.ToString("N0")))
        End If

        ' Three PT55 lines follow: records created, records skipped, and party names. The
        ' party-name figure is an integer property rather than a collection count.
        If hasPt55Mapped Then
            'PT55RecordsToCreate
            outputBuilder.AppendLine(String.Format("Number of PT55 records that {0} created: {1}",
                                                  positiveActionText,
                                                   PT55RecordsToCreate.Count.ToString("N0")))

            ' This line reuses the PT55 wording and differs only in the action text, so the two
            ' lines can be told apart only if the positive and negative texts differ.
            outputBuilder.AppendLine(String.Format("Number of PT55 records that {0} created: {1}",
                                                   negativeActionText,
                                                   PT55RecordsToSkip.Count.ToString("N0")))

            'PT55PartyNamesToCreate
            outputBuilder.AppendLine(String.Format("Number of PT55 Party Name records that {0} created: {1}",
                                                   positiveActionText,
                                                   NumberOfPT55PartyNamesToCreate.ToString("N0")))
        End If

        ' Birth and death each get a created line and an invalid-gender not-created line.
        ' Missing-gender counts never appear in this method.
        If hasBirthMapped Then
            outputBuilder.AppendLine(String.Format("Number of Birth records that {0} created: {1}",
                                                   positiveActionText,
                                                   BirthRecordsToCreate.Count.ToString("N0")))

            outputBuilder.AppendLine(String.Format("Number of Birth records that {0} created due to having an invalid Gender: {1}",
                                                   negativeActionText,
                                                   BirthRecordsToSkipDueToInvalidGender.Count.ToString("N0")))
        End If


        If hasDeathMapped Then
            outputBuilder.AppendLine(String.Format("Number of Death records that {0} created: {1}",
                                                   positiveActionText,
                                                   DeathRecordsToCreate.Count.ToString("N0")))

            outputBuilder.AppendLine(String.Format("Number of Death records that {0} created due to having an invalid Gender: {1}",
                                                   negativeActionText,
                                                   DeathRecordsToSkipDueToInvalidGender.Count.ToString("N0")))
        End If

    End Sub

End Class

End Namespace

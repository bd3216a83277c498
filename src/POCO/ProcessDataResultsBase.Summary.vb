' Builds the plain-text summary report written at the end of a create or update run, along with
' the counts that report draws on. The count properties read the shared Documents collection and
' include only documents flagged to be created or updated. The two writers follow the same fixed
' order: header, totals, shared main items, critical issues, then non-critical issues. They differ
' only in the create/update wording and in which existence check counts as critical. The whole
' report is built in memory and written to the output folder in one final call.
Imports DataIntegrationWizard.Core
Imports DataIntegrationWizard.POCO
Imports DataIntegrationWizard.Utilities
Imports MoreLinq
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text.RegularExpressions
Imports System.Text

Namespace POCO

    Partial Public Class ProcessDataResultsBase

#Region " Properties "

#Region " < Propogated Properties > "

        ''' <summary>
        ''' Counts distinct instruments rather than documents: of the documents flagged to create or
        ''' update whose instrument is flagged to create, only the first per MappedInstrumentName is
        ''' kept. For example, three such documents sharing one mapped name count as 1.
        ''' </summary>
        Public ReadOnly Property NumberOfInstrumentsToCreate As Integer
            Get
                Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.Instrument IsNot Nothing AndAlso doc.Instrument.ShouldCreate).DistinctBy(Function(i) i.Instrument.MappedInstrumentName).Count
            End Get
        End Property

        ''' <summary>
        ''' Counts per document with no de-duplication, so two documents carrying equal related
        ''' documents both count. A related document must also pass IsValid.
        ''' </summary>
        Public ReadOnly Property NumberOfRelatedDocumentsToCreate As Integer
            Get
                Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.RelatedDocument IsNot Nothing AndAlso doc.RelatedDocument.IsValid).Count
            End Get
        End Property

        ''' <summary>
        ''' Documents with Nothing for Parties are treated as having no parties to add rather than
        ''' raising an error.
        ''' </summary>
        Public ReadOnly Property NumberOfPartyAddressesToCreate As Integer
            Get
                ' DistinctBy keeps only the first document for each DocumentNumber, so parties on
                ' later documents with the same number are not added to the total.
                Dim addresses = Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso (If(doc.Parties IsNot Nothing, doc.Parties.Any(Function(p) p.ShouldAdd), False))).
                    Select(Function(d) d).DistinctBy(Function(d) d.DocumentNumber).ToList
                Dim count As Integer = 0
                ' The result is a plain sum, so sorting by DocumentNumber does not change it. For
                ' example, kept documents #1 with 2 parties to add and #2 with 1 give 3.
                For Each addr In addresses.OrderBy(Function(d) d.DocumentNumber).ToList
                    count += addr.Parties.Where(Function(p) p.ShouldAdd).Count
                Next

                Return count
            End Get
        End Property

#End Region

        ''' <summary>
        ''' A whitespace-only ProcessingError counts as no error. A new list is built on every read,
        ''' so callers should keep the result rather than read the property repeatedly.
        ''' </summary>
        Public ReadOnly Property DocumentsWithProcessingErrors As List(Of Document)
            Get
                Return Documents.Where(Function(d) Not String.IsNullOrWhiteSpace(d.ProcessingError)).ToList
            End Get
        End Property

        ''' <summary>
        ''' Same rule as the processing-error list, applied to SaveError.
        ''' </summary>
        Public ReadOnly Property DocumentsWithSaveErrors As List(Of Document)
            Get
                Return Documents.Where(Function(d) Not String.IsNullOrWhiteSpace(d.SaveError)).ToList
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Does nothing when UserSettings is Nothing, so callers need not check it first.
        ''' </summary>
        Protected Sub WriteSummaryResultsForCreate(ByVal args As Args.DataIntegrationWizardArgs)
            If Me.UserSettings IsNot Nothing Then

                Dim fileName As String
                Dim writtenTenseAction As String
                Dim writtenTenseNegativeAction As String
                ' Validation runs use future-conditional wording and the validate file name. Real
                ' runs use past tense and the process file name.
                If Me.IsValidating Then
                    ' StartTime is stamped to the second as a 14-digit value, so two runs started
                    ' in the same second with the same mode produce the same path.
                    fileName = $"{validate_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                    writtenTenseAction = "would be"
                    writtenTenseNegativeAction = "would not be"
                Else
                    fileName = $"{process_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                    writtenTenseAction = "were"
                    writtenTenseNegativeAction = "were not"
                End If

                ' OutputFileFolder must be a usable folder path; Path.Combine throws if it is
                ' Nothing.
                Dim resultFilePath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)
                Dim writer As New StringBuilder

                ' SingleOrDefault throws InvalidOperationException when more than one mapped field
                ' targets the same MelriBex field, so each field may be mapped at most once.
                Dim mapClassFieldExists As Boolean =
                            UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.PT55) IsNot Nothing
                ' Each flag is True only when exactly one mapped field targets that enum value,
                ' and is passed on to decide which sections the shared helpers write.
                Dim mapAssignedToExists As Boolean =
                            UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.BirthGender) IsNot Nothing
                Dim mapPartyTypeExists As Boolean =
                            UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.DeathGender) IsNot Nothing

                ' The lazy pattern strips each tag separately, so "<b>Title</b>" becomes "Title"
                ' instead of losing everything between the first "<" and the last ">".
                Dim formattedArgs As String = System.Text.RegularExpressions.Regex.Replace(Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)

                writer.AppendLine(formattedArgs)
                writer.AppendLine($"Number of lines in source file (includes header): {Me.LinesInFile.ToString("N0")}")
                writer.AppendLine($"Number of documents found in source file: {Documents.Count.ToString("N0")}")
                writer.AppendLine($"Number of documents that {writtenTenseAction} created: {DocumentsToCreate.Count.ToString("N0")}")
                writer.AppendLine($"Number of documents that {writtenTenseNegativeAction} created: {DocumentsToSkip.Count.ToString("N0")}")

                ' Shared with the update writer, so any change here affects both reports.
                _WriteCommonSummaryMainItems(writer, writtenTenseAction, writtenTenseNegativeAction, mapClassFieldExists, mapAssignedToExists, mapPartyTypeExists)

                writer.AppendLine()
                writer.AppendLine("******************* Critical Issues - Will Prevent Data From Loading *******************")
                writer.AppendLine()

                ' On create, a document already in MelriBex is a critical issue.
                writer.AppendLine($"Number of documents that already exist in MelriBex (Document Number + Department): {Me.DocumentsThatExistInMelriBex.Count.ToString("N0")}")

                ' Gets all three mapping flags, while the non-critical helper gets only two.
                _WriteCommonSummaryCriticalResults(writer, mapClassFieldExists, mapAssignedToExists, mapPartyTypeExists)

                writer.AppendLine()
                writer.AppendLine("****************************************************************************************")

                writer.AppendLine()
                writer.AppendLine("******************* Non Critical Issues - Proceed with caution *******************")
                writer.AppendLine()

                _WriteCommonSummaryNonCriticalResults(writer, mapAssignedToExists, mapPartyTypeExists)

                writer.AppendLine()
                writer.AppendLine("****************************************************************************************")

                ' Nothing reaches disk until this point, so an exception earlier in the method
                ' leaves no partial file.
                Core.Common.WriteAllTextToFile(writer.ToString, resultFilePath)

            End If
        End Sub

        ''' <summary>
        ''' Mirrors WriteSummaryResultsForCreate step for step. Only the update counts and the
        ''' existence check differ.
        ''' </summary>
        Protected Sub WriteSummaryResultsForUpdate(ByVal args As Args.DataIntegrationWizardArgs)
            If Me.UserSettings IsNot Nothing Then

                Dim fileName As String
                Dim writtenTenseAction As String
                Dim writtenTenseNegativeAction As String
                If Me.IsValidating Then
                    fileName = $"{validate_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                    writtenTenseAction = "would be"
                    writtenTenseNegativeAction = "would not be"
                Else
                    fileName = $"{process_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                    writtenTenseAction = "were"
                    writtenTenseNegativeAction = "were not"
                End If

                Dim resultFilePath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)
                Dim writer As New StringBuilder

                ' Same three mapping lookups as the create report, so both reports have matching
                ' sections for the same settings.
                Dim mapClassFieldExists As Boolean =
                            UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.PT55) IsNot Nothing
                Dim mapAssignedToExists As Boolean =
                            UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.BirthGender) IsNot Nothing
                Dim mapPartyTypeExists As Boolean =
                            UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.DeathGender) IsNot Nothing

                Dim formattedArgs As String = System.Text.RegularExpressions.Regex.Replace(Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)

                writer.AppendLine(formattedArgs)
                writer.AppendLine($"Number of lines in source file (includes header): {Me.LinesInFile.ToString("N0")}")
                writer.AppendLine($"Number of documents found in source file: {Documents.Count.ToString("N0")}")
                ' Uses the update and not-to-update collections in place of the create and skip
                ' collections. The remaining lines match the create report so the two stay
                ' comparable.
                writer.AppendLine($"Number of documents that {writtenTenseAction} updated: {DocumentsToUpdate.Count.ToString("N0")}")
                writer.AppendLine($"Number of documents that {writtenTenseNegativeAction} updated: {DocumentsNotToUpdate.Count.ToString("N0")}")

                _WriteCommonSummaryMainItems(writer, writtenTenseAction, writtenTenseNegativeAction, mapClassFieldExists, mapAssignedToExists, mapPartyTypeExists)

                writer.AppendLine()
                writer.AppendLine("******************* Critical Issues - Will Prevent Data From Loading *******************")
                writer.AppendLine()

                ' On update, a document missing from MelriBex is the critical issue, the
                ' reverse of the create summary.
                writer.AppendLine($"Number of documents that do not exist in MelriBex (Document Number + Department): {Me.DocumentsThatDoNotExistInMelriBex.Count.ToString("N0")}")

                ' The shared critical section follows the reversed existence check, the same as in
                ' the create report.
                _WriteCommonSummaryCriticalResults(writer, mapClassFieldExists, mapAssignedToExists, mapPartyTypeExists)

                writer.AppendLine()
                writer.AppendLine("****************************************************************************************")

                writer.AppendLine()
                writer.AppendLine("******************* Non Critical Issues - Proceed with caution *******************")
                writer.AppendLine()

                ' As in the create report, the class-field flag is not passed to the non-critical
                ' section.
                _WriteCommonSummaryNonCriticalResults(writer, mapAssignedToExists, mapPartyTypeExists)

                writer.AppendLine()
                writer.AppendLine("****************************************************************************************")

                ' Written in one call at the end, to the same folder and naming pattern as the
                ' create report.
                Core.Common.WriteAllTextToFile(writer.ToString, resultFilePath)

            End If
        End Sub

#End Region

    End Class

End Namespace

' Reads a delimited data file one line at a time, groups the lines that share a document number
' into Document objects, saves each one to the database, and afterwards writes report files. The
' constructor finds the column positions of the mapped fields in the wizard settings. When legal
' indexing is on, it also preloads the existing subdivisions, TRS records and cities; the cities
' and subdivisions are passed to every Document it builds. Callers send each line through the
' create or update variant and then call the matching report method. City and subdivision events
' from the application event aggregator add to the preloaded lists while lines are processed, and
' Dispose removes those handlers.
Imports System.Text
Imports System.Text.RegularExpressions
Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.Core
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Events
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports DocuPro.Common.Settings
Imports DocuPro.Services
Imports Utilities.Classes.Core

Namespace POCO
    ''' <summary>
    ''' Documents, LinesWithoutDocumentNumbers, UserSettings, the to-add lists and the report
    ''' writers are not declared here, so they come from ProcessDataResultsBase.
    ''' </summary>
    Public Class ProcessDataResults : Inherits ProcessDataResultsBase : Implements IDisposable

#Region " Constants "

        ''' <summary>
        ''' Prefix of the supporting-records report name; the start time in yyyyMMddHHmmss form and
        ''' ".txt" are appended to it.
        ''' </summary>
        Private Const process_data_added_supporting_records_file_name As String = "Process Data - Added Supporting Records"

#End Region


#Region " Fields "

        Private ReadOnly _documentService As DocumentService

#End Region


#Region " Constructors "

        Public Sub New(dbConnectionString As String, wizardSettings As DataIntegrationWizardSettings)
            MyBase.New(False)

            Me.Documents = New List(Of Document)()
            Me.LinesWithoutDocumentNumbers = New List(Of StringIntegerContainer)()

            Me.ConnectionString = dbConnectionString
            Me.UserSettings = wizardSettings

            ' SingleOrDefault gives Nothing for a target field that is not mapped and throws
            ' InvalidOperationException if the settings map the same target field twice.
            Dim documentNumberField As DataIntegrationWizardMappedField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DocNumber)
            Dim instrumentNameField As DataIntegrationWizardMappedField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentName)
            Dim instrumentCodeField As DataIntegrationWizardMappedField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentCode)
            Dim customerNameField As DataIntegrationWizardMappedField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.CustomerName)
            ' The document number column must be mapped, because its index is read with no
            ' fallback; the optional fields below use -1 to mean "not mapped".
            Me.DocumentNumberFieldIndex = documentNumberField.FieldIndex
            Me.InstrumentNameFieldIndex = If(instrumentNameField IsNot Nothing, instrumentNameField.FieldIndex, -1)
            Me.InstrumentCodeFieldIndex = If(instrumentCodeField IsNot Nothing, instrumentCodeField.FieldIndex, -1)
            Me.CustomerNameFieldIndex = If(customerNameField IsNot Nothing, customerNameField.FieldIndex, -1)

            _documentService = New DocumentService(dbConnectionString)

            ' Only a non-zero legal indexing option loads the legal lookups; otherwise
            ' ExistingSubdivisions, ExistingTRSRecords and ExistingCities stay Nothing.
            If CInt(Me.UserSettings.SharedSettingsPage1.LegalIndexing) <> 0 Then
                Dim legalsService As New LegalsService(dbConnectionString)

                Me.ExistingSubdivisions = legalsService.GetSubdivisionGridItems(Nothing)
                Me.ExistingTRSRecords = legalsService.GetTRSGridItems(New TRSCriteria())

                ' Cities are loaded only for the CityAndSubdivision option; with the Subdivision
                ' option, Documents receive Nothing for their city list.
                If Me.UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
                    Me.ExistingCities = legalsService.GetCityEntities(False)
                End If
            End If

            ' PublisherThread runs the handlers synchronously on the publishing thread, so the
            ' lists are updated before the publisher carries on. The False argument means the
            ' aggregator does not hold a strong reference to this object.
            AppEvents.DocuProEventAggregator.GetEvent(Of CityAdded).Subscribe(AddressOf handle_city_added, ThreadOption.PublisherThread, False, Nothing)
            AppEvents.DocuProEventAggregator.GetEvent(Of SubdivisionAdded).Subscribe(AddressOf handle_subdivision_added, ThreadOption.PublisherThread, False, Nothing)
        End Sub

#End Region


#Region " Properties "

        ''' <summary>
        ''' Zero-based position of the document number within a split line.
        ''' </summary>
        Private Property DocumentNumberFieldIndex As Integer

        Private Property ConnectionString As String

        Private Property ExistingSubdivisions As List(Of SubdivisionEditItem)
        Private Property ExistingCities As List(Of CityEntity)
        Private Property ExistingTRSRecords As List(Of TRSGridItem)

#End Region


#Region " Methods "

        Public Sub ProcessDataFileLineForCreate(dataFileLine As String, lineNumber As Integer,
                                                saveDocumentAfterProcessing As Boolean)
            ' Blank or whitespace-only lines are skipped entirely and are not recorded as lines
            ' without numbers.
            If Not String.IsNullOrWhiteSpace(dataFileLine.Trim()) Then
                ' A setting of "vbtab" in any case means a tab. Any other setting is narrowed by
                ' CChar to its first character, so a setting of "||" splits on "|".
                Dim fieldValues() As String = dataFileLine.Split(CChar(If(
                    String.Equals(Me.UserSettings.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase),
                    vbTab, Me.UserSettings.SharedSettingsPage1.DataFileDelimiter)))

                Dim documentNumber As String = String.Empty

                ' A line too short to reach the document number column is treated like one with an
                ' empty number.
                If fieldValues.Length > Me.DocumentNumberFieldIndex Then _
                    documentNumber = fieldValues(Me.DocumentNumberFieldIndex).Trim()

                ' Numberless lines are recorded with their line number and also get a placeholder
                ' Document with an empty number. The placeholder is never parsed or saved here.
                ' The filters on non-blank DocumentNumber keep it out of existingDocNumbers and
                ' out of the "last numbered document" lookups.
                If String.IsNullOrWhiteSpace(documentNumber) Then
                    Me.LinesWithoutDocumentNumbers.Add(New StringIntegerContainer(dataFileLine, lineNumber))
                    Dim documentWithoutNumberToCreate As Document = New Document(documentNumber, Me.UserSettings, _
                                                                                 Me.ConnectionString, Me.ExistingCities, Me.ExistingSubdivisions)
                    documentWithoutNumberToCreate.ShouldUpdate = False
                    Me.Documents.Add(documentWithoutNumberToCreate)
                Else
                    ' Matches the number case-insensitively, and only within the configured
                    ' department. SingleOrDefault throws if two Documents in the list match.
                    Dim documentToProcess As Document = Me.Documents.Where(Function(d) d.DocumentEntity.DocumentNumber.Equals(documentNumber, StringComparison.OrdinalIgnoreCase) AndAlso d.DocumentEntity.DepartmentId.Value = Me.UserSettings.SharedSettingsPage1.DepartmentId).SingleOrDefault()
                    ' Built before any new Document is added. On the first line of a number, that
                    ' number is not yet in the list; on later lines of the same number, it is.
                    Dim existingDocNumbers As List(Of String) = Me.Documents.Where(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber)).Select(Function(d) d.DocumentNumber).Distinct().ToList()

                    If documentToProcess IsNot Nothing Then

                        ' Later lines with the same number are parsed into the same Document, so
                        ' one document can span several lines. It is saved again after the line
                        ' when saveDocumentAfterProcessing is set or another document has started
                        ' since, as no new number will save it.
                        documentToProcess.ParseFieldValues(fieldValues, lineNumber, Me.IsValidating)
                        documentToProcess.ValidateFieldValuesForCreate(fieldValues, lineNumber, existingDocNumbers)
                        ' Last with a predicate picks the most recent numbered document; a
                        ' document that is not that one has already been passed by a newer number.
                        If documentToProcess.ShouldCreate AndAlso (saveDocumentAfterProcessing OrElse documentToProcess IsNot Me.Documents.Last(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber))) Then _
                            documentToProcess.SaveToDatabase()
                    Else
                        ' Flushes the previous numbered document before starting a new one,
                        ' because nothing else would save it later. This check is skipped for the
                        ' first numbered line.
                        If Me.Documents.Any(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber)) Then
                            Dim previousDoc As Document = Me.Documents.Last(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber))

                            If previousDoc.ShouldCreate Then previousDoc.SaveToDatabase()
                        End If

                        ' In create mode, ShouldUpdate is turned off, so only the creation state
                        ' (ShouldCreate) decides saving.
                        Dim documentToCreate As Document = New Document(documentNumber, Me.UserSettings, Me.ConnectionString, Me.ExistingCities, Me.ExistingSubdivisions)
                        documentToCreate.ShouldUpdate = False

                        ' The document is added to the list before parsing, so a later line with
                        ' the same number finds it through the lookup above.
                        Me.Documents.Add(documentToCreate)

                        documentToCreate.ParseFieldValues(fieldValues, lineNumber, Me.IsValidating)
                        documentToCreate.ValidateFieldValuesForCreate(fieldValues, lineNumber, existingDocNumbers)
                        If saveDocumentAfterProcessing AndAlso documentToCreate.ShouldCreate Then _
                            documentToCreate.SaveToDatabase()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same flow as ProcessDataFileLineForCreate, but with the roles swapped. ShouldCreate is
        ''' turned off, update validation runs, and ShouldUpdate decides whether a document is
        ''' saved.
        ''' </summary>
        Public Sub ProcessDataFileLineForUpdate(dataFileLine As String, lineNumber As Integer, saveDocumentAfterProcessing As Boolean)
            If Not String.IsNullOrWhiteSpace(dataFileLine.Trim()) Then
                Dim fieldValues() As String = dataFileLine.Split(CChar(If(
                    String.Equals(Me.UserSettings.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase),
                    vbTab, Me.UserSettings.SharedSettingsPage1.DataFileDelimiter)))

                Dim documentNumber As String = String.Empty

                If fieldValues.Length > Me.DocumentNumberFieldIndex Then _
                    documentNumber = fieldValues(Me.DocumentNumberFieldIndex).Trim()

                If String.IsNullOrWhiteSpace(documentNumber) Then
                    Me.LinesWithoutDocumentNumbers.Add(New StringIntegerContainer(dataFileLine, lineNumber))
                    Dim documentWithoutNumberToUpdate As Document = New Document(documentNumber, Me.UserSettings, Me.ConnectionString, Me.ExistingCities, Me.ExistingSubdivisions)
                    ' The placeholder is marked not to be created, so it plays no part in update
                    ' saves.
                    documentWithoutNumberToUpdate.ShouldCreate = False
                    Me.Documents.Add(documentWithoutNumberToUpdate)
                Else
                    Dim documentToProcess As Document = Me.Documents.Where(Function(d) d.DocumentEntity.DocumentNumber.Equals(documentNumber, StringComparison.OrdinalIgnoreCase) AndAlso d.DocumentEntity.DepartmentId.Value = Me.UserSettings.SharedSettingsPage1.DepartmentId).SingleOrDefault()
                    Dim existingDocNumbers As List(Of String) = Me.Documents.Where(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber)).Select(Function(d) d.DocumentNumber).Distinct().ToList()

                    If documentToProcess IsNot Nothing Then
                        documentToProcess.ParseFieldValues(fieldValues, lineNumber, Me.IsValidating)
                        documentToProcess.ValidateFieldValuesForUpdate(fieldValues, lineNumber, existingDocNumbers)
                        If documentToProcess.ShouldUpdate AndAlso (saveDocumentAfterProcessing OrElse documentToProcess IsNot Me.Documents.Last(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber))) Then _
                            documentToProcess.SaveToDatabase()
                    Else
                        If Me.Documents.Any(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber)) Then
                            Dim previousDoc As Document = Me.Documents.Last(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber))

                            ' Saves the previous numbered document only if its update state allows
                            ' it, mirroring the create path.
                            If previousDoc.ShouldUpdate Then previousDoc.SaveToDatabase()
                        End If

                        Dim documentToUpdate As Document = New Document(documentNumber, Me.UserSettings, Me.ConnectionString, Me.ExistingCities, Me.ExistingSubdivisions)
                        documentToUpdate.ShouldCreate = False
                        Me.Documents.Add(documentToUpdate)

                        documentToUpdate.ParseFieldValues(fieldValues, lineNumber, Me.IsValidating)
                        documentToUpdate.ValidateFieldValuesForUpdate(fieldValues, lineNumber, existingDocNumbers)
                        If saveDocumentAfterProcessing AndAlso documentToUpdate.ShouldUpdate Then _
                            documentToUpdate.SaveToDatabase()
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' Builds the supporting-records report: the title, then each non-empty section framed by
        ''' asterisk rules, in the output folder. The file name uses StartTime, so the report
        ''' methods set StartTime before calling this.
        ''' </summary>
        Private Sub _WriteProcessDataSupportingRecordsAddedResults(args As DataIntegrationWizardArgs)
            Dim dtAddedFileName As String = $"{process_data_added_supporting_records_file_name} {Me.StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim dtAddedResultsFilePath As String = IO.Path.Combine(Me.UserSettings.SharedSettingsPage1.OutputFileFolder, dtAddedFileName)
            Dim textToWrite As StringBuilder = New StringBuilder()
            Dim hasResults As Boolean

            ' Write Import Type
            Dim titleText As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText,
                                                                           True, Me.UserSettings, Me.StartTime, Me.EndTime), "<.*?>", String.Empty)
            textToWrite.AppendLine(titleText)

            ' Write Added Records
            If Me.InstrumentsToAdd.Any() Then
                textToWrite.AppendLine("*******************************************************************************")
                textToWrite.AppendLine()
                textToWrite.AppendLine($"There were {Me.InstrumentsToAdd.Count.ToString("N0")} instruments added:")
                textToWrite.AppendLine()
                For Each instrument In Me.InstrumentsToAdd.OrderBy(Function(r) r)
                    textToWrite.AppendLine($"{Constants.vbTab}Instrument Name: {instrument}")
                    textToWrite.AppendLine()
                Next
                textToWrite.AppendLine("*******************************************************************************")
                textToWrite.AppendLine()
                hasResults = True
            End If

            ' The Subdivision option lists only subdivisions. CityAndSubdivision lists cities and
            ' then subdivisions with their mapped city names. Any other option adds nothing after
            ' the instruments.
            If Me.UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.Subdivision Then
                If Me.SubdivisionsToCreate.Any() Then
                    textToWrite.AppendLine("*******************************************************************************")
                    textToWrite.AppendLine()
                    textToWrite.AppendLine($"There were {Me.SubdivisionsToCreate.Count.ToString("N0")} subdivisions added:")
                    textToWrite.AppendLine()
                    For Each subdivision In Me.SubdivisionsToCreate.OrderBy(Function(r) r.SubdivisionEntity.Name)
                        textToWrite.AppendLine($"{Constants.vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
                        textToWrite.AppendLine()
                    Next
                    textToWrite.AppendLine("*******************************************************************************")
                    textToWrite.AppendLine()
                    hasResults = True
                End If
            ElseIf Me.UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.CityAndSubdivision Then
                If Me.CitiesToCreate.Any() Then
                    textToWrite.AppendLine("*******************************************************************************")
                    textToWrite.AppendLine()
                    textToWrite.AppendLine($"There were {Me.CitiesToCreate.Count.ToString("N0")} cities added:")
                    textToWrite.AppendLine()
                    For Each city In Me.CitiesToCreate.OrderBy(Function(r) r.CityName)
                        textToWrite.AppendLine($"{Constants.vbTab}City Name: {city.CityName}")
                        textToWrite.AppendLine()
                    Next
                    textToWrite.AppendLine("*******************************************************************************")
                    textToWrite.AppendLine()
                    hasResults = True
                End If

                If Me.SubdivisionsToCreate.Any() Then
                    textToWrite.AppendLine("*******************************************************************************")
                    textToWrite.AppendLine()
                    textToWrite.AppendLine($"There were {Me.SubdivisionsToCreate.Count.ToString("N0")} subdivisions added:")
                    textToWrite.AppendLine()
                    For Each subdivision In Me.SubdivisionsToCreate.OrderBy(Function(r) r.SubdivisionEntity.Name)
                        textToWrite.AppendLine($"{Constants.vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
                        textToWrite.AppendLine($"{Constants.vbTab}City Name: {subdivision.MappedCityName}")
                        textToWrite.AppendLine()
                    Next
                    textToWrite.AppendLine("*******************************************************************************")
                    textToWrite.AppendLine()
                    hasResults = True
                End If
            End If
            ' hasResults is set by every section that writes, so this line appears only when all
            ' sections were empty; the file then has the title and this notice.
            If Not hasResults Then textToWrite.AppendLine("***** There were no supporting records added *****")
            WriteAllTextToFile(textToWrite.ToString(), dtAddedResultsFilePath)
        End Sub

        ''' <summary>
        ''' The Contains check stops the same item from being listed twice when an event repeats a
        ''' subdivision already present.
        ''' </summary>
        Private Sub handle_subdivision_added(addedSubdivision As SubdivisionEditItem)
            If Not ExistingSubdivisions.Contains(addedSubdivision) Then Me.ExistingSubdivisions.Add(addedSubdivision)
        End Sub

        ''' <summary>
        ''' Appends every published city with no duplicate check, unlike the subdivision handler.
        ''' </summary>
        Private Sub handle_city_added(addedCity As CityEntity)
            Me.ExistingCities.Add(addedCity)
        End Sub


        ''' <summary>
        ''' Creates the output folder first, because every writer combines its file path with it.
        ''' The times are set before the writers because file names and titles use them. Only the
        ''' summary step differs from the update report.
        ''' </summary>
        Public Sub ReportProcessDataResultsForCreate(args As DataIntegrationWizardArgs, processStartTime As Date, processEndTime As Date)
            If Not IO.Directory.Exists(UserSettings.SharedSettingsPage1.OutputFileFolder) Then
                IO.Directory.CreateDirectory(UserSettings.SharedSettingsPage1.OutputFileFolder)
            End If

            Me.StartTime = processStartTime
            Me.EndTime = processEndTime

            WriteSummaryResultsForCreate(args)
            WriteCriticalResults(args)
            WriteNonCriticalResults(args)
            _WriteProcessDataSupportingRecordsAddedResults(args)
        End Sub

        ''' <summary>
        ''' Same sequence as the create report, except that WriteSummaryResultsForUpdate writes the
        ''' summary.
        ''' </summary>
        Public Sub ReportProcessDataResultsForUpdate(args As DataIntegrationWizardArgs, processStartTime As Date, processEndTime As Date)
            If Not IO.Directory.Exists(UserSettings.SharedSettingsPage1.OutputFileFolder) Then
                IO.Directory.CreateDirectory(UserSettings.SharedSettingsPage1.OutputFileFolder)
            End If

            Me.StartTime = processStartTime
            Me.EndTime = processEndTime

            WriteSummaryResultsForUpdate(args)
            WriteCriticalResults(args)
            WriteNonCriticalResults(args)
            _WriteProcessDataSupportingRecordsAddedResults(args)
        End Sub


        ''' <summary>
        ''' Dispose only removes the two event handlers, so the preloaded lists stop receiving
        ''' additions from the aggregator.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            AppEvents.DocuProEventAggregator.GetEvent(Of CityAdded).Unsubscribe(AddressOf handle_city_added)
            AppEvents.DocuProEventAggregator.GetEvent(Of SubdivisionAdded).Unsubscribe(AddressOf handle_subdivision_added)
        End Sub

#End Region

    End Class

End Namespace

' Validates a delimited data file line by line before documents are created or updated, grouping
' lines into Document objects by a case-insensitive document number and then writing result
' reports. The constructor resolves the mapped column indexes, loads existing legal lookups when
' legal indexing is on, and subscribes to city and subdivision added events so those lookups stay
' current during the run. Each line passes through _GetDocumentNumber, then either the
' missing-number path or a lookup that finds or creates a Document, which parses and validates the
' line. After all lines, one of the Report methods writes the results, and Dispose drops the event
' subscriptions.
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO

Imports System.IO
Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.Events
Imports DocuPro.Services
Imports DataIntegrationWizard.Classes
Imports Utilities.Classes.Core

Namespace POCO
    Public Class ValidateDataResults
        Inherits ProcessDataResultsBase
        Implements IDisposable

#Region " Constructor "

        ''' <summary>
        ''' Requires the settings to map exactly one field to DocNumber: SingleOrDefault throws when
        ''' two mappings match, and a missing mapping leaves documentNumberField as Nothing before
        ''' its FieldIndex is read.
        ''' </summary>
        Public Sub New(dbConnectionString As String, wizardSettings As DataIntegrationWizardSettings)
            MyBase.New(True)
            Documents = New List(Of Document)
            LinesWithoutDocumentNumbers = New List(Of StringIntegerContainer)
            ConnectionString = dbConnectionString
            UserSettings = wizardSettings
            Dim documentNumberField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField?.Field = Enums.DataIntegrationWizardMelriBexFields.DocNumber)
            Dim instrumentNameField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField?.Field = Enums.DataIntegrationWizardMelriBexFields.InstrumentName)

            Dim instrumentCodeField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField?.Field = Enums.DataIntegrationWizardMelriBexFields.InstrumentCode)

            Dim customerNameField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField?.Field = Enums.DataIntegrationWizardMelriBexFields.CustomerName)

            DocumentNumberFieldIndex = documentNumberField.FieldIndex
            ' Optional mappings fall back to -1, so an unmapped instrument name, instrument code
            ' or customer name column is marked by a negative index rather than an error.
            InstrumentNameFieldIndex = If(instrumentNameField?.FieldIndex, -1)
            InstrumentCodeFieldIndex = If(instrumentCodeField?.FieldIndex, -1)
            CustomerNameFieldIndex = If(customerNameField?.FieldIndex, -1)

            _documentService = New DocumentService(dbConnectionString)

            'It'd be nice to tell me where this is needed... Because it's all validation that needs these things.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> Enums.LegalIndexingOptions.NoLegals Then
                ' Lookups are loaded only when legal indexing is enabled, and cities only for the
                ' CityAndSubdivision option, so in other modes ExistingCities stays Nothing and
                ' each new Document receives Nothing for it.
                Dim service = New LegalsService(dbConnectionString)
                ExistingSubdivisions = service.GetSubdivisionGridItems(Nothing)
                ExistingTRSRecords = service.GetTRSGridItems(New DocuPro.Common.Criteria.TRSCriteria)
                If UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.CityAndSubdivision Then _
                    ExistingCities = service.GetCityEntities(False)
            End If

            ' Handlers run on the publishing thread, and passing False for keeping the subscriber
            ' alive means the aggregator holds only a weak reference to this object; Dispose
            ' removes both subscriptions.
            AppEvents.DocuProEventAggregator.GetEvent(Of CityAdded).Subscribe(AddressOf handle_city_added, ThreadOption.PublisherThread, False, Nothing)
            AppEvents.DocuProEventAggregator.GetEvent(Of SubdivisionAdded).Subscribe(AddressOf handle_subdivision_added, ThreadOption.PublisherThread, False, Nothing)
        End Sub

#End Region

#Region " Private Member Declarations "

        ''' <summary>
        ''' Zero-based column position of the document number within a split line, set once in the
        ''' constructor.
        ''' </summary>
        Private Property DocumentNumberFieldIndex As Integer
        Private Property ConnectionString As String

        Private Property ExistingSubdivisions As List(Of SubdivisionEditItem)
        Private Property ExistingCities As List(Of CityEntity)
        Private Property ExistingTRSRecords As List(Of TRSGridItem)
        Private ReadOnly _documentService As DocumentService
#End Region

        ''' <summary>
        ''' Create-mode validation of one line: whitespace-only lines are skipped without any
        ''' record, lines sharing a number (ignoring case) are merged into one Document, and a
        ''' first-seen number starts a new Document flagged not to be updated.
        ''' </summary>
        Public Sub ValidateDataFileLineForCreate(dataFileLine As String, lineNumber As Integer)
            Dim lineParts As String()
            If String.IsNullOrWhiteSpace(dataFileLine.Trim()) Then
                Exit Sub
            End If

            Dim documentNumber = _GetDocumentNumber(dataFileLine, lineParts)

            ' We aren't going to ignore documents without document numbers
            If String.IsNullOrWhiteSpace(documentNumber) Then
                _RecordLineMissingDocumentNumber(dataFileLine, documentNumber, lineNumber)
            Else
                ' Non-blank numbers are unique ignoring case, because a Document is added only
                ' when this lookup fails, so SingleOrDefault finds at most one; blank placeholders
                ' cannot match since this branch only runs for non-blank numbers.
                Dim doc As Document = Documents.Where(Function(d As Document) _
                                                          d.DocumentNumber.Equals(documentNumber,
                                                                                  StringComparison.OrdinalIgnoreCase)).SingleOrDefault()

                ' Built before any new Document is added, so for a first-seen number the list
                ' excludes that number and for a repeat line it includes it; placeholders are
                ' filtered out. Example: Documents "A1", "A2", "" and a line numbered "a2" match
                ' A2, and existingDocs is {"A1", "A2"}.
                Dim existingDocs As List(Of String) =
                    Documents.Where(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber)) _
                    .Select(Function(d) d.DocumentNumber) _
                    .Distinct().ToList()


                If doc Is Nothing Then
                    ' Only cleanup and move on if we are creating a "New Document" meaning the document number changed from last record processed..
                    ' Otherwise we keep aggregating lines into a single Document entity to account for all additional fields.
                    ' OR NOT, this way we can NOT include fields on the UPDATE.....
                    doc = _CleanupPreviousDocumentAndAddNew(documentNumber)
                    doc.ShouldUpdate = False
                ElseIf doc.DocumentEntity Is Nothing Then
                    ' A later number has cleaned this document up, and it is not parsed again.
                    Exit Sub
                End If

                doc.ParseFieldValues(lineParts, lineNumber, IsValidating)
                doc.ValidateFieldValuesForCreate(lineParts, lineNumber, existingDocs)
            End If
        End Sub

        ''' <summary>
        ''' Only the most recent Document is cleaned up before the new one is appended with the
        ''' shared settings, connection string and the current city and subdivision lookups.
        ''' </summary>
        Private Function _CleanupPreviousDocumentAndAddNew(documentNumber As String) As Document

            'cleanup the previous document's typelists...
            If Documents.Any() Then
                ' Only the most recently added Document is cleaned up, and it may be a
                ' blank-number placeholder. A later line for an earlier number is passed over.
                Dim previous_doc = Documents(Documents.Count - 1)
                If previous_doc IsNot Nothing Then
                    previous_doc.CleanUp() 'do not re-parse on ValidateMode...
                End If
            End If

            Dim doc As New _
                Document(documentNumber, UserSettings, ConnectionString,
                ExistingCities, ExistingSubdivisions)
            Documents.Add(doc)

            Return doc
        End Function

        ''' <summary>
        ''' Update-mode counterpart of ValidateDataFileLineForCreate with the same skipping,
        ''' grouping and placeholder rules; a first-seen document is instead flagged not to be
        ''' created, and lines are checked with ValidateFieldValuesForUpdate.
        ''' </summary>
        Public Sub ValidateDataFileLineForUpdate(dataFileLine As String, lineNumber As Integer)
            Dim lineParts As String()
            If String.IsNullOrWhiteSpace(dataFileLine.Trim()) Then
                Exit Sub
            End If

            Dim documentNumber = _GetDocumentNumber(dataFileLine, lineParts)

            ' We aren't going to ignore documents without document numbers
            If String.IsNullOrWhiteSpace(documentNumber) Then
                _RecordLineMissingDocumentNumber(dataFileLine, documentNumber, lineNumber)
            Else
                Dim doc As Document = Documents.Where(Function(d As Document) _
                                                          d.DocumentNumber.Equals(documentNumber,
                                                                                  StringComparison.OrdinalIgnoreCase)).SingleOrDefault()

                Dim existingDocs As List(Of String) =
                    Documents.Where(Function(d) Not String.IsNullOrWhiteSpace(d.DocumentNumber)) _
                    .Select(Function(d) d.DocumentNumber) _
                    .Distinct().ToList()

                If doc Is Nothing Then
                    ' Only cleanup and move on if we are creating a "New Document" meaning the document number changed from last record processed..
                    ' Otherwise we keep aggregating lines into a single Document entity to account for all additional fields.
                    ' OR NOT, this way we can NOT include fields on the UPDATE.....
                    doc = _CleanupPreviousDocumentAndAddNew(documentNumber)
                    doc.ShouldCreate = False
                ElseIf doc.DocumentEntity Is Nothing Then
                    ' A later number has cleaned this document up, and it is not parsed again.
                    Exit Sub
                End If

                doc.ParseFieldValues(lineParts, lineNumber, IsValidating)

                doc.ValidateFieldValuesForUpdate(lineParts, lineNumber, existingDocs)
            End If
        End Sub

        ''' <summary>
        ''' Splits on one character: the setting "vbtab" in any case means a tab, otherwise CChar
        ''' takes the first character of the configured delimiter. Example: delimiter "|" and index
        ''' 0 on "D100 |Deed" give "D100" after trimming; index 3 on "a|b" (two parts) gives the
        ''' empty string, which the caller treats as a missing number. lineParts is returned ByRef
        ''' so the caller reuses the same split.
        ''' </summary>
        Private Function _GetDocumentNumber(dataFileLine As String, ByRef lineParts As String()) As String
            lineParts = dataFileLine.Split(
                CChar(If(String.Equals(UserSettings.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase),
                   vbTab, UserSettings.SharedSettingsPage1.DataFileDelimiter)))
            Dim documentNumber = String.Empty

            If lineParts.Length > Me.DocumentNumberFieldIndex Then
                documentNumber = lineParts(Me.DocumentNumberFieldIndex).Trim()
            End If

            Return documentNumber
        End Function

        ''' <summary>
        ''' Keeps the raw line with its number and appends a blank-numbered placeholder Document;
        ''' the placeholder is left out of existingDocs and never found by number, but it becomes
        ''' the most recent Document that the next new number cleans up.
        ''' </summary>
        Private Sub _RecordLineMissingDocumentNumber(dataFileLine As String, documentNumber As String,
                                                     lineNumber As Integer)
            LinesWithoutDocumentNumbers.Add(New StringIntegerContainer(dataFileLine, lineNumber))
            Documents.Add(New Document(documentNumber, UserSettings, ConnectionString,
                                       ExistingCities, ExistingSubdivisions))
        End Sub


        ''' <summary>
        ''' Keeps the subdivision lookup current when one is added during the run, so Documents
        ''' created afterwards receive a list that includes it.
        ''' </summary>
        Private Sub handle_subdivision_added(addedSubdivision As SubdivisionEditItem)
            ExistingSubdivisions.Add(addedSubdivision)
        End Sub

        ''' <summary>
        ''' Mirrors handle_subdivision_added for cities.
        ''' </summary>
        Private Sub handle_city_added(addedCity As CityEntity)
            ExistingCities.Add(addedCity)
        End Sub


        ''' <summary>
        ''' The output folder, with any missing parent folders, is created first, the run times are
        ''' stored on the base class, and then the summary, non-critical and critical results are
        ''' written in that order.
        ''' </summary>
        Public Sub ReportValidateDataResultsForCreate(args As DataIntegrationWizardArgs, processStartTime As Date,
                                                      processEndTime As Date)
            If Not Directory.Exists(UserSettings.SharedSettingsPage1.OutputFileFolder) Then
                Directory.CreateDirectory(UserSettings.SharedSettingsPage1.OutputFileFolder)
            End If

            StartTime = processStartTime
            EndTime = processEndTime

            WriteSummaryResultsForCreate(args)

            WriteNonCriticalResults(args)

            WriteCriticalResults(args)
        End Sub

        ''' <summary>
        ''' Same sequence as ReportValidateDataResultsForCreate except for the update-mode summary.
        ''' </summary>
        Public Sub ReportValidateDataResultsForUpdate(args As DataIntegrationWizardArgs, processStartTime As Date,
                                                      processEndTime As Date)
            If Not Directory.Exists(UserSettings.SharedSettingsPage1.OutputFileFolder) Then
                Directory.CreateDirectory(UserSettings.SharedSettingsPage1.OutputFileFolder)
            End If

            StartTime = processStartTime
            EndTime = processEndTime

            WriteSummaryResultsForUpdate(args)

            WriteNonCriticalResults(args)

            WriteCriticalResults(args)
        End Sub

        ''' <summary>
        ''' Removes both event handlers so later city or subdivision events no longer reach this
        ''' instance; the loaded lists and Documents are left as they are.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            AppEvents.DocuProEventAggregator.GetEvent(Of CityAdded).Unsubscribe(AddressOf handle_city_added)
            AppEvents.DocuProEventAggregator.GetEvent(Of SubdivisionAdded).Unsubscribe(AddressOf handle_subdivision_added)
        End Sub
    End Class
End Namespace

' Holds the results of the data integration processing step: the parsed documents plus summaries
' derived from them, such as how many instruments and related documents will be created, which
' documents failed to process or save, and which cities and subdivisions are missing, unnamed or
' mismatched. The constructor reads the field mapping to find the document number and instrument
' name columns. When legal indexing is on, it also preloads existing subdivisions, TRS records and
' cities through LegalsService. It subscribes to city and subdivision added events so those events
' reach this instance's handlers. Each summary property recomputes its result from Documents on
' every read.
Imports DataIntegrationWizard.Commands
Imports MoreLinq
Imports DataIntegrationWizard.Events
Imports DocuPro.Services
Imports DocuPro.Common.POCO
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Repositories
Imports DocuPro.Common.Enums
Imports DocuPro.Common.Core

Namespace POCO

    Partial Public Class DataIntegrationProcessDataResults
        Implements IDisposable

        Private Const process_data_summary_file_name As String = "Process Data - Summary"

        Private Const process_data_critical_issues_file_name As String = "Process Data - Critical Issues"

        Private Const process_data_non_critical_issues_file_name As String = "Process Data - Non Critical Issues"

        Private Const process_data_added_supporting_records_file_name As String = "Process Data - Added Supporting Records"

        Private ReadOnly _documentService As DocumentService

        Public Sub New(dbConnectionString As String, wizardSettings As DataIntegrationWizardData)
            ConnectionString = dbConnectionString
            UserSettings = wizardSettings

            ' SingleOrDefault throws if more than one mapped field targets the same DocuPro field,
            ' so each target may be mapped at most once.
            Dim docNumMap = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DocuProFields.DocumentNumber)
            Dim instrumentNameMap = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DocuProFields.InstrumentName)

            ' A document number mapping must be present; unlike the instrument name, there is no
            ' fallback if docNumMap is Nothing.
            DocumentNumberFieldIndex = docNumMap.FieldIndex
            ' -1 marks an unmapped instrument name column, since a real field index is never
            ' negative.
            InstrumentNameFieldIndex = If(instrumentNameMap Is Nothing, -1, instrumentNameMap.FieldIndex)

            _documentService = New DocumentService(dbConnectionString)

            ' Existing legal records are loaded only when legal indexing is not None, and cities
            ' only for the Cities option; otherwise these collections are not loaded here.
            If CType(UserSettings.SharedSettingsPage1.LegalIndexing, LegalIndexingOptions) <> LegalIndexingOptions.None Then
                Dim legalService = New LegalsService(dbConnectionString)
                ExistingSubdivisions = legalService.GetSubdivisionGridItems(Nothing)
                ExistingTRSRecords = legalService.GetTRSGridItems(New DocuPro.Common.Criteria.TRSCriteria())

                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Cities Then
                    ExistingCities = legalService.GetCityEntities(False)
                End If
            End If

            ' The handlers are bound with AddressOf to this instance, so cities and subdivisions
            ' added elsewhere are reported back to these results.
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of CityAdded).Subscribe(AddressOf handle_city_added)
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of SubdivisionAdded).Subscribe(AddressOf handle_subdivision_added)
        End Sub


        ''' <summary>
        ''' Starts as an empty list so the summary properties below can query it without a null
        ''' check.
        ''' </summary>
        Public Property Documents() As New List(Of DataIntegrationWizardDocument)

        Public Property InstrumentNameFieldIndex As Integer

        Public Property LinesInFile As Integer

        Public Property LinesWithoutDocumentNumbers As New List(Of StringIntegerContainer)

        Public ReadOnly Property NumberOfInstrumentsToCreate As Integer
            Get
                ' Counts distinct mapped instrument names rather than documents: three documents
                ' mapped to "Deed", "Deed" and "Lien" give 2. DistinctBy keeps the first document
                ' for each name.
                Return Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Instrument IsNot Nothing AndAlso doc.Instrument.ShouldCreate).DistinctBy(Function(i) i.Instrument.MappedInstrumentName).Count
            End Get
        End Property

        Public ReadOnly Property NumberOfInstrumentsToSkip As Integer
            Get
                ' Uses the same distinct-name rule as NumberOfInstrumentsToCreate, but only for
                ' instruments flagged ShouldSkip.
                Return Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Instrument IsNot Nothing AndAlso doc.Instrument.ShouldSkip).DistinctBy(Function(i) i.Instrument.MappedInstrumentName).Count
            End Get
        End Property

        Public ReadOnly Property NumberOfRelatedDocumentsToCreate As Integer
            Get
                ' Unlike the instrument counts, this is per document, so two documents pointing at
                ' the same related document count twice.
                Return Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.RelatedDocument IsNot Nothing AndAlso doc.RelatedDocument.RelatedDocumentEntity IsNot Nothing).Count
            End Get
        End Property

        Public ReadOnly Property DocumentsWithProcessingErrors As List(Of DataIntegrationWizardDocument)
            Get
                ' A ProcessingError that is empty or only whitespace counts as no error.
                Return Me.Documents.Where(Function(d) Not String.IsNullOrWhiteSpace(d.ProcessingError)).ToList
            End Get
        End Property

        Public ReadOnly Property DocumentsWithSaveErrors As List(Of DataIntegrationWizardDocument)
            Get
                ' SaveError follows the same rule: whitespace alone does not mark a document as
                ' failed.
                Return Me.Documents.Where(Function(d) Not String.IsNullOrWhiteSpace(d.SaveError)).ToList
            End Get
        End Property

        Public ReadOnly Property SubdivisionsWithInvalidCityCombination As List(Of DataIntegrationWizardSubdivision)
            Get
                Dim subdiv As New List(Of DataIntegrationWizardSubdivision)

                Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList.ForEach(
                    Sub(d)
                        ' Collects subdivisions whose IsSubdivisionInCity flag is false, across
                        ' all legals of every document that has legals.
                        subdiv.AddRange(d.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso Not l.Subdivision.IsSubdivisionInCity).Select(Function(l) l.Subdivision))
                    End Sub)

                ' The anonymous type uses Key fields, so two entries are equal only when both the
                ' subdivision name and the mapped city match. "Oak Hills" in city A twice and in
                ' city B once gives 2 entries.
                Return subdiv.DistinctBy(Function(s) New With {Key s.SubdivisionEntity.Name, Key .City = s.MappedCityName}).ToList
            End Get
        End Property

        Public ReadOnly Property CitiesThatDoNotExistInMelriBex As List(Of DataIntegrationWizardCity)
            Get
                Dim cities As New List(Of DataIntegrationWizardCity)

                Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList.ForEach(
                    Sub(d)
                        cities.AddRange(d.Legals.Where(Function(l) l.City IsNot Nothing AndAlso Not l.City.DoesCityExistInMelriBex).Select(Function(l) l.City))
                    End Sub)

                ' Removes duplicates by city name only, so one entry is reported per missing city
                ' no matter how many legals reference it.
                Return cities.DistinctBy(Function(c) c.CityEntity.CityName).ToList
            End Get
        End Property

        Public ReadOnly Property SubdivisionsThatDoNotExistInMelriBex As List(Of DataIntegrationWizardSubdivision)
            Get
                Dim subdivs As New List(Of DataIntegrationWizardSubdivision)

                Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList.ForEach(
                    Sub(d)
                        subdivs.AddRange(d.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso Not l.Subdivision.DoesSubdivisionExistInMelriBex).Select(Function(l) l.Subdivision))
                    End Sub)

                ' Removes duplicates by subdivision name alone, ignoring the city.
                Return subdivs.DistinctBy(Function(c) c.SubdivisionEntity.Name).ToList
            End Get
        End Property

        Public ReadOnly Property CitesWhereNameNotProvided As List(Of DataIntegrationWizardCity)
            Get
                Dim cities As New List(Of DataIntegrationWizardCity)

                Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList.ForEach(
                    Sub(d)
                        cities.AddRange(d.Legals.Where(Function(l) l.City IsNot Nothing AndAlso l.City.IsCityMissingFromDataFile).Select(Function(l) l.City))
                    End Sub)

                ' No duplicates are removed here; one entry is returned for each legal whose city
                ' is missing from the data file.
                Return cities
            End Get
        End Property

        Public ReadOnly Property SubdivisionsWhereNameNotProvided As List(Of DataIntegrationWizardSubdivision)
            Get
                Dim subdivs As New List(Of DataIntegrationWizardSubdivision)

                Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList.ForEach(
                    Sub(d)
                        subdivs.AddRange(d.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso l.Subdivision.IsSubdivisionMissingFromData).Select(Function(l) l.Subdivision))
                    End Sub)

                ' Like CitesWhereNameNotProvided, this returns one entry per affected legal with
                ' no duplicate removal.
                Return subdivs
            End Get
        End Property
    End Class

End Namespace

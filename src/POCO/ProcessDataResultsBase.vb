' Holds the outcome of one data-integration run, flagged as validation or processing, and derives
' issue lists on demand from its Documents. Most getters walk only documents whose Legals list is
' non-empty and collect the cities, subdivisions or legals that fail one of their own flags. Some
' getters then keep one entry per key using MoreLinq DistinctBy, which keeps the first item seen.
' Documents must be assigned before any getter is read, because every getter dereferences it. The
' instrument getter also needs UserSettings and writes the two instrument index properties as it
' runs.
Imports DevExpress.XtraGrid.Columns
Imports DocuPro.Common.POCO
Imports MoreLinq

Namespace POCO
Partial Public Class ProcessDataResultsBase
    ''' <summary>
    ''' Each mode, validation or processing, has three report names: a summary, critical issues and
    ''' non-critical issues.
    ''' </summary>
    Private Const validate_data_summary_file_name As String = "Validate Data - Summary"
    Private Const validate_data_critical_issues_file_name As String = "Validate Data - Critical Issues"
    Private Const validate_data_non_critical_issues_file_name As String = "Validate Data - Non Critical Issues"
    Private Const process_data_summary_file_name As String = "Process Data - Summary"
    Private Const process_data_critical_issues_file_name As String = "Process Data - Critical Issues"
    Private Const process_data_non_critical_issues_file_name As String = "Process Data - Non Critical Issues"
    ''' <summary>
    ''' Only IsValidating is set here, so Documents, UserSettings and the other lists stay Nothing
    ''' until the caller assigns them.
    ''' </summary>
    Public Sub New(ByVal isValidationProcess As Boolean)
        Me.IsValidating = isValidationProcess
    End Sub

    Public Property StartTime As Date
    Public Property EndTime As Date
    Public Property UserSettings As DataIntegrationWizardSettings
    Public Property IsValidating As Boolean
    Public Property Documents As List(Of Document)

    ''' <summary>
    ''' Both instrument indexes are written by MappedInstrumentsThatDoNotExistInMelriBex, and -1
    ''' means the field is not mapped, so read them only after that getter has run.
    ''' </summary>
    Public Property InstrumentNameFieldIndex As Integer
    Public Property InstrumentCodeFieldIndex As Integer
    Public Property CustomerNameFieldIndex As Integer
    Public Property LinesInFile As Integer

    Public Property LinesWithoutDocumentNumbers As List(Of DocuPro.Common.POCO.StringIntegerContainer)

    Public ReadOnly Property SubdivisionsWithInvalidCityCombination As List(Of Subdivision)
        Get
            ' Items are collected across all documents first and deduplicated once at the end, so
            ' a repeat in a later document is still removed.
            Dim listOfSubdivisions As New List(Of Subdivision)
            ' Documents with a Nothing Legals list are skipped before Any is called, and documents
            ' with an empty list add nothing anyway.
            Dim documentsWithLegals = Me.Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
            For Each document In documentsWithLegals
                listOfSubdivisions.AddRange(document.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso Not l.Subdivision.IsSubdivisionInCity).Select(Function(l) l.Subdivision))
            Next
            ' An anonymous type with Key fields compares by value, so the key is the name pair.
            ' For example, subdivision A in city X and subdivision A in city Y are both kept, but
            ' a second A in X is dropped.
            Return listOfSubdivisions.DistinctBy(Function(s) New With {Key s.MappedSubdivisionName, Key s.MappedCityName}).ToList
        End Get
    End Property

    Public ReadOnly Property CitiesThatDoNotExistInMelriBex As List(Of City)
        Get
            Dim listOfCities As New List(Of City)
            Dim documentsWithLegals = Me.Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
            For Each document In documentsWithLegals
                listOfCities.AddRange(document.Legals.Where(Function(l) l.City IsNot Nothing AndAlso Not l.City.DoesCityExistInMelriBex).Select(Function(l) l.City))
            Next
            ' Cities are deduplicated by the name on CityEntity, so a Legal whose City has no
            ' CityEntity would fail here.
            Return listOfCities.DistinctBy(Function(c) c.CityEntity.CityName).ToList
        End Get
    End Property

    Public ReadOnly Property SubdivisionsThatDoNotExistInMelriBex As List(Of Subdivision)
        Get
            Dim listOfSubdivisions As New List(Of Subdivision)
            Dim documentsWithLegals = Me.Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
            For Each document In documentsWithLegals
                listOfSubdivisions.AddRange(document.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso Not l.Subdivision.DoesSubdivisionExistInMelriBex).Select(Function(l) l.Subdivision))
            Next
            ' Unlike the invalid-combination list, this key is the subdivision name alone, so the
            ' same name in two cities appears once.
            Return listOfSubdivisions.DistinctBy(Function(c) c.MappedSubdivisionName).ToList
        End Get
    End Property

    Public ReadOnly Property CitesWhereNameNotProvided As List(Of City)
        Get
            Dim listOfCities As New List(Of City)
            Dim documentsWithLegals = Me.Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
            For Each document In documentsWithLegals
                listOfCities.AddRange(document.Legals.Where(Function(l) l.City IsNot Nothing AndAlso l.City.IsCityMissingFromDataFile).Select(Function(l) l.City))
            Next
            ' This list is not deduplicated, so a city appears once for every legal that lacks a
            ' city name.
            Return listOfCities
        End Get
    End Property

    Public ReadOnly Property SubdivisionsWhereNameNotProvided As List(Of Subdivision)
        Get
            Dim listOfSubdivisions As New List(Of Subdivision)
            Dim documentsWithLegals = Me.Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
            For Each document In documentsWithLegals
                listOfSubdivisions.AddRange(document.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso l.Subdivision.IsSubdivisionMissingFromData).Select(Function(l) l.Subdivision))
            Next
            ' No deduplication, so there is one entry per legal with the flag.
            Return listOfSubdivisions
        End Get
    End Property

    Public ReadOnly Property LegalsWithSubdivisionsWhereNameNotProvided As List(Of DataIntegrationWizardLegal)
        Get
            ' This uses the same filter and order as SubdivisionsWhereNameNotProvided, so item i
            ' here is the legal that owns item i of that list.
            Dim listOfLegals As New List(Of DataIntegrationWizardLegal)
            Dim documentsWithLegals = Me.Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
            For Each document In documentsWithLegals
                listOfLegals.AddRange(document.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso l.Subdivision.IsSubdivisionMissingFromData))
            Next
            Return listOfLegals
        End Get
    End Property

    Public ReadOnly Property LegalsWithCitiesWhereNameNotProvided As List(Of DataIntegrationWizardLegal)
        Get
            ' This mirrors CitesWhereNameNotProvided in filter and order, so the two lists line up
            ' index by index.
            Dim listOfLegals As New List(Of DataIntegrationWizardLegal)
            Dim documentsWithLegals = Me.Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
            For Each document In documentsWithLegals
                listOfLegals.AddRange(document.Legals.Where(Function(l) l.City IsNot Nothing AndAlso l.City.IsCityMissingFromDataFile))
            Next
            Return listOfLegals
        End Get
    End Property

    Public ReadOnly Property MappedInstrumentsThatDoNotExistInMelriBex As List(Of DataIntegrationWizardInstrument)
        Get
            ' Documents with no instrument are dropped here, but the documents themselves are not
            ' null-checked, unlike the document-level getter below.
            Dim instruments = Me.Documents.[Select](Function(doc) doc.Instrument).Where(Function(i) i IsNot Nothing AndAlso Not i.MappedInstrumentExistsInMelriBex).ToList
            ' SingleOrDefault throws if more than one mapped field points at the same MelriBex
            ' field, so each MelriBex field may be mapped at most once.
            Dim instrumentNameFieldSetting = Me.UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.InstrumentName).SingleOrDefault
            Dim instrumentCodeFieldSetting = Me.UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.InstrumentCode).SingleOrDefault
            ' If the name field is unmapped, this stores -1, and that value then chooses dedup by
            ' instrument code on the return line.
            Me.InstrumentNameFieldIndex = If(instrumentNameFieldSetting IsNot Nothing, instrumentNameFieldSetting.FieldIndex, -1)
            Me.InstrumentCodeFieldIndex = If(instrumentCodeFieldSetting IsNot Nothing, instrumentCodeFieldSetting.FieldIndex, -1)
            ' Duplicates are removed by instrument name whenever the name field is mapped (index
            ' zero or above); an index of -1 removes them by instrument code.
            Return If(Me.InstrumentNameFieldIndex >= 0, instruments.DistinctBy(Function(i) i.MappedInstrumentName).ToList, instruments.DistinctBy(Function(i) i.MappedInstrumentCode).ToList)
        End Get
    End Property

    Public ReadOnly Property DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex As List(Of Document)
        Get
            ' This checks both the document and its instrument for Nothing before reading the
            ' existence flag.
            Dim docs = Me.Documents.Where(Function(d) d IsNot Nothing AndAlso d.Instrument IsNot Nothing AndAlso Not d.Instrument.MappedInstrumentExistsInMelriBex).ToList
            ' Only the first document is kept for each instrument line number, so documents
            ' sharing a line number count once.
            Return docs.DistinctBy(Function(d) New With {Key d.Instrument.LineNumber}).ToList
        End Get
    End Property

End Class
End Namespace

' Builds read-only views over the Documents collection, re-running the query every time a property
' is read rather than caching a result. Each getter filters documents (usually by ShouldCreate and
' by non-empty Legals), flattens the nested instruments, legals, cities, assessor numbers or
' related documents, and often removes duplicates with MoreLinq's DistinctBy, which keeps the
' first item seen for each key. Because nothing is stored, later changes to Documents or to their
' flags show up on the next read.
Imports DocuPro.Common.Entities
Imports MoreLinq
Imports NameParser

Namespace POCO
Partial Public Class DataIntegrationProcessDataResults
    Implements IDisposable

#Region "Properties"
    ''' <summary>
    ''' Collects legals from every document whose Subdivision flag marks it missing from the data;
    ''' documents with Nothing or empty Legals are skipped, and no duplicate removal is done.
    ''' </summary>
    Public ReadOnly Property LegalsWithSubdivisionsWhereNameNotProvided As List(Of DataIntegrationWizardLegal)
        Get
            Dim LEGALS As New List(Of DataIntegrationWizardLegal)

            Dim DOCS = (From doc In Documents
                        Where doc.Legals IsNot Nothing AndAlso doc.Legals.Any()).ToList()

            For Each DOC In DOCS

                LEGALS.AddRange(DOC.Legals.Where(Function(l) l.Subdivision.IsSubdivisionMissingFromData))
            Next

            Return LEGALS
        End Get
    End Property
    ''' <summary>
    ''' Same flattening as the subdivision list, but selects legals whose City flag marks it missing
    ''' from the data file.
    ''' </summary>
    Public ReadOnly Property LegalsWithCitiesWhereNameNotProvided As List(Of DataIntegrationWizardLegal)
        Get
            Dim LEGALS As New List(Of DataIntegrationWizardLegal)

            Dim DOCS = (From doc In Documents
                        Where doc.Legals IsNot Nothing AndAlso doc.Legals.Any()).ToList()

            For Each DOC In DOCS

                LEGALS.AddRange(DOC.Legals.Where(Function(l) l.City.IsCityMissingFromDataFile))
            Next

            Return LEGALS
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the first instrument per MappedInstrumentName, so three documents all mapping to
    ''' the same unmatched name yield a single entry.
    ''' </summary>
    Public ReadOnly Property MappedInstrumentsThatDoNotExistInMelriBex As List(Of DataIntegrationWizardInstrument)
        Get
            Return (From doc In Documents
                   Select doc.Instrument).Where(Function(i) i IsNot Nothing AndAlso Not i.MappedInstrumentNameExistsInMelriBex).ToList.DistinctBy(Function(i) i.MappedInstrumentName).ToList
        End Get
    End Property

    ''' <summary>
    ''' The Key modifier gives the anonymous type value equality on LineNumber; without it, each new
    ''' instance would compare by reference and no duplicates would be removed.
    ''' </summary>
    Public ReadOnly Property DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex As List(Of DataIntegrationWizardDocument)
        Get
            Return Documents.Where(Function(d) d IsNot Nothing AndAlso d.Instrument IsNot Nothing AndAlso Not d.Instrument.MappedInstrumentNameExistsInMelriBex).ToList.DistinctBy(Function(d) New With {Key d.Instrument.LineNumber}).ToList
        End Get
    End Property

    Public ReadOnly Property DocumentsThatExistInMelriBex As List(Of DataIntegrationWizardDocument)
        Get
            Return (From doc In Documents
                    Where doc.ExistsInMelriBex).ToList
        End Get
    End Property

    ''' <summary>
    ''' With DocumentsToSkip, this splits Documents on ShouldCreate, so each document lands in
    ''' exactly one of the two lists per read.
    ''' </summary>
    Public ReadOnly Property DocumentsToCreate As List(Of DataIntegrationWizardDocument)
        Get
            Return (From doc In Documents
                    Where doc.ShouldCreate).ToList
        End Get
    End Property

    Public ReadOnly Property DocumentsToSkip As List(Of DataIntegrationWizardDocument)
        Get
            Return (From doc In Documents
                    Where Not doc.ShouldCreate).ToList
        End Get
    End Property

    ''' <summary>
    ''' Gathers assessor numbers only from documents being created, then keeps the first entity for
    ''' each AssessorNumber1 value across all of them.
    ''' </summary>
    Public ReadOnly Property AssessorNumbersToCreate As List(Of AssessorNumberEntity)
        Get
            Dim ASSESSOR_NUMBERS As New List(Of AssessorNumberEntity)

            Dim DOCS = (From doc In Documents
                        Where doc.ShouldCreate AndAlso doc.DocumentEntity.AssessorNumbers.Any()).ToList

            For Each DOCUMENT In DOCS
                ASSESSOR_NUMBERS.AddRange(DOCUMENT.DocumentEntity.AssessorNumbers)
            Next

            Return ASSESSOR_NUMBERS.DistinctBy(Function(a) a.AssessorNumber1).ToList
        End Get
    End Property

    ''' <summary>
    ''' A related document is returned only when its owning document is being created and it is not
    ''' already flagged as existing, deduplicated by MappedRelatedDocumentNumber.
    ''' </summary>
    Public ReadOnly Property RelatedDocumentsToCreate As List(Of DataIntegrationWizardRelatedDocument)
        Get
            Return (From doc In Documents
                    Where doc.ShouldCreate AndAlso doc.RelatedDocument IsNot Nothing AndAlso Not doc.RelatedDocument.MappedRelatedDocumentExistInMelriBex
                    Select doc.RelatedDocument).DistinctBy(Function(rd) rd.MappedRelatedDocumentNumber).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Requires the document, the legal's own ShouldCreate flag and a non-Nothing LegalEntity;
    ''' duplicates are not removed.
    ''' </summary>
    Public ReadOnly Property LegalsToCreate As List(Of DataIntegrationWizardLegal)
        Get
            Dim LEGALS As New List(Of DataIntegrationWizardLegal)

            Dim DOCS = (From doc In Documents
                        Where doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any()).ToList

            For Each DOC In DOCS
                For Each LEGAL In DOC.Legals.Where(Function(l) l.ShouldCreate AndAlso l.LegalEntity IsNot Nothing)
                    LEGALS.Add(LEGAL)
                Next
            Next

            Return LEGALS
        End Get
    End Property
    ''' <summary>
    ''' A city is included only when its document, its legal and the city itself are all flagged for
    ''' creation.
    ''' </summary>
    Public ReadOnly Property CitiesToCreate As List(Of CityEntity)
        Get
            Dim CITIES As New List(Of CityEntity)

            Dim DOCS = (From doc In Documents
                        Where doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any()).ToList

            For Each DOC In DOCS
                CITIES.AddRange((From LEGAL In DOC.Legals
                                 Where LEGAL.ShouldCreate AndAlso LEGAL.City IsNot Nothing
                                 Select LEGAL.City).Where(Function(c) c.ShouldCreate).Select(Function(r) r.CityEntity))
            Next

            ' String keys use the default ordinal comparer, so names differing only in case, such
            ' as "Salem" and "SALEM", both remain.
            CITIES = CITIES.DistinctBy(Function(c) c.CityName).ToList

            Return CITIES
        End Get
    End Property

    ''' <summary>
    ''' Walks the same document and legal filters as CitiesToCreate but selects cities flagged
    ''' ShouldSkip, again keeping the first entity per CityName.
    ''' </summary>
    Public ReadOnly Property CitiesToSkip As List(Of CityEntity)
        Get
            Dim CITIES As New List(Of CityEntity)

            Dim DOCS = (From doc In Documents
                        Where doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any()).ToList

            For Each DOC In DOCS
                CITIES.AddRange((From LEGAL In DOC.Legals
                                 Where LEGAL.ShouldCreate AndAlso LEGAL.City IsNot Nothing
                                 Select LEGAL.City).Where(Function(c) c.ShouldSkip).Select(Function(r) r.CityEntity))
            Next

            CITIES = CITIES.DistinctBy(Function(c) c.CityName).ToList

            Return CITIES
        End Get
    End Property

#End Region


End Class
End Namespace

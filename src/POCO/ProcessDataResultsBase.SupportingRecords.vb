' Summarises what an import run will change, working from the shared Documents collection: lookup
' records (cities, subdivisions, instruments) to create or skip, instruments lacking a mapped name
' or code, and grantor and grantee counts. Every property recomputes on each read, and none keep
' state of their own. Most consider only documents flagged ShouldCreate or ShouldUpdate, and only
' legals flagged ShouldCreate. MoreLinq's DistinctBy keeps the first item for each key.
Imports DataIntegrationWizard.POCO
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports MoreLinq

Namespace POCO
    Partial Public Class ProcessDataResultsBase

        ''' <summary>
        ''' A city qualifies only if its legal is flagged ShouldCreate and the city itself is too.
        ''' Two legals naming "Springfield" yield one entity, the one seen first.
        ''' </summary>
        Public ReadOnly Property CitiesToCreate As List(Of CityEntity)
            Get
                Dim results As New List(Of CityEntity)
                For Each doc As Document In Documents.Where(Function(d) (d.ShouldCreate OrElse d.ShouldUpdate) AndAlso
                                                                    (d.Legals IsNot Nothing AndAlso d.Legals?.Any())).ToList()
                    results.AddRange(doc.Legals.Where(Function(l) l.City IsNot Nothing AndAlso l.ShouldCreate).Select(Function(l) l.City).
                                     Where(Function(c) c.ShouldCreate).Select(Function(r) r.CityEntity))
                Next

                results = results.DistinctBy(Function(c) c.CityName).ToList()
                Return results
            End Get
        End Property

        ''' <summary>
        ''' Uses the same document and legal filters as CitiesToCreate but keeps cities flagged
        ''' ShouldSkip, so a city lands in one list or the other only by its own flags.
        ''' </summary>
        Public ReadOnly Property CitiesToSkip As List(Of CityEntity)
            Get
                Dim results As New List(Of CityEntity)
                For Each doc As Document In Documents.Where(Function(d) (d.ShouldCreate OrElse d.ShouldUpdate) AndAlso
                                                                    (d.Legals IsNot Nothing AndAlso d.Legals?.Any())).ToList()
                    results.AddRange(doc.Legals.Where(Function(l) l.City IsNot Nothing AndAlso l.ShouldCreate).Select(Function(l) l.City).
                                     Where(Function(c) c.ShouldSkip).Select(Function(r) r.CityEntity))
                Next

                results = results.DistinctBy(Function(c) c.CityName).ToList()
                Return results
            End Get
        End Property

        Public ReadOnly Property SubdivisionsToCreate As List(Of Subdivision)
            Get
                Dim results As New List(Of Subdivision)

                For Each doc In Documents.Where(Function(d) (d.ShouldCreate OrElse d.ShouldUpdate) AndAlso
                                                                    (d.Legals IsNot Nothing AndAlso d.Legals?.Any())).ToList()
                    results.AddRange(doc.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso l.ShouldCreate).
                                     Select(Function(l) l.Subdivision).Where(Function(s) s.ShouldCreate).
                                     Select(Function(r) r))
                Next

                ' The anonymous type's Key fields make the pair compare by value. "Oak Hills" in
                ' two different mapped cities stays as two entries, while a repeat in the same
                ' city collapses to the first.
                results = results.DistinctBy(Function(s) New With {Key s.MappedSubdivisionName, Key s.MappedCityName}).ToList()
                Return results
            End Get
        End Property

        ''' <summary>
        ''' Returns only the mapped subdivision names, not the objects. Unlike SubdivisionsToCreate,
        ''' the names are deduplicated with no city attached, so one name skipped in two cities
        ''' appears once.
        ''' </summary>
        Public ReadOnly Property SubdivisionsToSkip As List(Of String)
            Get
                Dim results As New List(Of String)

                For Each doc As Document In Documents.Where(Function(d) (d.ShouldCreate OrElse d.ShouldUpdate) AndAlso
                                                                    (d.Legals IsNot Nothing AndAlso d.Legals?.Any())).ToList()
                    results.AddRange(doc.Legals.Where(Function(l) l.Subdivision IsNot Nothing AndAlso l.ShouldCreate).
                                     Select(Function(l) l.Subdivision).Where(Function(s) s.ShouldSkip).
                                     Select(Function(r) r.MappedSubdivisionName))
                Next

                results = results.DistinctBy(Function(s) s).ToList()
                Return results
            End Get
        End Property

        Public ReadOnly Property InstrumentsToAdd As List(Of String)
            Get
                ' Mapped instrument names from created or updated documents whose instrument is
                ' flagged ShouldCreate. Repeated names collapse to one.
                Return Documents.Where(Function(doc) doc.ShouldCreate OrElse doc.ShouldUpdate).Select(Function(doc) doc.Instrument).Where(Function(i) i IsNot Nothing AndAlso i.ShouldCreate).Select(Function(i) i.MappedInstrumentName).DistinctBy(Function(rd) rd).ToList()
            End Get
        End Property

        Public ReadOnly Property NumberOfInstrumentsToSkip As Integer
            Get
                ' Counts distinct mapped instrument names, not documents. Three skipped documents
                ' named "Deed", "Deed" and "Lien" give 2.
                Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.Instrument IsNot Nothing AndAlso doc.Instrument.ShouldSkip).DistinctBy(Function(i) i.Instrument.MappedInstrumentName).Count()
            End Get
        End Property


        Public ReadOnly Property InstrumentsMissingInstrumentNameOrCode As List(Of DataIntegrationWizardInstrument)
            Get
                ' Looks at every document regardless of its create or update flags, and does not
                ' deduplicate, so an instrument on several documents appears once per document.
                Dim results As List(Of DataIntegrationWizardInstrument) = Documents.Select(Function(doc) doc.Instrument).Where(Function(i) i IsNot Nothing AndAlso i.IsMappedInstrumentMissing).Select(Function(i) i).ToList

                Return results
            End Get
        End Property

        Public ReadOnly Property DocumentsWithInstrumentsMissingInstrumentNameOrCode As List(Of Document)
            Get
                Dim results As List(Of Document) = Documents.Where(Function(d) d IsNot Nothing AndAlso d.Instrument IsNot Nothing AndAlso d.Instrument.IsMappedInstrumentMissing).Select(Function(i) i).ToList
                ' Keeps the first document for each instrument line number, so the list has one
                ' entry per flagged line.
                results = results.DistinctBy(Function(d) d.Instrument.LineNumber).ToList

                Return results
            End Get
        End Property

        Public ReadOnly Property DocumentsInFile As Integer
            Get
                ' Lines without a document number are already in Documents as placeholders.
                Return Documents.Count
            End Get
        End Property

        Public ReadOnly Property NumberOfGrantorsToCreate As Integer
            Get
                Dim count As Integer = 0
                ' Parties that are null are treated as having no grantors rather than throwing.
                ' Only created or updated documents are counted.
                For Each doc In Documents.Where(Function(d) (d.ShouldCreate OrElse d.ShouldUpdate) AndAlso (If(d.Parties IsNot Nothing, d.Parties.Any(Function(p) p.PartyType = DocuPro.Common.Enums.PartyTypes.Grantor), False))).ToList
                    ' Adds every grantor on the document with no deduplication across documents.
                    ' Two grantors on one document and one on another give 3.
                    count += doc.Parties.Where(Function(p) p.PartyType = DocuPro.Common.Enums.PartyTypes.Grantor).Count
                Next

                Return count
            End Get
        End Property

        Public ReadOnly Property NumberOfGranteesToCreate As Integer
            Get
                Dim count As Integer = 0
                ' Same counting as NumberOfGrantorsToCreate, but for parties of type Grantee.
                For Each doc In Documents.Where(Function(d) (d.ShouldCreate OrElse d.ShouldUpdate) AndAlso (If(d.Parties IsNot Nothing, d.Parties.Any(Function(p) p.PartyType = DocuPro.Common.Enums.PartyTypes.Grantee), False))).ToList
                    count += doc.Parties.Where(Function(p) p.PartyType = DocuPro.Common.Enums.PartyTypes.Grantee).Count
                Next

                Return count
            End Get
        End Property
    End Class

End Namespace

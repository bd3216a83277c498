Imports System.Text
Imports System.Text.RegularExpressions
Imports DataIntegrationWizard.Core
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Events
Imports DocuPro.Common.Arguments
Imports DocuPro.Common.Core
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports DocuPro.Services
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.Enums
Imports MoreLinq
Imports Prism.Events

Namespace POCO
    ''' <summary>
    ''' Builds one DataIntegrationWizardDocument for each document number as lines are validated.
    ''' Create and skip counts and issue lists are derived from Documents each time they are read.
    ''' The summary, critical and non-critical text reports are written from them. The instance
    ''' keeps its event subscriptions until Dispose.
    ''' </summary>
    Public Class DataIntegrationValidateDataResults
        Implements IDisposable

        ' Constants
        Private Const validate_data_summary_file_name As String = "Validate Data - Summary"
        Private Const validate_data_critical_issues_file_name As String = "Validate Data - Critical Issues"
        Private Const validate_data_non_critical_issues_file_name As String = "Validate Data - Non Critical Issues"


#Region " Properties "

#Region " Public Properties "

        ''' <summary>
        ''' Documents are kept in order of first appearance in the file. The first-wins
        ''' de-duplication below depends on this order.
        ''' </summary>
        Public Property Documents As New List(Of DataIntegrationWizardDocument)
        Public Property InstrumentNameFieldIndex As Integer
        Public Property LinesInFile As Integer
        Public Property LinesWithoutDocumentNumbers As New List(Of StringIntegerContainer)

        ''' <summary>
        ''' Gathers the subdivision of every legal whose IsSubdivisionInCity is False. It looks at
        ''' all documents that have legals, whether or not they will be created. Each such legal
        ''' must have a Subdivision object, because its flag is read without a Nothing check.
        ''' Duplicates collapse on the pair of subdivision entity name and mapped city name, and the
        ''' first occurrence in document order is kept.
        ''' </summary>
        Public ReadOnly Property SubdivisionsWithInvalidCityCombination As List(Of DataIntegrationWizardSubdivision)
            Get
                Dim subdivisions As New List(Of DataIntegrationWizardSubdivision)
                ' Every legal-based list first drops documents whose Legals is Nothing or empty,
                ' so such documents contribute nothing.
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    subdivisions.AddRange((From l As DataIntegrationWizardLegal In doc.Legals Where (Not l.Subdivision.IsSubdivisionInCity) Select l.Subdivision))
                Next
                ' The Key fields make the anonymous type compare by value. For example, two legals
                ' naming "Oak Park" under "Alpha" give one entry, while "Oak Park" under "Alpha"
                ' and "Oak Park" under "Beta" give two. Without Key, each anonymous instance would
                ' only equal itself and nothing would collapse.
                Return subdivisions.DistinctBy(Function(s) New With {Key .SubdivisionName = s.SubdivisionEntity.Name, Key .CityName = s.MappedCityName}).ToList
            End Get
        End Property

        ''' <summary>
        ''' Gathers the city of each legal whose DoesCityExistInMelriBex is False, from every
        ''' document that has legals, whatever its ShouldCreate value. Each such legal must carry a
        ''' City object, because the flag is read without a Nothing check.
        ''' </summary>
        Public ReadOnly Property CitiesThatDoNotExistInMelriBex As List(Of DataIntegrationWizardCity)
            Get
                Dim cities As New List(Of DataIntegrationWizardCity)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    cities.AddRange((From l As DataIntegrationWizardLegal In doc.Legals Where (Not l.City.DoesCityExistInMelriBex) Select l.City))
                Next
                ' MoreLINQ DistinctBy keeps the first element for each key in source order. The
                ' reported line number is therefore from the earliest document. The string key is
                ' case-sensitive, so "Oak" and "OAK" are both kept.
                Return cities.DistinctBy(Function(c) c.CityEntity.CityName).ToList
            End Get
        End Property

        ''' <summary>
        ''' Draws from all documents with legals, including skipped ones, so a document that will
        ''' not be created can still add a subdivision here. The critical or the non-critical report
        ''' lists the result, depending on the subdivision option.
        ''' </summary>
        Public ReadOnly Property SubdivisionsThatDoNotExistInMelriBex As List(Of DataIntegrationWizardSubdivision)
            Get
                Dim subdivisions As New List(Of DataIntegrationWizardSubdivision)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    subdivisions.AddRange((From l As DataIntegrationWizardLegal In doc.Legals Where (Not l.Subdivision.DoesSubdivisionExistInMelriBex) Select l.Subdivision))
                Next
                ' Keyed by subdivision name alone, first occurrence kept. A name that appears
                ' under two cities is reported once.
                Return subdivisions.DistinctBy(Function(c) c.SubdivisionEntity.Name).ToList
            End Get
        End Property

        ''' <summary>
        ''' Returns the city wrapper of each legal whose IsCityMissingFromDataFile is True.
        ''' LegalsWithCitiesWhereNameNotProvided applies the same test to the same legals and
        ''' returns the legals instead, so the two lists always have the same count. The reports
        ''' test this list with Any and print the other list's count and entries.
        ''' </summary>
        Public ReadOnly Property CitesWhereNameNotProvided As List(Of DataIntegrationWizardCity)
            Get
                Dim cities As New List(Of DataIntegrationWizardCity)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    ' Not de-duplicated. There is one entry for each legal lacking a city, and the
                    ' summary reports that count as legals.
                    cities.AddRange((From l As DataIntegrationWizardLegal In doc.Legals Where (l.City.IsCityMissingFromDataFile) Select l.City))
                Next
                Return cities
            End Get
        End Property

        ''' <summary>
        ''' Mirrors the city version for subdivisions, using IsSubdivisionMissingFromData. Its count
        ''' always equals that of LegalsWithSubdivisionsWhereNameNotProvided, because both filter
        ''' the same legals with the same flag.
        ''' </summary>
        Public ReadOnly Property SubdivisionsWhereNameNotProvided As List(Of DataIntegrationWizardSubdivision)
            Get
                Dim subdivisions As New List(Of DataIntegrationWizardSubdivision)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    ' Not de-duplicated. There is one entry for each legal lacking a subdivision.
                    subdivisions.AddRange((From l As DataIntegrationWizardLegal In doc.Legals Where (l.Subdivision.IsSubdivisionMissingFromData) Select l.Subdivision))
                Next
                Return subdivisions
            End Get
        End Property

        ''' <summary>
        ''' Returns whole legals so the reports can print each one's Subdivision.LineNumber and
        ''' Subdivision.LineText when listing lines that gave no subdivision.
        ''' </summary>
        Public ReadOnly Property LegalsWithSubdivisionsWhereNameNotProvided As List(Of DataIntegrationWizardLegal)
            Get
                Dim legals As New List(Of DataIntegrationWizardLegal)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    legals.AddRange(doc.Legals.Where(Function(l) l.Subdivision.IsSubdivisionMissingFromData))
                Next
                Return legals
            End Get
        End Property

        ''' <summary>
        ''' Same filter as CitesWhereNameNotProvided, but it keeps whole legals so the reports can
        ''' print City.LineNumber and City.LineText for each entry.
        ''' </summary>
        Public ReadOnly Property LegalsWithCitiesWhereNameNotProvided As List(Of DataIntegrationWizardLegal)
            Get
                Dim legals As New List(Of DataIntegrationWizardLegal)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    legals.AddRange((From l As DataIntegrationWizardLegal In doc.Legals Where (l.City.IsCityMissingFromDataFile)))
                Next
                Return legals
            End Get
        End Property

        ''' <summary>
        ''' After Select i = d.Instrument the query continues over instruments, so the Where clause
        ''' tests i and no longer sees d. The writers use this list only for its Any test. The
        ''' counts they print come from DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.
        ''' </summary>
        Public ReadOnly Property MappedInstrumentsThatDoNotExistInMelriBex As List(Of DataIntegrationWizardInstrument)
            Get
                ' One entry per unknown mapped instrument name, with the first occurrence kept.
                ' Documents without an instrument are excluded.
                Return (From d As DataIntegrationWizardDocument In Documents Select i = d.Instrument Where (i IsNot Nothing AndAlso Not i.MappedInstrumentNameExistsInMelriBex)).ToList.DistinctBy(Function(i) i.MappedInstrumentName).ToList
            End Get
        End Property

        Public ReadOnly Property DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex As List(Of DataIntegrationWizardDocument)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where (d IsNot Nothing AndAlso d.Instrument IsNot Nothing AndAlso Not d.Instrument.MappedInstrumentNameExistsInMelriBex)).ToList.DistinctBy(Function(d) New With {Key d.Instrument.LineNumber}).ToList
            End Get
        End Property

        ''' <summary>
        ''' Reads the ExistsInMelriBex flag each document holds. The critical report and the
        ''' summary's critical block both take their figures from this list. The summary labels the
        ''' match as document number plus department.
        ''' </summary>
        Public ReadOnly Property DocumentsThatExistInMelriBex As List(Of DataIntegrationWizardDocument)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where d.ExistsInMelriBex).ToList
            End Get
        End Property

        Public ReadOnly Property DocumentsToCreate As List(Of DataIntegrationWizardDocument)
            Get
                ' ShouldCreate is read again on every access. Each report property walks all of
                ' Documents again, and the report writers read some properties several times.
                Return (From d As DataIntegrationWizardDocument In Documents Where d.ShouldCreate).ToList
            End Get
        End Property

        ''' <summary>
        ''' Exact complement of DocumentsToCreate over the same Documents list. The two summary
        ''' counts therefore always add up to Documents.Count, placeholders for numberless lines
        ''' included.
        ''' </summary>
        Public ReadOnly Property DocumentsToSkip As List(Of DataIntegrationWizardDocument)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where Not d.ShouldCreate).ToList
            End Get
        End Property

        Public ReadOnly Property AssessorNumbersToCreate As List(Of AssessorNumberEntity)
            Get
                Dim assessorNumbers As New List(Of AssessorNumberEntity)
                ' Documents being created must have an AssessorNumbers collection that is not
                ' Nothing, because Any is called on it. A number repeated across documents counts
                ' once, keyed by AssessorNumber1.
                Dim docsWithAssessorNumbers = (From d In Documents Where d.ShouldCreate AndAlso d.DocumentEntity.AssessorNumbers.Any).ToList
                ' Projects to the DocumentEntity first so the loop can add its AssessorNumbers
                ' directly. The order of Documents decides which duplicate entity survives the
                ' DistinctBy below.
                For Each doc As DocumentEntity In (From d In docsWithAssessorNumbers Select d.DocumentEntity).ToList
                    assessorNumbers.AddRange(doc.AssessorNumbers)
                Next
                Return assessorNumbers.DistinctBy(Function(a) a.AssessorNumber1).ToList
            End Get
        End Property

        Public ReadOnly Property RelatedDocumentsToCreate As List(Of DataIntegrationWizardRelatedDocument)
            Get
                ' Only related documents not already in MelriBex are included, one per mapped
                ' number.
                Return (From d As DataIntegrationWizardDocument In Documents Where d.ShouldCreate AndAlso d.RelatedDocument IsNot Nothing AndAlso Not d.RelatedDocument.MappedRelatedDocumentExistInMelriBex Select d.RelatedDocument).DistinctBy(Function(rd) rd.MappedRelatedDocumentNumber).ToList
            End Get
        End Property

        Public ReadOnly Property PT55RecordsToCreate As List(Of DataIntegrationWizardPT55)
            Get
                ' The PT55 create and skip lists both look only at documents being created. The
                ' record's own ShouldCreate decides which list it falls in.
                Return (From d As DataIntegrationWizardDocument In Documents Where d.ShouldCreate AndAlso d.PT55Record IsNot Nothing AndAlso d.PT55Record.ShouldCreate Select d.PT55Record).ToList
            End Get
        End Property

        ''' <summary>
        ''' Uses the same document filter as PT55RecordsToCreate, so only parties on documents whose
        ''' PT55 record is created are counted. Parties must not be Nothing on any such document,
        ''' because Where is called on it without a check.
        ''' </summary>
        Public ReadOnly Property NumberOfPT55PartyNamesToCreate As Integer
            Get
                Dim docsWithPT55Record = (From d As DataIntegrationWizardDocument In Documents Where d.ShouldCreate AndAlso d.PT55Record IsNot Nothing AndAlso d.PT55Record.ShouldCreate Select d).ToList
                Dim total As Integer
                For Each doc In docsWithPT55Record
                    ' Counts parties that have a PT55 party on documents whose PT55 record is
                    ' created. For example, 3 such documents with 2, 1 and 0 such parties give 3.
                    total += doc.Parties.Where(Function(p) p.Pt55Party IsNot Nothing).Count
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Together with PT55RecordsToCreate, this splits the PT55 records of created documents by
        ''' the record's own ShouldCreate flag. The two counts therefore add up to the number of
        ''' created documents that carry a PT55 record.
        ''' </summary>
        Public ReadOnly Property PT55RecordsToSkip As List(Of DataIntegrationWizardPT55)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where d.ShouldCreate AndAlso d.PT55Record IsNot Nothing AndAlso Not d.PT55Record.ShouldCreate Select d.PT55Record).ToList
            End Get
        End Property

        Public ReadOnly Property BirthRecordsToCreate As List(Of DataIntegrationWizardBirthAndDeath)
            Get
                ' RecordType is compared ignoring case, so "Birth" and "BIRTH" both match.
                ' RecordType must be set whenever the earlier conditions hold, or Equals throws.
                Return (From d As DataIntegrationWizardDocument In Documents Where d.ShouldCreate AndAlso d.BirthAndDeath IsNot Nothing AndAlso d.BirthAndDeath.ShouldCreate AndAlso d.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase) Select d.BirthAndDeath).ToList
            End Get
        End Property

        ''' <summary>
        ''' Same conditions as the birth list, matching RecordType "death" without regard to case. A
        ''' created record whose type is neither word falls in neither list.
        ''' </summary>
        Public ReadOnly Property DeathRecordsToCreate As List(Of DataIntegrationWizardBirthAndDeath)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where d.ShouldCreate AndAlso d.BirthAndDeath IsNot Nothing AndAlso d.BirthAndDeath.ShouldCreate AndAlso d.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase) Select d.BirthAndDeath).ToList
            End Get
        End Property

        Public ReadOnly Property BirthRecordsToSkipDueToMissingGender As List(Of DataIntegrationWizardDocument)
            Get
                ' A document is listed only when the document itself is not created and its record
                ' is marked ShouldSkip for this reason and this record type.
                Return (From d As DataIntegrationWizardDocument In Documents Where Not d.ShouldCreate AndAlso d.BirthAndDeath IsNot Nothing AndAlso d.BirthAndDeath.ShouldSkip AndAlso d.BirthAndDeath.IsBirthRecordMissingGender AndAlso d.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase) Select d).ToList
            End Get
        End Property

        ''' <summary>
        ''' This requires Not d.ShouldCreate, while DeathRecordsToCreate requires d.ShouldCreate. A
        ''' death record marked to skip on a document that is still created therefore appears in
        ''' neither list and in no summary figure.
        ''' </summary>
        Public ReadOnly Property DeathRecordsToSkipDueToMissingGender As List(Of DataIntegrationWizardDocument)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where Not d.ShouldCreate AndAlso d.BirthAndDeath IsNot Nothing AndAlso d.BirthAndDeath.ShouldSkip AndAlso d.BirthAndDeath.IsDeathRecordMissingGender AndAlso d.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase) Select d).ToList
            End Get
        End Property

        ''' <summary>
        ''' Invalid and missing gender are separate flags read from the record. A record with both
        ''' flags set would appear in both birth skip lists and be counted once in each summary
        ''' line.
        ''' </summary>
        Public ReadOnly Property BirthRecordsToSkipDueToInvalidGender As List(Of DataIntegrationWizardDocument)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where Not d.ShouldCreate AndAlso d.BirthAndDeath IsNot Nothing AndAlso d.BirthAndDeath.ShouldSkip AndAlso d.BirthAndDeath.BirthRecordHasInvalidGender AndAlso d.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase) Select d).ToList
            End Get
        End Property

        ''' <summary>
        ''' Death counterpart keyed on DeathRecordHasInvalidGender. The critical report sorts these
        ''' by the record's line number and prints the provided gender together with the first and
        ''' last name.
        ''' </summary>
        Public ReadOnly Property DeathRecordsToSkipDueToInvalidGender As List(Of DataIntegrationWizardDocument)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where Not d.ShouldCreate AndAlso d.BirthAndDeath IsNot Nothing AndAlso d.BirthAndDeath.ShouldSkip AndAlso d.BirthAndDeath.DeathRecordHasInvalidGender AndAlso d.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase) Select d).ToList
            End Get
        End Property

        Public ReadOnly Property LegalsToCreate As List(Of DataIntegrationWizardLegal)
            Get
                Dim legals As New List(Of DataIntegrationWizardLegal)
                Dim docsWithLegals As List(Of DataIntegrationWizardDocument) = (From d In Documents Where d.ShouldCreate AndAlso d.Legals IsNot Nothing AndAlso d.Legals.Any).ToList
                For Each d As DataIntegrationWizardDocument In docsWithLegals
                    ' Legals are not de-duplicated. Each created legal on each created document
                    ' counts once.
                    For Each legal As DataIntegrationWizardLegal In d.Legals.Where(Function(l) l.ShouldCreate)
                        legals.Add(legal)
                    Next
                Next
                Return legals
            End Get
        End Property

        Public ReadOnly Property CitiesToCreate As List(Of CityEntity)
            Get
                Dim cities As New List(Of CityEntity)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    ' Only cities from legals being created on documents being created are
                    ' considered. Each CityName counts once, and the comparison is case-sensitive.
                    cities.AddRange((From l In doc.Legals Where (l.ShouldCreate) Select l.City).Where(Function(c) c.ShouldCreate).Select(Function(r) r.CityEntity))
                Next
                ' DistinctBy keeps the first CityEntity for each CityName, so a city used by
                ' several created legals on several documents is counted once in the summary's
                ' city figure.
                cities = cities.DistinctBy(Function(c) c.CityName).ToList
                Return cities
            End Get
        End Property

        Public ReadOnly Property CitiesToSkip As List(Of CityEntity)
            Get
                Dim cities As New List(Of CityEntity)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    ' Skipped cities are drawn only from created legals on created documents.
                    ' Cities found only on skipped documents appear in neither list.
                    cities.AddRange((From l In doc.Legals Where (l.ShouldCreate) Select l.City).Where(Function(c) c.ShouldSkip).Select(Function(r) r.CityEntity))
                Next
                cities = cities.DistinctBy(Function(c) c.CityName).ToList
                Return cities
            End Get
        End Property

        ''' <summary>
        ''' Unlike SubdivisionsToSkip, which is keyed on name alone, this list is keyed on name plus
        ''' MappedCityName. For example, "Oak Park" created under two cities counts 2 here, but "Oak
        ''' Park" skipped under two cities counts 1 there. The summary prints both figures side by
        ''' side.
        ''' </summary>
        Public ReadOnly Property SubdivisionsToCreate As List(Of DataIntegrationWizardSubdivision)
            Get
                Dim subdivisions As New List(Of DataIntegrationWizardSubdivision)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    ' The final Select returns the wrappers unchanged. This list therefore holds
                    ' DataIntegrationWizardSubdivision items, while SubdivisionsToSkip holds
                    ' SubdivisionEntity items.
                    subdivisions.AddRange((From l In doc.Legals Where (l.ShouldCreate) Select l.Subdivision).Where(Function(s) s.ShouldCreate).Select(Function(r) r))
                Next
                subdivisions = subdivisions.DistinctBy(Function(s) New With {Key .subdivisionName = s.SubdivisionEntity.Name, Key .cityName = s.MappedCityName}).ToList
                Return subdivisions
            End Get
        End Property

        Public ReadOnly Property SubdivisionsToSkip As List(Of SubdivisionEntity)
            Get
                Dim subdivisions As New List(Of SubdivisionEntity)
                Dim documentsWithLegals As List(Of DataIntegrationWizardDocument) = Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
                For Each doc As DataIntegrationWizardDocument In documentsWithLegals
                    ' Keyed by name alone, first occurrence kept, so the city is not part of the
                    ' key.
                    subdivisions.AddRange((From l In doc.Legals Where (l.ShouldCreate) Select l.Subdivision).Where(Function(s) s.ShouldSkip).Select(Function(r) r.SubdivisionEntity))
                Next
                subdivisions = subdivisions.DistinctBy(Function(s) s.Name).ToList
                Return subdivisions
            End Get
        End Property

        ''' <summary>
        ''' Same document and instrument filter as NumberOfInstrumentsToCreate, but de-duplicated on
        ''' InstrumentEntity.Name instead of MappedInstrumentName. The two counts agree only when
        ''' each mapped name pairs with exactly one entity name.
        ''' </summary>
        Public ReadOnly Property InstrumentsToAdd As List(Of InstrumentEntity)
            Get
                Return (From d In Documents Where d.ShouldCreate Select i = d.Instrument Where i IsNot Nothing AndAlso i.ShouldCreate Select i.InstrumentEntity).DistinctBy(Function(rd) rd.Name).ToList
            End Get
        End Property

        Public ReadOnly Property NumberOfInstrumentsToSkip As Integer
            Get
                ' Counts distinct mapped instrument names, not documents. For example, 5 documents
                ' skipping "DEED" and 2 skipping "LIEN" give 2.
                Return (From d In Documents Where d.ShouldCreate AndAlso d.Instrument IsNot Nothing AndAlso d.Instrument.ShouldSkip).DistinctBy(Function(i) i.Instrument.MappedInstrumentName).Count
            End Get
        End Property

        Public ReadOnly Property InstrumentsMissingInstrumentNames As List(Of DataIntegrationWizardInstrument)
            Get
                ' One entry per instrument with no grouping. The summary's missing-name count
                ' comes from this list.
                Return (From d As DataIntegrationWizardDocument In Documents Select i = d.Instrument Where (i IsNot Nothing AndAlso i.IsMappedInstrumentNameMissing) Select i).ToList
            End Get
        End Property

        ''' <summary>
        ''' DistinctBy here compares the Integer line number directly, with no anonymous wrapper.
        ''' The two issue reports print this list's count in their headings, while the summary
        ''' prints the count of InstrumentsMissingInstrumentNames. The figures differ only when two
        ''' documents report the same instrument line number.
        ''' </summary>
        Public ReadOnly Property DocumentsWithInstrumentsMissingInstrumentNames As List(Of DataIntegrationWizardDocument)
            Get
                Return (From d As DataIntegrationWizardDocument In Documents Where (d IsNot Nothing AndAlso d.Instrument IsNot Nothing AndAlso d.Instrument.IsMappedInstrumentNameMissing) Select d).ToList.DistinctBy(Function(d) d.Instrument.LineNumber).ToList
            End Get
        End Property

        ''' <summary>
        ''' Equal to Documents.Count, so it includes one placeholder for each line without a
        ''' document number. The summary reads Documents.Count directly instead of this property.
        ''' </summary>
        Public ReadOnly Property DocumentsInFile As Integer
            Get
                Return Documents.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts parties whose Party.PartyType is 1. The Any filter only drops documents with no
        ''' such party and does not change the total. Every party on a document being created must
        ''' have a Party object, or the PartyType read throws.
        ''' </summary>
        Public ReadOnly Property NumberOfGrantorsToCreate As Integer
            Get
                Dim total As Integer = 0
                ' Parties are counted per document with no de-duplication across documents, so the
                ' same party on two documents counts twice.
                Dim documentsWithParties = (From d In Documents Where d.ShouldCreate AndAlso d.Parties IsNot Nothing AndAlso d.Parties.Any(Function(p) p.Party.PartyType = 1)).ToList
                For Each d In documentsWithParties
                    total += d.Parties.Where(Function(p) p.Party.PartyType = 1).Count
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Same counting as the grantor total but with PartyType 2. A party of any other type is
        ''' counted in neither figure.
        ''' </summary>
        Public ReadOnly Property NumberOfGranteesToCreate As Integer
            Get
                Dim total As Integer = 0
                Dim documentsWithParties = (From d In Documents Where d.ShouldCreate AndAlso d.Parties IsNot Nothing AndAlso d.Parties.Any(Function(p) p.Party.PartyType = 2)).ToList
                For Each d In documentsWithParties
                    total += d.Parties.Where(Function(p) p.Party.PartyType = 2).Count
                Next
                Return total
            End Get
        End Property

        Public ReadOnly Property NumberOfInstrumentsToCreate As Integer
            Get
                ' Counts distinct names, not documents. For example, 5 documents creating "DEED"
                ' and 2 creating "LIEN" give 2.
                Return (From d In Documents Where d.ShouldCreate AndAlso d.Instrument IsNot Nothing AndAlso d.Instrument.ShouldCreate).DistinctBy(Function(i) i.Instrument.MappedInstrumentName).Count
            End Get
        End Property

        Public ReadOnly Property NumberOfRelatedDocumentsToCreate As Integer
            Get
                ' Counts documents, with no de-duplication by number and no check for existence in
                ' MelriBex. RelatedDocumentsToCreate applies both of those.
                Return (From d In Documents Where d.ShouldCreate AndAlso d.RelatedDocument IsNot Nothing AndAlso d.RelatedDocument.RelatedDocumentEntity IsNot Nothing).Count
            End Get
        End Property

        Public ReadOnly Property NumberOfPartyAddressesToCreate As Integer
            Get
                Dim total As Integer = 0
                Dim documentsWithParties = (From d In Documents Where d.ShouldCreate AndAlso d.Parties IsNot Nothing AndAlso d.Parties.Any(Function(p) p.PartyAddress IsNot Nothing)).ToList
                For Each d In documentsWithParties
                    ' Each party with an address adds one, even when addresses repeat across
                    ' documents.
                    total += d.Parties.Where(Function(p) p.PartyAddress IsNot Nothing).Count
                Next
                Return total
            End Get
        End Property


#End Region

#Region " Private Properties "

        ''' <summary>
        ''' Column position of the document number. The constructor sets it once, and
        ''' ValidateDataFileLine reads it for every line it splits.
        ''' </summary>
        Private Property DocumentNumberFieldIndex As Integer
        ''' <summary>
        ''' Wizard settings captured at construction. Delimiter, department, mapped fields, legal
        ''' indexing, option choices, output folder and report titles are all read from this one
        ''' object.
        ''' </summary>
        Private Property UserSettings As DataIntegrationWizardData
        ''' <summary>
        ''' Handed to every new DataIntegrationWizardDocument built in ValidateDataFileLine. The
        ''' services created in the constructor receive the same string.
        ''' </summary>
        Private Property ConnectionString As String
        ''' <summary>
        ''' Loaded in the constructor when legal indexing is not None. handle_subdivision_added
        ''' appends to it, and every new document is handed it.
        ''' </summary>
        Private Property ExistingSubdivisions As List(Of SubdivisionEditItem)
        ''' <summary>
        ''' Loaded in the constructor only for one legal indexing value. handle_city_added appends
        ''' to it, and every new document is handed it.
        ''' </summary>
        Private Property ExistingCities As List(Of CityEntity)
        Private Property ExistingTRSRecords As List(Of TRSGridItem)
        ''' <summary>
        ''' Set by ReportValidateDataResults before any writer runs. The file name stamp and the
        ''' title both use it, so all files from one call share the same suffix.
        ''' </summary>
        Private Property StartTime As DateTime
        Private Property EndTime As DateTime

#End Region

#Region " Read Only Properties "

        ReadOnly _documentService As DocumentService

#End Region

#End Region

#Region " Methods "

        ''' <summary>
        ''' The settings are stored before either index is read, because both lookups scan
        ''' UserSettings.MappedFieldSettings.MappedFields.
        ''' </summary>
        Public Sub New(ByVal dbConnectionString As String, ByVal wizardSettings As DataIntegrationWizardData)
            ConnectionString = dbConnectionString
            UserSettings = wizardSettings
            ' Exactly one mapped field must carry the document number. SingleOrDefault throws when
            ' there are two, and when there are none its Nothing result makes the FieldIndex read
            ' throw.
            DocumentNumberFieldIndex = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DocuProField.DocumentNumber).FieldIndex
            ' When no instrument field is mapped, -1 is stored. The reports enable their
            ' instrument sections only for a non-negative index, so those sections are then left out.
            InstrumentNameFieldIndex = If(UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = DocuProField.InstrumentName)?.FieldIndex, -1)
            _documentService = New DocumentService(dbConnectionString)

            ' The existing subdivision and TRS lists are loaded once here and stay Nothing when
            ' legal indexing is None. The city list is loaded only when the value is 2 and stays
            ' Nothing otherwise.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.None Then
                Dim legalsService As New LegalsService(dbConnectionString)
                ' Loaded once. Documents later compare against this list plus anything added
                ' through the SubdivisionAdded event, not against a fresh query.
                ExistingSubdivisions = legalsService.GetSubdivisionGridItems()
                ' Queried with a new TRSCriteria whose members are left at their default values.
                ExistingTRSRecords = legalsService.GetTRSGridItems(New TRSCriteria())

                If UserSettings.SharedSettingsPage1.LegalIndexing = 2 Then
                    ExistingCities = legalsService.GetCityEntities(False)
                End If
            End If

            ' The handlers add cities and subdivisions created during the run to the existing
            ' lists. Documents built after such an addition are handed lists that include it.
            ' Dispose removes both subscriptions.
            DocuProEventAggregator.GetEvent(Of CityAdded)().Subscribe(AddressOf handle_city_added)
            ' Both handlers are registered after the lists above are assigned. Dispose removes
            ' them by passing the same methods to Unsubscribe.
            DocuProEventAggregator.GetEvent(Of SubdivisionAdded)().Subscribe(AddressOf handle_subdivision_added)
        End Sub

        ''' <summary>
        ''' The caller passes each data line with its own line number. Lines that share a document
        ''' number are merged, so the order of calls decides which line creates a document and which
        ''' lines only add to it.
        ''' </summary>
        Public Sub ValidateDataFileLine(ByVal dataFileLine As String, lineNumber As Integer)
            ' Blank and whitespace-only lines are dropped without a record, so they appear neither
            ' among the documents nor among the lines missing a number. Trim requires dataFileLine
            ' not to be Nothing.
            If Not String.IsNullOrWhiteSpace(dataFileLine.Trim) Then
                Dim lineFieldValues As String()
                ' Tab
                If String.Equals(UserSettings.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase) Then
                    ' A setting of "vbtab", in any letter case, selects a tab character as the
                    ' separator.
                    lineFieldValues = dataFileLine.Split(CChar(vbTab))
                Else
                    ' CChar keeps only the first character of the delimiter setting, so a setting
                    ' of "||" splits on "|". Split does not honour quotes, so a quoted field
                    ' holding the delimiter is cut into several fields and every later index
                    ' shifts.
                    lineFieldValues = dataFileLine.Split(CChar(UserSettings.SharedSettingsPage1.DataFileDelimiter))
                End If

                Dim documentNumber = String.Empty
                ' A line with fewer fields than the document number index counts as missing its
                ' number instead of throwing. For example, with the index at 3, a line that splits
                ' into 3 fields (indexes 0 to 2) ends up here with an empty number.
                If lineFieldValues.Length > DocumentNumberFieldIndex Then
                    ' Trimming here means spaces around the number in the file never reach the
                    ' lookup or the new document.
                    documentNumber = lineFieldValues(DocumentNumberFieldIndex).Trim
                End If

                ' A line with no usable document number is logged with its text and file line
                ' number. It still gets a placeholder document built from the department alone, so
                ' Documents holds one entry for each numberless line as well as one for each
                ' distinct number.
                If String.IsNullOrWhiteSpace(documentNumber) Then
                    ' The raw, untrimmed line is stored, so the critical report shows exactly what
                    ' the file held at that line.
                    LinesWithoutDocumentNumbers.Add(New StringIntegerContainer(dataFileLine, lineNumber))

                    ' The lookup below calls Equals on every document's
                    ' DocumentEntity.DocumentNumber, these placeholders included. The document
                    ' built here must therefore expose a DocumentEntity whose number is not
                    ' Nothing.
                    Documents.Add(New DataIntegrationWizardDocument(UserSettings.SharedSettingsPage1.DepartmentId, False))
                Else
                    ' Lines that repeat a document number already seen for this department are
                    ' folded into that document instead of creating another. The match ignores
                    ' case and uses the trimmed value, so "ab12" on one line and " AB12" on a
                    ' later line feed the same document. A document is added only when no match
                    ' exists, so SingleOrDefault never finds more than one.
                    Dim document = Documents.Where(Function(d) d.DocumentEntity.DocumentNumber.Equals(documentNumber, StringComparison.OrdinalIgnoreCase) AndAlso d.DocumentEntity.DepartmentId = UserSettings.SharedSettingsPage1.DepartmentId).SingleOrDefault

                    ' The lookup above scans every document for each numbered line, so its cost
                    ' grows with the number of documents already built. A match hands this line's
                    ' fields and line number to the existing document.
                    If document IsNot Nothing Then
                        document.ValidateFieldValues(lineFieldValues, lineNumber)
                    Else
                        ' The new document receives the existing city and subdivision lists as
                        ' they stand when this line is read.
                        Dim newDoc = New DataIntegrationWizardDocument(documentNumber, UserSettings, ConnectionString, ExistingCities, ExistingSubdivisions)
                        ' The document is added before its first line is validated. It is
                        ' therefore in Documents even if ValidateFieldValues throws, and a later
                        ' line with the same number will find it.
                        Documents.Add(newDoc)
                        newDoc.ValidateFieldValues(lineFieldValues, lineNumber)
                    End If
                End If
            End If
        End Sub

        Private Sub handle_subdivision_added(ByVal addedSubdivision As SubdivisionEditItem)
            ' Runs for each SubdivisionAdded event while this instance is subscribed. The item
            ' joins the same list that new documents are handed from then on.
            ExistingSubdivisions.Add(addedSubdivision)
        End Sub

        Private Sub handle_city_added(ByVal addedCity As CityEntity)
            ' Runs for each CityAdded event while subscribed. The city joins the same list that
            ' new documents are handed from then on.
            ExistingCities.Add(addedCity)
        End Sub

        ''' <summary>
        ''' The output folder must exist before any of the three writers combines a path into it.
        ''' StartTime and EndTime are set before the writers run because the file names and the
        ''' title block read them. Counts come from results, while settings, folder and times come
        ''' from this instance.
        ''' </summary>
        Public Sub ReportValidateDataResults(ByVal args As DataIntegrationWizardDataArgs, ByVal results As DataIntegrationValidateDataResults, ByVal processStartTime As Date, processEndTime As Date)

            ' CreateDirectory also creates any missing parent folders of the output path.
            If Not IO.Directory.Exists(UserSettings.SharedSettingsPage1.OutputFileFolder) Then
                IO.Directory.CreateDirectory(UserSettings.SharedSettingsPage1.OutputFileFolder)
            End If

            ' Kept on the instance because the three writers receive only args and results as
            ' parameters, yet each needs both times for its file name and title.
            StartTime = processStartTime
            EndTime = processEndTime

            ' The files are written in this order: summary, critical, non-critical. Each writer
            ' rebuilds its lists by reading the properties of results again.
            _WriteValidateDataSummaryResults(args, results)
            _WriteValidateDataCriticalIssueResults(args, results)
            _WriteValidateDataNonCriticalIssueResults(args, results)
        End Sub

        Private Sub _WriteValidateDataNonCriticalIssueResults(ByVal args As DataIntegrationWizardDataArgs, ByVal results As DataIntegrationValidateDataResults)
            ' All three files share the same StartTime stamp, so one run's reports carry the same
            ' suffix. This file and the critical file put a space before the stamp; the summary
            ' file uses an underscore.
            Dim criticalIssueFileName As String = $"{validate_data_non_critical_issues_file_name} {StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim criticalIssueFilePath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, criticalIssueFileName)
            ' Each section appends a starred banner, a heading whose count uses the N0 format, its
            ' entries and a closing banner. N0 gives thousands separators and no decimals, so a
            ' count of 1234 prints as 1,234 in a culture that uses commas.
            Dim results_text As New StringBuilder
            ' Starts False, and any section written below sets it. In this file it records whether
            ' any non-critical section was added.
            Dim foundCriticalIssues As Boolean

            ' The title is built with markup. The lazy pattern removes each tag separately, so
            ' "<b>Run</b> done" becomes "Run done". A greedy pattern would instead drop everything
            ' from the first "<" to the last ">".
            Dim baseTitleText As String = Regex.Replace(Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
            ' The tag-stripped title opens the file, ahead of every section.
            results_text.AppendLine(baseTitleText)

            ' Under AddAndLog, subdivisions, cities and subdivision-city combinations that are
            ' missing from MelriBex are reported in this non-critical file. Under the
            ' DoNotAddAndLog options, the critical report lists them instead.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.None Then
                ' Only InvalidMappedSubdivisionOption is read here, for Subdivision indexing and
                ' for every other legal indexing mode alike.
                If UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = Enums.DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog Then
                    ' Subdivision indexing lists only unknown subdivisions. Any other mode lists
                    ' unknown cities and then invalid subdivision and city combinations.
                    If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision Then
                        If results.SubdivisionsThatDoNotExistInMelriBex.Any Then
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            results_text.AppendLine($"There were {results.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")} subdivisions that do not exist in MelriBex:")
                            results_text.AppendLine()
                            ' Sorted by the line number stored on each subdivision. After
                            ' de-duplication, that is the line number of the first occurrence
                            ' kept.
                            For Each subdivision In (From s As DataIntegrationWizardSubdivision In results.SubdivisionsThatDoNotExistInMelriBex Order By s.LineNumber).ToList
                                results_text.AppendLine($"{vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
                                results_text.AppendLine($"{vbTab}Line Number: {subdivision.LineNumber}")
                                results_text.AppendLine()
                            Next
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            foundCriticalIssues = True
                        End If
                    Else
                        If (results.CitiesThatDoNotExistInMelriBex.Any) Then
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            results_text.AppendLine($"There were {results.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")} cities that do not exist in MelriBex:")
                            results_text.AppendLine()
                            For Each city In (From c As DataIntegrationWizardCity In results.CitiesThatDoNotExistInMelriBex Order By c.LineNumber).ToList
                                results_text.AppendLine($"{vbTab}City Name: {city.CityEntity.CityName}")
                                results_text.AppendLine($"{vbTab}Line Number: {city.LineNumber}")
                                results_text.AppendLine()
                            Next
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            foundCriticalIssues = True
                        End If
                        ' These entries come from a list keyed on name plus city, so the same
                        ' subdivision name may be listed once for each city it was paired with.
                        If (results.SubdivisionsWithInvalidCityCombination.Any) Then
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            results_text.AppendLine($"There were {results.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")} subdivisions with invalid city combinations:")
                            results_text.AppendLine()
                            For Each s In (From subd As DataIntegrationWizardSubdivision In results.SubdivisionsWithInvalidCityCombination Order By subd.LineNumber).ToList
                                results_text.AppendLine($"{vbTab}Subdivision Name: {s.SubdivisionEntity.Name}")
                                ' The enclosing else branch also covers indexing values other than
                                ' Subdivision and City, so the city name is printed only when the
                                ' mode is City.
                                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.City Then
                                    results_text.AppendLine($"{vbTab}City Name: {s.MappedCityName}")
                                End If
                                results_text.AppendLine($"{vbTab}Line Number: {s.LineNumber}")
                                results_text.AppendLine()
                            Next
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            foundCriticalIssues = True
                        End If
                    End If
                End If
            End If

            ' results.InstrumentNameFieldIndex is -1 when no instrument field was mapped, and that
            ' value leaves out every instrument section in this file.
            If results.InstrumentNameFieldIndex >= 0 Then
                ' Instrument problems are split by option. With AddAndLog, unknown instruments are
                ' listed here and missing names go to the critical report. With UseDefaultAndLog,
                ' both are listed here. With SkipDocumentAndLog, both go to the critical report.
                If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    If (results.MappedInstrumentsThatDoNotExistInMelriBex.Any) Then
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        ' Any is tested on the list of instrument names, but the heading counts
                        ' document entries. For example, one unknown name used by 4 documents
                        ' gives a heading of 4 documents, with 4 entries below it.
                        results_text.AppendLine($"There were {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")} documents containing instruments that do not exist in MelriBex:")
                        results_text.AppendLine()
                        For Each doc In (From d As DataIntegrationWizardDocument In results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex Order By d.DocumentEntity.DocumentNumber).ToList
                            results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                            results_text.AppendLine($"{vbTab}Instrument Name: {doc.Instrument.MappedInstrumentName}")
                            results_text.AppendLine($"{vbTab}Line Number: {doc.Instrument.LineNumber}")
                            results_text.AppendLine()
                        Next
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        foundCriticalIssues = True

                    End If

                Else
                    ' Under UseDefaultAndLog both unknown names and missing names are
                    ' non-critical, so both of the sections below can appear.
                    If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                        If (results.MappedInstrumentsThatDoNotExistInMelriBex.Any) Then
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            results_text.AppendLine($"There were {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")} documents containing instruments that do not exist in MelriBex:")
                            results_text.AppendLine()
                            For Each doc In (From d As DataIntegrationWizardDocument In results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex Order By d.DocumentEntity.DocumentNumber).ToList
                                results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                                results_text.AppendLine($"{vbTab}Instrument Name: {doc.Instrument.MappedInstrumentName}")
                                results_text.AppendLine($"{vbTab}Line Number: {doc.Instrument.LineNumber}")
                                results_text.AppendLine()
                            Next
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            foundCriticalIssues = True
                        End If
                        ' The Any test reads the per-instrument list, but the heading and entries
                        ' use the per-document list, de-duplicated by instrument line number.
                        If (results.InstrumentsMissingInstrumentNames.Any) Then
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            results_text.AppendLine($"There were {results.DocumentsWithInstrumentsMissingInstrumentNames.Count.ToString("N0")} documents with no instrument:")
                            results_text.AppendLine()
                            For Each doc In (From d As DataIntegrationWizardDocument In results.DocumentsWithInstrumentsMissingInstrumentNames Order By d.DocumentEntity.DocumentNumber).ToList
                                results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                                results_text.AppendLine($"{vbTab}Line Number: {doc.Instrument.LineNumber}")
                                results_text.AppendLine($"{vbTab}Line Text: {doc.Instrument.LineText}")
                                results_text.AppendLine()
                            Next
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            foundCriticalIssues = True
                        End If

                    Else
                        If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then


                        End If

                    End If
                End If
            End If


            ' The missing-name sections below run for every legal indexing mode except None. They
            ' do not depend on the subdivision option tested above.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.None Then

                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision Then

                    ' Missing-name lists keep one entry per legal, because there is no name to
                    ' group by. Every line that lacks the value is listed with its text.
                    If results.SubdivisionsWhereNameNotProvided.Any Then
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        ' Any is tested on SubdivisionsWhereNameNotProvided, but the count and
                        ' entries come from LegalsWithSubdivisionsWhereNameNotProvided. Both
                        ' filter the same legals with the same flag, so the figures match.
                        results_text.AppendLine($"There were {results.LegalsWithSubdivisionsWhereNameNotProvided.Count.ToString("N0")} legals missing the subdivision:")
                        results_text.AppendLine()
                        For Each legal In (From l As DataIntegrationWizardLegal In results.LegalsWithSubdivisionsWhereNameNotProvided Order By l.Subdivision.LineNumber).ToList
                            results_text.AppendLine($"{vbTab}Line Number: {legal.Subdivision.LineNumber}")
                            results_text.AppendLine($"{vbTab}Line Text: {legal.Subdivision.LineText}")
                            results_text.AppendLine()
                        Next
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        foundCriticalIssues = True
                    End If
                Else
                    ' Outside Subdivision indexing, legals missing a city are reported first, then
                    ' legals missing a subdivision, each sorted by its own line number.
                    If results.CitesWhereNameNotProvided.Any Then
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        results_text.AppendLine($"There were {results.LegalsWithCitiesWhereNameNotProvided.Count.ToString("N0")} legals missing the city:")
                        results_text.AppendLine()
                        For Each legal In (From l As DataIntegrationWizardLegal In results.LegalsWithCitiesWhereNameNotProvided Order By l.City.LineNumber).ToList
                            results_text.AppendLine($"{vbTab}Line Number: {legal.City.LineNumber}")
                            results_text.AppendLine($"{vbTab}Line Text: {legal.City.LineText}")
                            results_text.AppendLine()
                        Next
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        foundCriticalIssues = True
                    End If
                    If results.SubdivisionsWhereNameNotProvided.Any Then
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        results_text.AppendLine($"There were {results.LegalsWithSubdivisionsWhereNameNotProvided.Count.ToString("N0")} legals missing the subdivision:")
                        results_text.AppendLine()
                        For Each legal In (From l As DataIntegrationWizardLegal In results.LegalsWithSubdivisionsWhereNameNotProvided Order By l.Subdivision.LineNumber).ToList
                            results_text.AppendLine($"{vbTab}Line Number: {legal.Subdivision.LineNumber}")
                            results_text.AppendLine($"{vbTab}Line Text: {legal.Subdivision.LineText}")
                            results_text.AppendLine()
                        Next
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        foundCriticalIssues = True
                    End If

                End If
            End If

            ' The closing line is written only when no section above was added, so the file always
            ' has either sections or this line after the title.
            If Not foundCriticalIssues Then
                ' Same closing text as the critical report, so a reader of either file sees the
                ' same wording when it has no sections.
                results_text.AppendLine("***** There were no critical issues found *****")
            End If

            ' The whole report is built in memory and handed to the writer in one call with the
            ' path built above.
            Common.WriteAllTextToFile(results_text.ToString(), criticalIssueFilePath)
        End Sub

        ''' <summary>
        ''' Builds the critical report from the same results lists. It chooses sections by the
        ''' instrument, subdivision and city options, so a problem the non-critical file lists under
        ''' one option is listed here under another. Lines without a number and documents already in
        ''' MelriBex are listed under any setting.
        ''' </summary>
        Private Sub _WriteValidateDataCriticalIssueResults(ByVal args As DataIntegrationWizardDataArgs, ByVal results As DataIntegrationValidateDataResults)

            ' Uses the same StartTime stamp as the other two files, with a space before it as in
            ' the non-critical name.
            Dim criticalIssueFileName As String = $"{validate_data_critical_issues_file_name} {StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim criticalIssueFilePath As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, criticalIssueFileName)

            Dim results_text As New StringBuilder
            ' Starts False. Any section written below sets it, and the closing line is added only
            ' when none was.
            Dim foundCriticalIssues As Boolean

            ' The birth and death sections appear only when a mapped field carries these codes,
            ' whatever records the file holds. Two mappings with the same code would make
            ' SingleOrDefault throw.
            Dim birthField As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DocuProField.BirthGender)
            Dim deathField As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DocuProField.DeathGender)
            ' Only the presence of a mapping is checked here. The birth and death lists themselves
            ' are further filtered on RecordType.
            Dim hasBirthRecords As Boolean = (birthField IsNot Nothing)
            Dim hasDeathRecords As Boolean = (deathField IsNot Nothing)

            Dim baseTitleText As String = Regex.Replace(Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
            results_text.AppendLine(baseTitleText)

            ' Lines without a document number are listed in file-line order with their raw text,
            ' so they can be found in the source.
            If results.LinesWithoutDocumentNumbers.Any Then
                results_text.AppendLine("*******************************************************************************")
                results_text.AppendLine()
                results_text.AppendLine($"There were {results.LinesWithoutDocumentNumbers.Count.ToString("N0")} lines missing the document number:")
                results_text.AppendLine()
                ' Sorted by the caller's line number rather than insertion order, so the listing
                ' follows file order even if lines were validated out of sequence.
                For Each line In (From l As StringIntegerContainer In results.LinesWithoutDocumentNumbers Order By l.IntegerValue).ToList
                    results_text.AppendLine($"{vbTab}Line Number: {line.IntegerValue}")
                    results_text.AppendLine($"{vbTab}Line Text: {line.StringValue}")
                    results_text.AppendLine()
                Next
                results_text.AppendLine("*******************************************************************************")
                results_text.AppendLine()
                foundCriticalIssues = True
            End If

            ' Entries are sorted by document number as text, so "10" comes before "9".
            If results.DocumentsThatExistInMelriBex.Any Then
                results_text.AppendLine("*******************************************************************************")
                results_text.AppendLine()
                results_text.AppendLine($"There were {results.DocumentsThatExistInMelriBex.Count.ToString("N0")} documents that already exist in MelriBex:")
                results_text.AppendLine()
                For Each doc In (From d As DataIntegrationWizardDocument In results.DocumentsThatExistInMelriBex Order By d.DocumentEntity.DocumentNumber).ToList
                    results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                    results_text.AppendLine()
                Next
                results_text.AppendLine("*******************************************************************************")
                results_text.AppendLine()
                foundCriticalIssues = True
            End If

            ' Same -1 gate as the non-critical file. With no instrument field mapped, no
            ' instrument section appears here either.
            If results.InstrumentNameFieldIndex >= 0 Then
                ' Under AddAndLog only documents with no instrument name are critical. Unknown
                ' names go to the non-critical file.
                If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    If results.InstrumentsMissingInstrumentNames.Any Then
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        results_text.AppendLine($"There were {results.DocumentsWithInstrumentsMissingInstrumentNames.Count.ToString("N0")} documents with no instrument:")
                        results_text.AppendLine()
                        For Each doc In (From d As DataIntegrationWizardDocument In results.DocumentsWithInstrumentsMissingInstrumentNames Order By d.DocumentEntity.DocumentNumber).ToList
                            results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                            results_text.AppendLine($"{vbTab}Line Number: {doc.Instrument.LineNumber}")
                            results_text.AppendLine($"{vbTab}Line Text: {doc.Instrument.LineText}")
                            results_text.AppendLine()
                        Next
                        results_text.AppendLine("*******************************************************************************")
                        results_text.AppendLine()
                        foundCriticalIssues = True
                    End If
                Else
                    ' Under UseDefaultAndLog nothing about instruments is written here. Both kinds
                    ' of problem appear in the non-critical file instead.
                    If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then

                    Else
                        ' Under SkipDocumentAndLog both missing and unknown instrument names are
                        ' critical. They are listed here with missing names first.
                        If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then

                            If results.InstrumentsMissingInstrumentNames.Any Then
                                results_text.AppendLine("*******************************************************************************")
                                results_text.AppendLine()
                                results_text.AppendLine($"There were {results.DocumentsWithInstrumentsMissingInstrumentNames.Count.ToString("N0")} documents with no instrument:")
                                results_text.AppendLine()
                                For Each doc In (From d As DataIntegrationWizardDocument In results.DocumentsWithInstrumentsMissingInstrumentNames Order By d.DocumentEntity.DocumentNumber).ToList
                                    results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                                    results_text.AppendLine($"{vbTab}Line Number: {doc.Instrument.LineNumber}")
                                    results_text.AppendLine($"{vbTab}Line Text: {doc.Instrument.LineText}")
                                    results_text.AppendLine()
                                Next
                                results_text.AppendLine("*******************************************************************************")
                                results_text.AppendLine()
                                foundCriticalIssues = True
                            End If

                            ' Any reads the per-name list, while the heading counts the document
                            ' entries of DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.
                            If (results.MappedInstrumentsThatDoNotExistInMelriBex.Any) Then
                                results_text.AppendLine("*******************************************************************************")
                                results_text.AppendLine()
                                results_text.AppendLine($"There were {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")} documents containing instruments that do not exist in MelriBex:")
                                results_text.AppendLine()
                                For Each doc In (From d As DataIntegrationWizardDocument In results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex Order By d.DocumentEntity.DocumentNumber).ToList
                                    results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                                    results_text.AppendLine($"{vbTab}Instrument Name: {doc.Instrument.MappedInstrumentName}")
                                    results_text.AppendLine($"{vbTab}Line Number: {doc.Instrument.LineNumber}")
                                    results_text.AppendLine()
                                Next
                                results_text.AppendLine("*******************************************************************************")
                                results_text.AppendLine()
                                foundCriticalIssues = True
                            End If
                        End If

                    End If
                End If
            End If

            ' A PT55 record is counted here only when its document is otherwise being created. A
            ' PT55 record on a skipped document appears neither here nor among the records to
            ' create.
            If results.PT55RecordsToSkip.Any Then
                results_text.AppendLine("*******************************************************************************")
                results_text.AppendLine()
                results_text.AppendLine($"There were {results.PT55RecordsToSkip.Count.ToString("N0")} PT55 records with an instrument that is not marked as a PT55 instrument in MelriBex or the Instrument does not exist in MelriBex:")
                results_text.AppendLine()
                ' Sorted by the PT55 record's own DocumentNumber as text. Each entry prints the
                ' record's line number and instrument name.
                For Each pt In (From d As DataIntegrationWizardPT55 In results.PT55RecordsToSkip Order By d.DocumentNumber).ToList
                    results_text.AppendLine($"{vbTab}Line Number: {pt.LineNumber}")
                    results_text.AppendLine($"{vbTab}Document Number: {pt.DocumentNumber}")
                    results_text.AppendLine($"{vbTab}Instrument: {pt.InstrumentName}")
                    results_text.AppendLine()
                Next
                results_text.AppendLine("*******************************************************************************")
                results_text.AppendLine()
                foundCriticalIssues = True
            End If


            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.None Then
                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision Then
                    ' In Subdivision indexing, missing subdivisions count as critical only under
                    ' DoNotAddAndLog. Under AddAndLog they go to the non-critical report.
                    If UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = Enums.DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog Then
                        If results.SubdivisionsThatDoNotExistInMelriBex.Any Then
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            results_text.AppendLine($"There were {results.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")} subdivisions that do not exist in MelriBex:")
                            results_text.AppendLine()
                            For Each subdivision In (From s As DataIntegrationWizardSubdivision In results.SubdivisionsThatDoNotExistInMelriBex Order By s.LineNumber).ToList
                                results_text.AppendLine($"{vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
                                results_text.AppendLine($"{vbTab}Line Number: {subdivision.LineNumber}")
                                results_text.AppendLine()
                            Next
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            foundCriticalIssues = True
                        End If
                    End If
                Else
                    ' In City indexing, this block depends on the city option. Both invalid
                    ' combinations and unknown cities are listed here.
                    If UserSettings.SharedSettingsPage2.InvalidMappedCityOption = Enums.DataIntegrationWizardInvalidCityOptions.DoNotAddAndLog Then
                        ' Under DoNotAddAndLog outside Subdivision indexing, invalid combinations
                        ' are listed before unknown cities. That is the reverse of their order in
                        ' the non-critical file.
                        If (results.SubdivisionsWithInvalidCityCombination.Any) Then
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            results_text.AppendLine($"There were {results.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")} subdivisions with invalid city combinations:")
                            results_text.AppendLine()
                            For Each subdivision In (From s As DataIntegrationWizardSubdivision In results.SubdivisionsWithInvalidCityCombination Order By s.LineNumber).ToList
                                results_text.AppendLine($"{vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
                                ' The city name is printed for every entry in this branch, unlike
                                ' the non-critical file, which prints it only under City indexing.
                                results_text.AppendLine($"{vbTab}City Name: {subdivision.MappedCityName}")
                                results_text.AppendLine($"{vbTab}Line Number: {subdivision.LineNumber}")
                                results_text.AppendLine()
                            Next
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            foundCriticalIssues = True
                        End If
                        If (results.CitiesThatDoNotExistInMelriBex.Any) Then
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            results_text.AppendLine($"There were {results.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")} cities that do not exist in MelriBex:")
                            results_text.AppendLine()
                            For Each city In (From c As DataIntegrationWizardCity In results.CitiesThatDoNotExistInMelriBex Order By c.LineNumber).ToList
                                results_text.AppendLine($"{vbTab}City Name: {city.CityEntity.CityName}")
                                results_text.AppendLine($"{vbTab}Line Number: {city.LineNumber}")
                                results_text.AppendLine()
                            Next
                            results_text.AppendLine("*******************************************************************************")
                            results_text.AppendLine()
                            foundCriticalIssues = True
                        End If
                    End If
                End If
            End If

            ' Birth sections need a BirthGender mapping. Invalid gender is listed before missing
            ' gender, and each list is sorted by the record's line number.
            If hasBirthRecords Then
                If results.BirthRecordsToSkipDueToInvalidGender.Any Then
                    results_text.AppendLine("*******************************************************************************")
                    results_text.AppendLine()
                    results_text.AppendLine($"There were {results.BirthRecordsToSkipDueToInvalidGender.Count.ToString("N0")} birth records containing an invalid gender:")
                    results_text.AppendLine()
                    For Each doc In (From d As DataIntegrationWizardDocument In results.BirthRecordsToSkipDueToInvalidGender Order By d.BirthAndDeath.LineNumber).ToList
                        results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                        ' Invalid-gender birth entries show the gender as given in the file.
                        ' Missing-gender birth entries show the first and last name instead.
                        results_text.AppendLine($"{vbTab}Provided Gender: {doc.BirthAndDeath.MappedGender}")
                        results_text.AppendLine($"{vbTab}Line Number: {doc.BirthAndDeath.LineNumber}")
                        results_text.AppendLine()
                    Next
                    results_text.AppendLine("*******************************************************************************")
                    results_text.AppendLine()
                    foundCriticalIssues = True
                End If
                If results.BirthRecordsToSkipDueToMissingGender.Any Then
                    results_text.AppendLine("*******************************************************************************")
                    results_text.AppendLine()
                    results_text.AppendLine($"There were {results.BirthRecordsToSkipDueToMissingGender.Count.ToString("N0")} birth records where the gender was not provided:")
                    results_text.AppendLine()
                    For Each doc In (From d As DataIntegrationWizardDocument In results.BirthRecordsToSkipDueToMissingGender Order By d.BirthAndDeath.LineNumber).ToList
                        results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                        results_text.AppendLine($"{vbTab}First Name: {doc.BirthAndDeath.BirthAndDeathEntity.FirstName}")
                        results_text.AppendLine($"{vbTab}Last Name: {doc.BirthAndDeath.BirthAndDeathEntity.LastName}")
                        results_text.AppendLine($"{vbTab}Line Number: {doc.BirthAndDeath.LineNumber}")
                        results_text.AppendLine()
                    Next
                    results_text.AppendLine("*******************************************************************************")
                    results_text.AppendLine()
                    foundCriticalIssues = True
                End If
            End If
            ' Death sections need a DeathGender mapping. Invalid-gender death entries print the
            ' provided gender and both names, while the birth version prints only the gender.
            If hasDeathRecords Then
                If results.DeathRecordsToSkipDueToInvalidGender.Any Then
                    results_text.AppendLine("*******************************************************************************")
                    results_text.AppendLine()
                    results_text.AppendLine($"There were {results.DeathRecordsToSkipDueToInvalidGender.Count.ToString("N0")} death records containing an invalid gender:")
                    results_text.AppendLine()
                    For Each doc In (From d As DataIntegrationWizardDocument In results.DeathRecordsToSkipDueToInvalidGender Order By d.BirthAndDeath.LineNumber).ToList
                        results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                        results_text.AppendLine($"{vbTab}Provided Gender: {doc.BirthAndDeath.MappedGender}")
                        results_text.AppendLine($"{vbTab}First Name: {doc.BirthAndDeath.BirthAndDeathEntity.FirstName}")
                        results_text.AppendLine($"{vbTab}Last Name: {doc.BirthAndDeath.BirthAndDeathEntity.LastName}")
                        results_text.AppendLine($"{vbTab}Line Number: {doc.BirthAndDeath.LineNumber}")
                        results_text.AppendLine()
                    Next
                    results_text.AppendLine("*******************************************************************************")
                    results_text.AppendLine()
                    foundCriticalIssues = True
                End If
                If results.DeathRecordsToSkipDueToMissingGender.Any Then
                    results_text.AppendLine("*******************************************************************************")
                    results_text.AppendLine()
                    results_text.AppendLine($"There were {results.DeathRecordsToSkipDueToMissingGender.Count.ToString("N0")} death records where the gender was not provided:")
                    results_text.AppendLine()
                    For Each doc In (From d As DataIntegrationWizardDocument In results.DeathRecordsToSkipDueToMissingGender Order By d.BirthAndDeath.LineNumber).ToList
                        results_text.AppendLine($"{vbTab}Document Number: {doc.DocumentEntity.DocumentNumber}")
                        results_text.AppendLine($"{vbTab}First Name: {doc.BirthAndDeath.BirthAndDeathEntity.FirstName}")
                        results_text.AppendLine($"{vbTab}Last Name: {doc.BirthAndDeath.BirthAndDeathEntity.LastName}")
                        results_text.AppendLine($"{vbTab}Line Number: {doc.BirthAndDeath.LineNumber}")
                        results_text.AppendLine()
                    Next
                    results_text.AppendLine("*******************************************************************************")
                    results_text.AppendLine()
                    foundCriticalIssues = True
                End If
            End If

            If Not foundCriticalIssues Then
                results_text.AppendLine("***** There were no critical issues found *****")
            End If

            ' The critical report is written in one call to the path built at the top of this
            ' method.
            Common.WriteAllTextToFile(results_text.ToString(), criticalIssueFilePath)
        End Sub

        ''' <summary>
        ''' Writes counts only, with no entries. It gives first what would and would not be created,
        ''' then the critical and non-critical figures under the same option rules the two issue
        ''' files use.
        ''' </summary>
        Private Sub _WriteValidateDataSummaryResults(ByVal args As DataIntegrationWizardDataArgs, ByVal results As DataIntegrationValidateDataResults)
            ' When either value is Nothing, the method returns without writing a summary file.
            If results Is Nothing OrElse UserSettings Is Nothing Then
                Exit Sub
            End If
            ' Uses an underscore before the stamp, unlike the two issue files, which use a space.
            Dim validate_data_result_filename As String = $"{validate_data_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim validate_data_result_file_path As String = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, validate_data_result_filename)

            Dim results_text As New StringBuilder

            ' PT55 lines appear only when a mapped field carries this code, the same rule as for
            ' birth and death.
            Dim ptField As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DocuProField.PT55)
            ' SingleOrDefault throws if two mapped fields carry the PT55 code, as it does for the
            ' birth and death lookups below.
            Dim hasPTRecords As Boolean = (ptField IsNot Nothing)

            ' Same mapping checks as the critical file, so both files show birth and death figures
            ' under the same conditions.
            Dim birthField As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DocuProField.BirthGender)
            Dim deathField As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DocuProField.DeathGender)
            Dim hasBirthRecords As Boolean = (birthField IsNot Nothing)
            Dim hasDeathRecords As Boolean = (deathField IsNot Nothing)

            Dim baseTitleText As String = Regex.Replace(Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", String.Empty)
            results_text.AppendLine(baseTitleText)
            results_text.AppendLine($"Number of lines in source file (includes header): {results.LinesInFile.ToString("N0")}")
            ' This count includes the placeholder documents added for lines without a document
            ' number.
            results_text.AppendLine($"Number of documents found in source file: {results.Documents.Count.ToString("N0")}")
            ' DocumentsToCreate and DocumentsToSkip are complements, so this line and the next
            ' always add up to the document count above.
            results_text.AppendLine($"Number of documents that would be created: {results.DocumentsToCreate.Count.ToString("N0")}")
            ' DocumentsToSkip holds every document whose ShouldCreate is False, whatever set it.
            results_text.AppendLine($"Number of documents that would not created due to invalid instrument mapping option selection: {results.DocumentsToSkip.Count.ToString("N0")}")
            ' Counts distinct mapped instrument names, not documents, and the skip figure on the
            ' next line does the same.
            results_text.AppendLine($"Number of instruments that would be created: {results.NumberOfInstrumentsToCreate.ToString("N0")}")
            results_text.AppendLine($"Number of instruments that were not created due to invalid instrument mapping option selection: {results.NumberOfInstrumentsToSkip.ToString("N0")}")
            ' Counts created documents that carry a related document entity. This is not the size
            ' of RelatedDocumentsToCreate, which filters and de-duplicates differently.
            results_text.AppendLine($"Number of related documents that would be created: {results.NumberOfRelatedDocumentsToCreate.ToString("N0")}")
            ' Grantees, counted from PartyType 2, are printed before grantors, counted from
            ' PartyType 1. Neither figure is de-duplicated across documents.
            results_text.AppendLine($"Number of grantees that would be created: {results.NumberOfGranteesToCreate.ToString("N0")}")
            results_text.AppendLine($"Number of grantors that would be created: {results.NumberOfGrantorsToCreate.ToString("N0")}")
            results_text.AppendLine($"Number of party addresses that would be created: {results.NumberOfPartyAddressesToCreate.ToString("N0")}")
            ' Each created legal counts once, while the subdivision and city figures below are
            ' de-duplicated.
            results_text.AppendLine($"Number of legals that would be created: {results.LegalsToCreate.Count.ToString("N0")}")
            results_text.AppendLine($"Number of subdivisions that would be created: {results.SubdivisionsToCreate.Count.ToString("N0")}")
            ' The create figure above is keyed on name plus city, and this skip figure is keyed on
            ' name alone.
            results_text.AppendLine($"Number of subdivisions that would not be created due to invalid subdivision mapping option selection: {results.SubdivisionsToSkip.Count.ToString("N0")}")
            ' City counts are printed only under City indexing.
            If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.City Then
                ' City figures are printed only when the mode is exactly City, not for other
                ' non-Subdivision values.
                results_text.AppendLine($"Number of cities that would be created: {results.CitiesToCreate.Count.ToString("N0")}")
                results_text.AppendLine($"Number of cities that would not be created due to invalid city mapping option selection: {results.CitiesToSkip.Count.ToString("N0")}")
            End If

            If hasPTRecords Then
                results_text.AppendLine($"Number of PT55 records that would be created: {results.PT55RecordsToCreate.Count.ToString("N0")}")
                results_text.AppendLine($"Number of PT55 records that would not be created: {results.PT55RecordsToSkip.Count.ToString("N0")}")
                ' Counts parties that carry a PT55 party on documents whose PT55 record is
                ' created.
                results_text.AppendLine($"Number of PT55 Party Name records that would be created: {results.NumberOfPT55PartyNamesToCreate.ToString("N0")}")
            End If

            If hasBirthRecords Then
                ' Created birth and death records require a created document, while the skip
                ' figures require a skipped one. A skipped record on a created document is in none
                ' of these figures.
                results_text.AppendLine($"Number of Birth records that would be created: {results.BirthRecordsToCreate.Count.ToString("N0")}")
                results_text.AppendLine($"Number of Birth records that would not be created due to having an invalid Gender: {results.BirthRecordsToSkipDueToInvalidGender.Count.ToString("N0")}")
                results_text.AppendLine($"Number of Birth records that would not be created due to the Gender not being provided: {results.BirthRecordsToSkipDueToMissingGender.Count.ToString("N0")}")
            End If
            If hasDeathRecords Then
                results_text.AppendLine($"Number of Death records that would be created: {results.DeathRecordsToCreate.Count.ToString("N0")}")
                results_text.AppendLine($"Number of Death records that would not be created due to having an invalid Gender: {results.DeathRecordsToSkipDueToInvalidGender.Count.ToString("N0")}")
                results_text.AppendLine($"Number of Death records that would not be created due to the Gender not being provided: {results.DeathRecordsToSkipDueToMissingGender.Count.ToString("N0")}")
            End If

            results_text.AppendLine()
            ' From here the summary splits issues into a critical block and a non-critical block.
            ' Each figure follows the option that routes the matching section to one of the two
            ' issue files.
            results_text.AppendLine("******************* Critical Issues - Will Prevent Data From Loading *******************")
            results_text.AppendLine()
            ' Counts the documents whose ExistsInMelriBex flag is set, the same list the critical
            ' report sorts and prints.
            results_text.AppendLine($"Number of documents that already exist in MelriBex (Document Number + Department): {results.DocumentsThatExistInMelriBex.Count.ToString("N0")}")
            ' Equal to the number of placeholder documents included in the documents-found figure
            ' above.
            results_text.AppendLine($"Number of lines missing the document number: {results.LinesWithoutDocumentNumbers.Count.ToString("N0")}")

            ' This mirrors the instrument split used by the two issue reports. Missing names are
            ' counted per instrument entry, and unknown instruments per document entry.
            If results.InstrumentNameFieldIndex >= 0 Then
                ' Under AddAndLog only missing names are critical. This figure counts instrument
                ' entries without de-duplicating by line.
                If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    results_text.AppendLine($"Number of documents without the mapped instrument (name): {results.InstrumentsMissingInstrumentNames.Count.ToString("N0")}")
                Else
                    If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then

                    Else
                        If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                            results_text.AppendLine($"Number of documents without the mapped instrument (name): {results.InstrumentsMissingInstrumentNames.Count.ToString("N0")}")
                            ' Unknown instruments are counted per document entry, matching the
                            ' heading in the critical file.
                            results_text.AppendLine($"Number of documents where the mapped instrument does not exist in MelriBex: {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")}")
                        End If

                    End If
                End If
            End If

            ' Under DoNotAddAndLog, legal mismatches are counted in the critical block. The
            ' matching AddAndLog branch further down counts them as non-critical.
            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.None Then
                ' This block reads InvalidMappedSubdivisionOption for both Subdivision indexing
                ' and the other modes.
                If UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = Enums.DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog Then
                    If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision Then
                        results_text.AppendLine($"Number of subdivisions that do not exist in MelriBex: {results.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")}")
                    Else
                        results_text.AppendLine($"Number of cities that do not exist in MelriBex: {results.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")}")
                        results_text.AppendLine($"Number of cities where the provided subdivision does not belong to the city: {results.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")}")
                    End If
                End If
            End If

            ' Unlike the PT55 figures in the upper block, this line is left out when the count is
            ' zero.
            If hasPTRecords AndAlso results.PT55RecordsToSkip.Any Then
                results_text.AppendLine($"Number of PT55 records where the instrument is NOT marked as a PT55 Instrument in MelriBex or the Instrument does not exist in MelriBex: {results.PT55RecordsToSkip.Count.ToString("N0")}")
            End If

            If hasBirthRecords Then
                results_text.AppendLine($"Number of Birth records that have an invalid Gender: {results.BirthRecordsToSkipDueToInvalidGender.Count.ToString("N0")}")
                results_text.AppendLine($"Number of Birth records where the Gender is not provided: {results.BirthRecordsToSkipDueToMissingGender.Count.ToString("N0")}")
            End If

            If hasDeathRecords Then
                results_text.AppendLine($"Number of Death records that have an invalid Gender: {results.DeathRecordsToSkipDueToInvalidGender.Count.ToString("N0")}")
                results_text.AppendLine($"Number of Death records where the Gender is not provided: {results.DeathRecordsToSkipDueToMissingGender.Count.ToString("N0")}")
            End If

            results_text.AppendLine()
            results_text.AppendLine("****************************************************************************************")
            results_text.AppendLine()
            results_text.AppendLine("******************* Non Critical Issues - Proceed with caution *******************")
            results_text.AppendLine()

            If results.InstrumentNameFieldIndex >= 0 Then
                ' AddAndLog places the unknown-instrument figure among the non-critical issues,
                ' the counterpart of the missing-name figure in the critical block.
                If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    results_text.AppendLine($"Number of documents where the mapped instrument does not exist in MelriBex: {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")}")
                Else
                    If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                        ' Under UseDefaultAndLog both instrument figures are non-critical,
                        ' matching the two sections of the non-critical file.
                        results_text.AppendLine($"Number of documents where the mapped instrument does not exist in MelriBex: {results.DocumentsWithMappedInstrumentsThatDoNotExistInMelriBex.Count.ToString("N0")}")
                        results_text.AppendLine($"Number of documents without the mapped instrument (name): {results.InstrumentsMissingInstrumentNames.Count.ToString("N0")}")
                    Else
                        If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then

                        End If

                    End If
                End If
            End If

            If UserSettings.SharedSettingsPage1.LegalIndexing <> LegalIndexingOptions.None Then
                ' The AddAndLog counterpart of the DoNotAddAndLog block above. With either of
                ' these two options, the legal mismatch figures appear once in the summary.
                If UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = Enums.DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog Then
                    If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision Then
                        results_text.AppendLine($"Number of subdivisions that do not exist in MelriBex: {results.SubdivisionsThatDoNotExistInMelriBex.Count.ToString("N0")}")
                    Else
                        results_text.AppendLine($"Number of cities that do not exist in MelriBex: {results.CitiesThatDoNotExistInMelriBex.Count.ToString("N0")}")
                        results_text.AppendLine($"Number of cities where the provided subdivision does not belong to the city: {results.SubdivisionsWithInvalidCityCombination.Count.ToString("N0")}")
                    End If

                End If

                ' Missing-name counts are shown whenever legal indexing is on, whatever the
                ' subdivision option. The city count appears only under City indexing.
                If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.City Then
                    results_text.AppendLine($"Number of legals with cities that were not provided: {results.CitesWhereNameNotProvided.Count.ToString("N0")}")
                    results_text.AppendLine($"Number of legals with subdivisions that were not provided: {results.SubdivisionsWhereNameNotProvided.Count.ToString("N0")}")
                Else
                    results_text.AppendLine($"Number of legals with subdivisions that were not provided: {results.SubdivisionsWhereNameNotProvided.Count.ToString("N0")}")
                End If
            End If

            results_text.AppendLine()
            results_text.AppendLine("****************************************************************************************")
            ' The summary ends with a starred line and is written in one call to the path built at
            ' the top.
            Common.WriteAllTextToFile(results_text.ToString, validate_data_result_file_path)
        End Sub

        ''' <summary>
        ''' Removes the two subscriptions made in the constructor, so city and subdivision events
        ''' raised afterwards no longer reach this instance's lists.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' AddressOf creates a new delegate here. It compares equal to the subscribed one
            ' because delegates match on method and target, so Prism finds and removes the
            ' original subscription.
            DocuProEventAggregator.GetEvent(Of CityAdded)().Unsubscribe(AddressOf handle_city_added)
            DocuProEventAggregator.GetEvent(Of SubdivisionAdded)().Unsubscribe(AddressOf handle_subdivision_added)
        End Sub

#End Region

    End Class
End Namespace

' Summarizes a batch of wizard documents into the records an import would create or skip,
' recomputing each answer from the shared Documents list on every read. Most properties keep only
' documents flagged ShouldCreate, then test a second flag on a child record such as a subdivision,
' instrument or PT55 record. Lists are deduplicated with MoreLinq's DistinctBy, which keeps the
' first occurrence, while party counts add up every match. The two missing-instrument-name
' properties look at all documents, whether or not they are flagged ShouldCreate.
Imports DocuPro.Common.Entities
Imports MoreLinq

Namespace POCO

	Partial Public Class DataIntegrationProcessDataResults
		Implements IDisposable

		Public ReadOnly Property SubdivisionsToCreate As List(Of DataIntegrationWizardSubdivision)
			Get
				Dim result As New List(Of DataIntegrationWizardSubdivision)

				' A legal counts only if its document is ShouldCreate, the legal is ShouldCreate
				' and has a subdivision, and that subdivision is ShouldCreate.
				For Each document In Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
					result.AddRange(document.Legals.Where(Function(l) l.ShouldCreate AndAlso l.Subdivision IsNot Nothing).Select(Function(l) l.Subdivision).Where(Function(s) s.ShouldCreate).Select(Function(r) r))
				Next

				' Entity name and mapped city are matched together, so one subdivision name under
				' two cities yields two entries, while a repeat of both keeps only the first.
				Return result.DistinctBy(Function(s) New With {Key .SubdivisionEntityName = s.SubdivisionEntity.Name, Key .MappedCityName = s.MappedCityName}).ToList
			End Get
		End Property

		Public ReadOnly Property SubdivisionsToSkip As List(Of DocuPro.Common.Entities.SubdivisionEntity)
			Get
				Dim result As New List(Of DocuPro.Common.Entities.SubdivisionEntity)

				For Each document In Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Legals IsNot Nothing AndAlso doc.Legals.Any).ToList
					' Uses the same legal filter as SubdivisionsToCreate but keeps subdivisions
					' flagged ShouldSkip and returns their entities, deduplicated by name alone.
					result.AddRange(document.Legals.Where(Function(l) l.ShouldCreate AndAlso l.Subdivision IsNot Nothing).Select(Function(l) l.Subdivision).Where(Function(s) s.ShouldSkip).Select(Function(r) r.SubdivisionEntity))
				Next

				Return result.DistinctBy(Function(s) s.Name).ToList
			End Get
		End Property

		Public ReadOnly Property InstrumentsToAdd As List(Of DocuPro.Common.Entities.InstrumentEntity)
			Get
				' Entities are deduplicated by name, so two creatable documents sharing an
				' instrument name produce one entry.
				Return Documents.Where(Function(doc) doc.ShouldCreate).Select(Function(doc) doc.Instrument).Where(Function(i) i.ShouldCreate).Select(Function(i) i.InstrumentEntity).DistinctBy(Function(rd) rd.Name).ToList
			End Get
		End Property

		Public ReadOnly Property InstrumentsMissingInstrumentNames As List(Of DataIntegrationWizardInstrument)
			Get
				Return Documents.Select(Function(doc) doc.Instrument).Where(Function(i) i IsNot Nothing AndAlso i.IsMappedInstrumentNameMissing).Select(Function(i) i).ToList
			End Get
		End Property

		Public ReadOnly Property DocumentsWithInstrumentsMissingInstrumentNames As List(Of DataIntegrationWizardDocument)
			Get
				' Documents sharing an instrument line number collapse to the first one, so each
				' source line is reported once.
				Return Documents.Where(Function(d) d IsNot Nothing AndAlso d.Instrument IsNot Nothing AndAlso d.Instrument.IsMappedInstrumentNameMissing).Select(Function(i) i).ToList.DistinctBy(Function(d) d.Instrument.LineNumber).ToList
			End Get
		End Property

		Public ReadOnly Property DocumentsInFile As Integer
			Get
				' Lines without a document number are already in Documents as placeholders.
				Return Me.Documents.Count
			End Get
		End Property

		Public ReadOnly Property NumberOfGrantorsToCreate As Integer
			Get
				Dim NumberOfGrantors As Integer = 0

				' Adds every party with PartyType 1 on creatable documents, so a document with
				' three such parties adds three.
				For Each document In Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Parties IsNot Nothing AndAlso doc.Parties.Any(Function(p) p.Party.PartyType = 1)).ToList
					NumberOfGrantors += document.Parties.Where(Function(p) p.Party.PartyType = 1).Count
				Next

				Return NumberOfGrantors
			End Get
		End Property

		Public ReadOnly Property NumberOfGranteesToCreate As Integer
			Get
				Dim NumberOfGrantees As Integer = 0

				For Each document In Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Parties IsNot Nothing AndAlso doc.Parties.Any(Function(p) p.Party.PartyType = 2)).ToList
					NumberOfGrantees += document.Parties.Where(Function(p) p.Party.PartyType = 2).Count
				Next

				Return NumberOfGrantees
			End Get
		End Property

		Public ReadOnly Property NumberOfPartyAddressesToCreate As Integer
			Get
				Dim NumberOfPartyAddresses As Integer = 0

				' Counts parties that carry an address, not distinct addresses.
				For Each document In Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.Parties IsNot Nothing AndAlso doc.Parties.Any(Function(p) p.PartyAddress IsNot Nothing)).ToList
					NumberOfPartyAddresses += document.Parties.Where(Function(p) p.PartyAddress IsNot Nothing).Count
				Next

				Return NumberOfPartyAddresses
			End Get
		End Property

		Public ReadOnly Property PT55RecordsToCreate As List(Of DataIntegrationWizardPT55)
			Get
				' Returns one PT55 record per qualifying document, in document order and without
				' deduplication.
				Return Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.PT55Record IsNot Nothing AndAlso doc.PT55Record.ShouldCreate).Select(Function(doc) doc.PT55Record).ToList
			End Get
		End Property

		Public ReadOnly Property PT55RecordsToSkip As List(Of DataIntegrationWizardPT55)
			Get
				Return Documents.Where(Function(doc) doc.ShouldCreate AndAlso doc.PT55Record IsNot Nothing AndAlso doc.PT55Record.ShouldSkip).Select(Function(doc) doc.PT55Record).ToList
			End Get
		End Property

	End Class

End Namespace

' Partial class members that sort the shared Documents collection into read-only lists and counts
' by which action applies to each document: create, update, skip, missing customer, birth or death
' record, related document, PT55 record or legal. Every property re-runs its query over Documents
' on each read and returns a newly built list, so results reflect the flags on the documents at
' the moment of the call. Most child-record lists only include documents whose ShouldCreate or
' ShouldUpdate is set. Duplicates are removed with MoreLinq DistinctBy, which keeps the first item
' for each key in Documents order.
Imports DataIntegrationWizard.POCO
Imports DataIntegrationWizard.Services
Imports MoreLinq

Namespace POCO
Partial Public Class ProcessDataResultsBase

    ''' <summary>
    ''' Documents whose customer mapping is populated but HasValidCustomer is false, with null
    ''' entries skipped. Keyed on an anonymous type with Key DocumentNumber, so two documents
    ''' numbered "A1" compare equal and only the first is kept.
    ''' </summary>
    Public ReadOnly Property DocumentsWithMappedCustomersThatDoNotExistInMelriBex As List(Of Document)
        Get
            Return Documents.Where(
                Function(d)
                    Return (d IsNot Nothing AndAlso Not d.HasValidCustomer AndAlso d.HasMappedCustomerPopulated)
                End Function).ToList().DistinctBy(Function(d) New With {Key d.DocumentNumber}).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Documents whose mapped customer is blank, with null entries skipped and the result reduced
    ''' to one per DocumentNumber, first occurrence kept.
    ''' </summary>
    Public ReadOnly Property DocumentsWithMappedCustomersThatAreBlank As List(Of Document)
        Get
            Return Documents.Where(
                Function(d)
                    Return (d IsNot Nothing AndAlso Not d.HasMappedCustomerPopulated)
                End Function).ToList().DistinctBy(Function(d) New With {Key d.DocumentNumber}).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Splits on the ExistsInMelriBex flag. Unlike the two customer lists above, there is no null
    ''' check and no removal of duplicates.
    ''' </summary>
    Public ReadOnly Property DocumentsThatExistInMelriBex As List(Of Document)
        Get
            Return Documents.Where(Function(doc) doc.ExistsInMelriBex).ToList()
        End Get
    End Property

    Public ReadOnly Property DocumentsThatDoNotExistInMelriBex As List(Of Document)
        Get
            Return Documents.Where(Function(doc) Not doc.ExistsInMelriBex).ToList()
        End Get
    End Property

    ''' <summary>
    ''' DocumentsToCreate, DocumentsToUpdate and their complements test ShouldCreate and
    ''' ShouldUpdate separately, so one document can fall into more than one of these lists.
    ''' </summary>
    Public ReadOnly Property DocumentsToCreate As List(Of Document)
        Get
            Return Documents.Where(Function(doc) doc.ShouldCreate).ToList()
        End Get
    End Property

    Public ReadOnly Property DocumentsToUpdate As List(Of Document)
        Get
            Return Documents.Where(Function(doc) doc.ShouldUpdate).ToList()
        End Get
    End Property

    Public ReadOnly Property DocumentsNotToUpdate As List(Of Document)
        Get
            Return Documents.Where(Function(doc) Not doc.ShouldUpdate).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Complement of DocumentsToCreate only, so a document with ShouldUpdate set but ShouldCreate
    ''' clear appears both here and in DocumentsToUpdate.
    ''' </summary>
    Public ReadOnly Property DocumentsToSkip As List(Of Document)
        Get
            Return Documents.Where(Function(doc) Not doc.ShouldCreate).ToList()
        End Get
    End Property

    Public ReadOnly Property AssessorNumbersToCreate As List(Of String)
        Get
            Dim assessorNumbers As New List(Of String)()
            ' Takes documents being created or updated that carry at least one assessor number.
            ' The trailing Select is an identity projection.
            Dim docs = Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.AssessorNumbers.Any()).ToList().Select(Function(doc) doc).ToList()

            For Each d In docs
                assessorNumbers.AddRange(d.AssessorNumbers)
            Next
            ' Flattens, then removes repeats by exact string while keeping first-seen order. For
            ' example, lists ["1","2"] and ["2","3"] give ["1","2","3"].
            Return assessorNumbers.DistinctBy(Function(a) a).ToList()
        End Get
    End Property

    Public ReadOnly Property RelatedDocumentsToCreate As List(Of DataIntegrationWizardRelatedDocument)
        Get
            ' One related document per MappedRelatedDocumentNumber, taken only from created or
            ' updated documents whose related document is present and IsValid.
            Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.RelatedDocument IsNot Nothing AndAlso doc.RelatedDocument.IsValid).Select(Function(doc) doc.RelatedDocument).DistinctBy(Function(rd) rd.MappedRelatedDocumentNumber).ToList()
        End Get
    End Property

    Public ReadOnly Property RelatedDocumentsToCreateThatDoNotExistInMelriBex As List(Of DataIntegrationWizardRelatedDocument)
        Get
            ' Same filter as RelatedDocumentsToCreate, plus MappedRelatedDocumentExistInMelriBex
            ' must be false.
            Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.RelatedDocument IsNot Nothing AndAlso doc.RelatedDocument.IsValid AndAlso Not doc.RelatedDocument.MappedRelatedDocumentExistInMelriBex).Select(Function(doc) doc.RelatedDocument).DistinctBy(Function(rd) rd.MappedRelatedDocumentNumber).ToList()
        End Get
    End Property

    Public ReadOnly Property PT55RecordsToCreate As List(Of DataIntegrationWizardPT55)
        Get
            ' No removal of duplicates here: each qualifying document contributes its own PT55
            ' record.
            Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.PT55Record IsNot Nothing AndAlso doc.PT55Record.ShouldCreate).Select(Function(doc) doc.PT55Record).ToList()
        End Get
    End Property

    Public Readonly Property NumberOfPT55PartyNamesToCreate As Integer
        Get
            ' Uses the same document filter as PT55RecordsToCreate, so this count belongs to
            ' exactly those records.
            Dim docs = Me.Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.PT55Record IsNot Nothing AndAlso doc.PT55Record.ShouldCreate).Select(Function(doc) doc).ToList()
            Dim count As Integer = 0
            For Each doc In docs
                ' Counts only parties with a Pt55Party attached. For example, documents with 3 and
                ' 1 such parties give 4.
                count += doc.Parties.Where(Function(p) p.Pt55Party IsNot Nothing).Count
            Next
            Return count
        End Get
    End Property

    Public ReadOnly Property PT55RecordsToSkip As List(Of DataIntegrationWizardPT55)
        Get
            ' PT55 records on created or updated documents whose own ShouldCreate is false.
            Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.PT55Record IsNot Nothing AndAlso Not doc.PT55Record.ShouldCreate).Select(Function(doc) doc.PT55Record).ToList()
        End Get
    End Property

    Public ReadOnly Property BirthRecordsToCreate As List(Of BirthAndDeath)
        Get
            ' RecordType is matched with an ordinal, case-insensitive comparison, so "Birth" and
            ' "BIRTH" both qualify. The record must also be IsValid.
            Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.IsValid AndAlso doc.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase)).Select(Function(doc) doc.BirthAndDeath).ToList()
        End Get
    End Property

    Public ReadOnly Property DeathRecordsToCreate As List(Of BirthAndDeath)
        Get
            Return Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.IsValid AndAlso doc.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase)).Select(Function(doc) doc.BirthAndDeath).ToList()
        End Get
    End Property

    Public ReadOnly Property BirthRecordsWithMissingGender As List(Of Document)
        Get
            ' Not limited by ShouldCreate or ShouldUpdate, so documents report a missing gender
            ' whatever action they will get.
            Return Documents.Where(Function(doc) doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.IsBirthRecordMissingGender AndAlso doc.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase)).Select(Function(doc) doc).ToList()
        End Get
    End Property

    Public ReadOnly Property DeathRecordsWithMissingGender As List(Of Document)
        Get
            Return Documents.Where(Function(doc) doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.IsDeathRecordMissingGender AndAlso doc.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase)).Select(Function(doc) doc).ToList()
        End Get
    End Property

    Public ReadOnly Property BirthRecordsToSkipDueToInvalidGender As List(Of Document)
        Get
            ' Only documents that are neither created nor updated, whose birth record is not valid
            ' and is flagged for an invalid gender.
            Return Documents.Where(Function(doc) Not doc.ShouldCreate AndAlso Not doc.ShouldUpdate AndAlso doc.BirthAndDeath IsNot Nothing AndAlso Not doc.BirthAndDeath.IsValid AndAlso doc.BirthAndDeath.BirthRecordHasInvalidGender AndAlso doc.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase)).Select(Function(doc) doc).ToList()
        End Get
    End Property

    Public ReadOnly Property DeathRecordsToSkipDueToInvalidGender As List(Of Document)
        Get
            ' Mirrors the birth case above, using DeathRecordHasInvalidGender and the "death"
            ' record type.
            Return Documents.Where(Function(doc) Not doc.ShouldCreate AndAlso Not doc.ShouldUpdate AndAlso doc.BirthAndDeath IsNot Nothing AndAlso Not doc.BirthAndDeath.IsValid AndAlso doc.BirthAndDeath.DeathRecordHasInvalidGender AndAlso doc.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase)).Select(Function(doc) doc).ToList()
        End Get
    End Property

    Public Readonly Property LegalsToCreate As List(Of DataIntegrationWizardLegal)
        Get
            Dim legals As New List(Of DataIntegrationWizardLegal)
            ' A document with a null Legals list counts as having none. Documents are reduced to
            ' one per DocumentNumber, so legals on a later document that shares a number are never
            ' collected.
            Dim docs = Me.Documents.Where(Function(doc) (doc.ShouldCreate OrElse doc.ShouldUpdate) AndAlso If(doc.Legals IsNot Nothing, doc.Legals.Any(Function(l) l.ShouldCreate), False)).DistinctBy(Function(d) d.DocumentNumber).ToList()
            For Each doc In docs
                ' Adds every legal with ShouldCreate set from each kept document. Legals are not
                ' deduplicated across documents.
                For Each legal In doc.Legals.Where(Function(l) l.ShouldCreate)
                    legals.Add(legal)
                Next
            Next

            Return legals
        End Get
    End Property

End Class
End Namespace

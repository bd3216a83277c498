' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A reference from a document to another document (table RelatedDocs).</summary>
    <Serializable>
    Public Class RelatedDocumentEntity
        Public Property RelatedDocId As Integer
        Public Property DocumentId As Integer
        Public Property RelatedDocumentId As Integer
        Public Property RelatedDocumentNumber As String
        Public Property RelatedBook As String
        Public Property RelatedPage As String
    End Class

End Namespace

' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>One page image of a document (table Images).</summary>
    <Serializable>
    Public Class ImageEntity
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property PageNumber As Integer?
        Public Property Filename As String
        Public Property RelativePath As String
        Public Property ImageTypeId As Integer?
        Public Property LastModified As Date?
    End Class

End Namespace

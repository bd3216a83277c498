' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A grantor or grantee of a document (table Parties); PartyType holds a PartyTypes value.</summary>
    <Serializable>
    Public Class PartyEntity
        Public Property PartyId As Integer
        Public Property DocumentId As Integer
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer?
    End Class

End Namespace

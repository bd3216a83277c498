' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A party name split for the PT55 record.</summary>
    <Serializable>
    Public Class Pt55PartyNameEntity
        Public Property Pt55PartyNameId As Integer
        Public Property PartyId As Integer
        Public Property FirstName As String
        Public Property LastName As String
    End Class

End Namespace

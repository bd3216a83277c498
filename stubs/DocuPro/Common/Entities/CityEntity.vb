' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A city (table Cities).</summary>
    <Serializable>
    Public Class CityEntity
        Public Property CityId As Integer
        Public Property CityName As String
    End Class

End Namespace

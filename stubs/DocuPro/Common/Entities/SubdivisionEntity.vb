' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A subdivision, optionally inside a city (table Subdivisions).</summary>
    <Serializable>
    Public Class SubdivisionEntity
        Public Property SubdivisionId As Integer
        Public Property Name As String
        Public Property Code As String
        Public Property CityId As Integer?
        Public Property Condo As Boolean?
        Public Property Description As String
        Public Property Notes As String
        Public Property Section As String
        Public Property Township As String
        Public Property Range As String
    End Class

End Namespace

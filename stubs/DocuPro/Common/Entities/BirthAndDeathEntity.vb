' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A birth or death record of a document (table BirthAndDeath).</summary>
    <Serializable>
    Public Class BirthAndDeathEntity
        Public Property BirthAndDeathId As Integer
        Public Property DocumentId As Integer
        Public Property RecordType As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property Suffix As String
        Public Property Mother As String
        Public Property Father As String
        Public Property CityBirth As String
        Public Property CountyBirth As String
        Public Property Gender As String
        Public Property BirthDate As Date?
        Public Property DeathDate As Date?
        Public Property SSN As String
        Public Property MaritalStatusID As Integer?
        Public Property SurvivingSpouseName As String
        Public Property PlaceOfDeath As String
        Public Property Informant As String
        Public Property Cemetery As String
        Public Property Plot As String
    End Class

End Namespace

' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A legal description line of a document (table Legals).</summary>
    <Serializable>
    Public Class LegalEntity
        Public Property LegalId As Integer
        Public Property DocumentId As Integer
        Public Property CityId As Integer?
        Public Property SubdivisionId As Integer?
        Public Property SortOrder As Integer?
        Public Property Legal As String
        Public Property Section As String
        Public Property Township As String
        Public Property Range As String
        Public Property Lot As String
        Public Property Block As String
        Public Property Notes As String
        Public Property AbstractNumber As String
        Public Property SurveyName As String
        Public Property Custom1 As String
        Public Property Custom2 As String
        Public Property Custom3 As String
    End Class

End Namespace

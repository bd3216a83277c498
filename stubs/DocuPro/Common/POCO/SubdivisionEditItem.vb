' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.POCO

    ''' <summary>A subdivision as listed for editing/lookup.</summary>
    <Serializable>
    Public Class SubdivisionEditItem
        Public Property SubdivisionID As Integer
        Public Property CityId As Integer?
        Public Property Name As String
    End Class

End Namespace

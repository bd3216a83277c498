' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.POCO

    ''' <summary>A township/range/section record as listed in a grid.</summary>
    <Serializable>
    Public Class TRSGridItem
        Public Property TownshipRangeSectionID As Integer
        Public Property Township As String
        Public Property TownshipDirection As String
        Public Property Range As String
        Public Property RangeDirection As String
        Public Property Section As String
    End Class

End Namespace

' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Criteria

    ''' <summary>Options for listing township/range/section records (none: all records).</summary>
    Public Class TRSCriteria
    End Class

End Namespace

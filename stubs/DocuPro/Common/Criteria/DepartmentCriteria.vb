' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Criteria

    ''' <summary>Options for listing departments for selection.</summary>
    Public Class DepartmentCriteria
        ''' <summary>Put an extra item (value 0, text AdditionalFirstItemText) before the departments.</summary>
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String
    End Class

End Namespace

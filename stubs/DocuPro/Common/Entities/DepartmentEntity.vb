' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A department (table Departments).</summary>
    <Serializable>
    Public Class DepartmentEntity
        Public Property DepartmentId As Integer
        Public Property Name As String
    End Class

End Namespace

' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Enums

    ''' <summary>A column of a data file. (Kept in Common.Enums because that is the only library namespace its users import.)</summary>
    <Serializable>
    Public Class DataFileField
        Public Property FieldName As String
        Public Property FieldIndex As Integer
    End Class

End Namespace

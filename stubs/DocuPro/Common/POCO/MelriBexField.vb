' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.POCO

    ''' <summary>
    ''' A target field of the MelriBex database that a data-file column can be mapped to.
    ''' Field holds a wizard field number; TableName/MelriBexFieldName name the column;
    ''' PropertyFieldName names the entity property that receives the value; DataType and
    ''' MaxLength describe the column ("varchar", "date", "int", "money", "bit"...; "n/a" or a number).
    ''' </summary>
    <Serializable>
    Public Class MelriBexField
        Public Sub New()
        End Sub

        Public Property Field As Integer
        Public Property TableName As String
        Public Property MelriBexFieldName As String
        Public Property PropertyFieldName As String
        Public Property FieldName As String
        Public Property DataType As String
        Public Property MaxLength As String
        Public Property AllowMappingFromMultipleSourceFields As Boolean
    End Class

End Namespace

' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>An assessor/parcel number of a document (table AssessorNumbers).</summary>
    <Serializable>
    Public Class AssessorNumberEntity
        Public Property AssessorNumberId As Integer
        Public Property DocumentId As Integer
        Public Property AssessorNumber1 As String
        Public Property Sort As Integer?
    End Class

End Namespace

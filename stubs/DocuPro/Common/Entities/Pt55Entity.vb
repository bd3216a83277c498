' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>The PT55 record of a document (table PT55).</summary>
    <Serializable>
    Public Class Pt55Entity
        Public Property Pt55Id As Integer
        Public Property DocumentId As Integer
        Public Property SeqNumber As String
        Public Property ExemptionNo As String
    End Class

End Namespace

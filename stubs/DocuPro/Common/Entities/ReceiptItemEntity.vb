' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>One line of a receipt (table ReceiptItems).</summary>
    <Serializable>
    Public Class ReceiptItemEntity
        Public Property ReceiptItemId As Integer
        Public Property ReceiptId As Integer
        Public Property DepartmentId As Integer?
        Public Property DocumentId As Integer?
        Public Property InstrumentId As Integer?
        Public Property SortOrder As Integer?
        Public Property OverrideCharges As Boolean?
        Public Property NoCharges As Boolean?
        Public Property Description As String
        Public Property ChargeTotal As Decimal?
    End Class

End Namespace

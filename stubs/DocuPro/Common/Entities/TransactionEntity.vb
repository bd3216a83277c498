' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A money movement booked with a receipt (table Transactions).</summary>
    <Serializable>
    Public Class TransactionEntity
        Public Property TransactionId As Integer
        Public Property ReceiptId As Integer
        Public Property AccountId As Integer?
        Public Property DocumentId As Integer?
        Public Property Amount As Decimal?
        Public Property PaymentType As String
        Public Property TransactionType As String
        Public Property Void As Boolean?
        Public Property ReceiptVoid As Boolean?
        Public Property CreatedDateStamp As Date?
        Public Property FeeItemId As Integer?
        Public Property RefTransId As Integer?
        Public Property POAReceiptId As Integer?
    End Class

End Namespace

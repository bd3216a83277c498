' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A cash receipt (table Receipts).</summary>
    <Serializable>
    Public Class ReceiptEntity
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date?
        Public Property CashDrawerId As Integer?
        Public Property UserId As Integer?
        Public Property IsERecorded As Boolean?
        Public Property Type As String
        Public Property Void As Boolean?
        Public Property Printed As Boolean?
        Public Property CreateDateTime As Date?
        Public Property LastModDateTime As Date?
        Public Property CustomerId As Integer?
        Public Property Changed As Boolean?
        Public Property EVendorId As Integer?
        Public Property EPackageId As Integer?
        Public Property CustomerEmail As String
        Public Property CustomerName As String
        Public Property CustomerAddressLine1 As String
        Public Property CustomerAddressLine2 As String
        Public Property CustomerCity As String
        Public Property CustomerState As String
        Public Property CustomerZip As String
        Public Property ReturnName As String
        Public Property ReturnAddressLine1 As String
        Public Property ReturnAddressLine2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
    End Class

End Namespace

' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A recorded document (table Documents).</summary>
    <Serializable>
    Public Class DocumentEntity
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property DocumentNumberPadded As String
        Public Property DepartmentId As Integer?
        Public Property DateRecorded As Date?
        Public Property DocumentDate As Date?
        Public Property ExpirationDate As Date?
        Public Property DateReturned As Date?
        Public Property Consideration As Decimal?
        Public Property MortgageAmount As Decimal?
        Public Property CustomerId As Integer?
        Public Property ReceivedFrom As String
        Public Property FileNumber As String
        Public Property Notes As String
        Public Property Pages As Integer?
        Public Property Source As String
        Public Property ReceiptId As Integer?
        Public Property ReturnTo As String
        Public Property ReturnName As String
        Public Property ReturnToSelectionName As String
        Public Property ReturnAddressLine1 As String
        Public Property ReturnAddressLine2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property CreateDateTime As Date?
        Public Property CreatorId As Integer?
        Public Property LastModifiedDateTime As Date?
        Public Property LastModificationId As Integer?
        Public Property AssessorNumbers As New List(Of AssessorNumberEntity)
        Public Property DocumentInstruments As New List(Of DocumentInstrumentEntity)
    End Class

End Namespace

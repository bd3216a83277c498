' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Entities
Imports DocuPro.Services.Store

Namespace DocuPro.Services

    ''' <summary>Receipts with their items and transactions.</summary>
    Public Class ReceiptService

        Private ReadOnly _store As StoreFile

        Public Sub New(connectionString As String)
            _store = StoreFile.ForConnectionString(connectionString)
        End Sub

        ''' <summary>
        ''' Saves a receipt for a document: the receipt, its item and its transactions get new ids
        ''' (written back onto the given entities) and are linked to the receipt; an item or
        ''' transaction without a DocumentId gets documentId, and the document records the receipt
        ''' as its ReceiptId. Returns "" on success or the reason nothing was saved.
        ''' </summary>
        Public Function AddReceipt(receipt As ReceiptEntity, item As ReceiptItemEntity, transactions As List(Of TransactionEntity), documentId As Integer) As String
            If receipt Is Nothing Then Return "No receipt was given to save."
            If item Is Nothing Then Return "No receipt item was given to save."
            Try
                Return _store.Change(
                    Function(s)
                        Dim document = s.Documents.FirstOrDefault(Function(d) d.DocumentId = documentId)
                        If document Is Nothing Then Return $"Document id {documentId} does not exist."
                        Dim customerId = receipt.CustomerId.GetValueOrDefault()
                        If customerId > 0 AndAlso Not s.Customers.Any(Function(c) c.CustomerId = customerId) Then Return $"Customer {customerId} does not exist."

                        Dim receiptRow = Copy(receipt)
                        receiptRow.ReceiptId = NextId(s.Receipts, Function(r) r.ReceiptId)
                        s.Receipts.Add(receiptRow)
                        receipt.ReceiptId = receiptRow.ReceiptId

                        If Not item.DocumentId.HasValue OrElse item.DocumentId.Value = 0 Then item.DocumentId = documentId
                        Dim itemRow = Copy(item)
                        itemRow.ReceiptItemId = NextId(s.ReceiptItems, Function(r) r.ReceiptItemId)
                        itemRow.ReceiptId = receiptRow.ReceiptId
                        s.ReceiptItems.Add(itemRow)
                        item.ReceiptItemId = itemRow.ReceiptItemId
                        item.ReceiptId = receiptRow.ReceiptId

                        For Each transaction In If(transactions, New List(Of TransactionEntity)).Where(Function(t) t IsNot Nothing)
                            If Not transaction.DocumentId.HasValue OrElse transaction.DocumentId.Value = 0 Then transaction.DocumentId = documentId
                            Dim transactionRow = Copy(transaction)
                            transactionRow.TransactionId = NextId(s.Transactions, Function(t) t.TransactionId)
                            transactionRow.ReceiptId = receiptRow.ReceiptId
                            s.Transactions.Add(transactionRow)
                            transaction.TransactionId = transactionRow.TransactionId
                            transaction.ReceiptId = receiptRow.ReceiptId
                        Next

                        document.ReceiptId = receiptRow.ReceiptId
                        Return String.Empty
                    End Function)
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

    End Class

End Namespace

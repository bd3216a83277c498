' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Entities
Imports DocuPro.Services.Store

Namespace DocuPro.Services

    ''' <summary>Customers.</summary>
    Public Class CustomerService

        Private ReadOnly _store As StoreFile

        Public Sub New(connectionString As String)
            _store = StoreFile.ForConnectionString(connectionString)
        End Sub

        ''' <summary>
        ''' The id of the customer whose selection name, or failing that whose name, is the given
        ''' text (case-insensitive); Nothing when no customer matches.
        ''' </summary>
        Public Function GetCustomerIdBySelectionNameOrName(name As String) As Integer?
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            Return _store.Read(
                Function(s)
                    Dim found = s.Customers.Where(Function(c) SameText(c.SelectionName, name)).OrderBy(Function(c) c.CustomerId).FirstOrDefault()
                    If found Is Nothing Then found = s.Customers.Where(Function(c) SameText(c.Name, name)).OrderBy(Function(c) c.CustomerId).FirstOrDefault()
                    Return If(found Is Nothing, CType(Nothing, Integer?), found.CustomerId)
                End Function)
        End Function

        ''' <summary>The customer with this id, or Nothing.</summary>
        Public Function GetCustomer(customerId As Integer?) As CustomerEntity
            If Not customerId.HasValue Then Return Nothing
            Dim id = customerId.Value
            Return _store.Read(Function(s) Copy(s.Customers.FirstOrDefault(Function(c) c.CustomerId = id)))
        End Function

    End Class

End Namespace

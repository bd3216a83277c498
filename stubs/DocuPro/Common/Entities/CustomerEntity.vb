' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>A customer (table Customers).</summary>
    <Serializable>
    Public Class CustomerEntity
        Public Property CustomerId As Integer
        Public Property Name As String
        Public Property SelectionName As String
        Public Property AddressLine1 As String
        Public Property AddressLine2 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property Phone As String
        Public Property Fax As String
        Public Property IsActive As Boolean?
    End Class

End Namespace

' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>The address of a party (table PartyAddresses).</summary>
    <Serializable>
    Public Class PartyAddressEntity
        Public Property PartyAddressId As Integer
        Public Property PartyId As Integer
        Public Property AddressLine1 As String
        Public Property AddressLine2 As String
        Public Property City As String
        Public Property State As String
        Public Property ZipCode As String
    End Class

End Namespace

' Tracks one imported customer's identifier, name and ID, plus flags for lookup, addition, extra
' or missing fields, and data-type errors.
Namespace POCO
Public Class DataIntegrationWizardImportedCustomer
    Public Property WasFoundInSysstemOrSource As Boolean
    Public Property CustomerName As String
    Public Property WasOrWillBeAdded As Boolean
    Public Property HasExtraFields As Boolean
    Public Property HasMissingFields As Boolean
    Public Property CustomerId As String
    Public Property CustomerIdentifier As String
    Public Property DataTypeValidationError As Boolean
    Public Property WasFoundInSystemOrSource As Boolean
    Public Property MissingCustomerName As Boolean

    ''' <summary>
    ''' Name and ID start as empty strings; the lookup flag goes into WasFoundInSysstemOrSource, so
    ''' WasFoundInSystemOrSource stays False until set.
    ''' </summary>
    Sub New(ByVal uniqueIdentifier As String, ByVal foundInMelriBex As Boolean)
        CustomerName = String.Empty
        CustomerId = String.Empty
        CustomerIdentifier = uniqueIdentifier
        WasFoundInSysstemOrSource = foundInMelriBex
    End Sub
End Class
End Namespace

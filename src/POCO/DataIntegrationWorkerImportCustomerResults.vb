' Holds the outcome of a customer import: a record count, the imported customers, and separate
' lists of problem fields and problem lines. The constructor fills every list property with an
' empty list, so the code that builds a result can add to any of them at once, without a null
' check.
Imports DocuPro.Common.POCO
Imports DataIntegrationWizard.POCO

Namespace POCO
    Public Class DataIntegrationWorkerImportCustomerResults
        ''' <summary>
        ''' The constructor leaves this out, so it reads 0 until the import assigns it.
        ''' </summary>
        Property RecordCount As Integer
        Property Customers As List(Of DataIntegrationWizardImportedCustomer)
        Property TruncatedFields As List(Of DataIntegrationWizardFieldThatExceedsMaxLength)
        Property InvalidFields As List(Of DataIntegrationWizardValueOutOfRangeFields)
        Property Lines As List(Of String)

        Property DuplicateLines As List(Of DocuPro.Common.POCO.StringIntegerContainer)

        Property LinesWithExtraFields As List(Of String)
        Property LinesWithMissingFields As List(Of String)

        Sub New()
            Customers = New List(Of DataIntegrationWizardImportedCustomer)
            TruncatedFields = New List(Of DataIntegrationWizardFieldThatExceedsMaxLength)
            InvalidFields = New List(Of DataIntegrationWizardValueOutOfRangeFields)
            Lines = New List(Of String)
            DuplicateLines = New List(Of DocuPro.Common.POCO.StringIntegerContainer)
            LinesWithExtraFields = New List(Of String)
            LinesWithMissingFields = New List(Of String)
        End Sub
    End Class
End Namespace

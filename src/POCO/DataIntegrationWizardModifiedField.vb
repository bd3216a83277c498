' Holds one field's original and modified value, along with its MelriBex field, maximum length and
' identifier.
Namespace POCO
    Public Class DataIntegrationWizardModifiedField
        Public Property MelriBexField As Enums.DataIntegrationWizardMelriBexFields
        Public Property MaxLength As Integer
        Public Property Indentifier As String
        Public Property FieldValue As String
        Public Property ModifiedValue As String
    End Class
End Namespace

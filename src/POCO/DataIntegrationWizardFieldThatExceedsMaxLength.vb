' Describes one field value longer than MaxLength, with its field, source line number, original
' value and truncated form.
Imports DataIntegrationWizard.Enums

Namespace POCO
Public Class DataIntegrationWizardFieldThatExceedsMaxLength
    Public Property MelriBexField As DataIntegrationWizardMelriBexFields
    Public Property MaxLength As Integer
    Public Property FieldValue As String
    Public Property LineNumber As Integer
    Public Property TruncatedValue As String
End Class
End Namespace

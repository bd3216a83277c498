' Records a date field value, with its source line number, flagged as lying in the future.
Imports DataIntegrationWizard.Enums

Namespace POCO
Public Class DataIntegrationWizardFutureDateField
    Public Property MelriBexField As DataIntegrationWizardMelriBexFields
    Public Property LineNumber As Integer
    Public Property FieldValue As String
End Class
End Namespace

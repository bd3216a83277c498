' Records a field value on a given line that failed to match the data type named in DataType.
Imports DataIntegrationWizard.Enums

Namespace POCO
Public Class DataIntegrationWizardFieldWithInvalidDataType
    Public Property MelriBexField As DataIntegrationWizardMelriBexFields
    Public Property LineNumber As Integer
    Public Property FieldValue As String
    Public Property DataType As String
End Class
End Namespace

' Records a document ID and number seen Instances times.
Namespace POCO
Public Class DataIntegrationWizardDuplicatedDocument
    Public Property DocumentID As Integer
    Public Property DocumentNumber As String
    Public Property Instances As Integer
End Class
End Namespace

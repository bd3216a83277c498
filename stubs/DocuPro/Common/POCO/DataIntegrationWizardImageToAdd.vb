' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Entities

Namespace DocuPro.Common.POCO

    ''' <summary>A page image to store: where the file is now and the image record to write.</summary>
    <Serializable>
    Public Class DataIntegrationWizardImageToAdd
        Public Property CurrentPathOnDisk As String
        Public Property ImageEntity As ImageEntity
    End Class

End Namespace

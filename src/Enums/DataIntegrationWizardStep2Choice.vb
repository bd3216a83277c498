' Lists second-step actions, numbered implicitly from None = 0, so declaration order sets every
' value.
Namespace Enums

    Public Enum DataIntegrationWizardStep2Choice
        None
        CreateNew
        AttachToExistingDocuments
        UpdateIndexingOnExisting
        UpdateIndexingAndAttachImagesToExistingDocuments
        PermanentlyDelete
        Analysis
        RemoveExistingImagesAndReplaceWithNewImages
    End Enum

End Namespace

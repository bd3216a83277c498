' Choices for an invalid subdivision: add it or not, logging in both cases.
Namespace Enums
    Public Enum DataIntegrationWizardInvalidSubdivisionOptions
        AddAndLog = 1
        DoNotAddAndLog = 2
    End Enum
End Namespace

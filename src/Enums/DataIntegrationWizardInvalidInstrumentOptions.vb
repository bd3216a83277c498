' Choices for an invalid instrument: add it, use a default, or skip the document, logging in each
' case.
Namespace Enums
    Public Enum DataIntegrationWizardInvalidInstrumentOptions
        AddAndLog = 1
        UseDefaultAndLog = 2
        SkipDocumentAndLog = 3
    End Enum
End Namespace

' Choices for an invalid city: add it or not, logging in both cases.
Namespace Enums
    Public Enum DataIntegrationWizardInvalidCityOptions
        AddAndLog = 1
        DoNotAddAndLog = 2
    End Enum
End Namespace

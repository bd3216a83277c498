Imports DataIntegrationWizard.Enums

Namespace POCO
''' <summary>
''' Holds how unmatched mapped city and subdivision values are treated.
''' </summary>
Public Class DataIntegrationWizardSharedSettingsPage2

    Public Property InvalidMappedCityOption As DataIntegrationWizardInvalidCityOptions

    Public Property InvalidMappedSubdivisionOption As DataIntegrationWizardInvalidSubdivisionOptions

End Class
End Namespace

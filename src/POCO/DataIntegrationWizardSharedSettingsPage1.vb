Imports DocuPro.Common.Enums
Imports DevExpress.XtraWizard
Imports DataIntegrationWizard.Enums
Imports DocuPro.Services

Namespace POCO
''' <summary>
''' Carries the data file choices from the first shared settings page and the legal indexing mode.
''' </summary>
Public Class DataIntegrationWizardSharedSettingsPage1

    Public Property UserSpecifiedDataFilePath As String

    Public Property DataFileType As DataFileExportType

    Public Property DataFileDelimiter As DataFileDelimiter

    Public Property DataFileHasHeaderRow As Boolean

    Public Property DataFileCustomDelimiter As String

    ''' <summary>
    ''' Subdivision.ValidateFieldValues matches on city and subdivision only when this is
    ''' CityAndSubdivision.
    ''' </summary>
    Public Property LegalIndexing As LegalIndexingOptions

End Class
End Namespace

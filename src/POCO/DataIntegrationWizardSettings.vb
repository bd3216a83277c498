Imports DataIntegrationWizard.Enums
Imports DocuPro.Common.Enums

Namespace POCO
''' <summary>
''' Holds the wizard's first two step choices with the shared page settings, data file layout and
''' field mappings, which Subdivision reads while validating each data line.
''' </summary>
Public Class DataIntegrationWizardSettings

    Public Property Step1Choice As DataIntegrationWizardStep1Choice

    Public Property Step2Choice As DataIntegrationWizardStep2Choice

    ''' <summary>
    ''' These nested settings objects start out created, so readers can reach their properties
    ''' straight away.
    ''' </summary>
    Public Property SharedSettingsPage1 As New DataIntegrationWizardSharedSettingsPage1

    Public Property SharedSettingsPage2 As New DataIntegrationWizardSharedSettingsPage2

    Public Property DataIntegrationWizardDataFileSettings As New DataFileSettings

    Public Property MappedFieldSettings As New MappedFieldSettings

End Class

Public Class DataFileSettings

    Public Property Fields As New List(Of DataFileField)

    Public Property Delimiter As DataFileDelimiter

    Public Property HasHeaderRow As Boolean

    Public Property CustomDelimiter As String

End Class
End Namespace

Imports DocuPro.Common.Enums

Namespace POCO
    ''' <summary>
    ''' Holds the wizard's step choices and settings pages; each nested settings object and list is
    ''' created on construction rather than left as Nothing.
    ''' </summary>
    Public Class DataIntegrationWizardData
        ''' <summary>
        ''' Until assigned, this and Step2Choice hold the enum's zero value.
        ''' </summary>
        Public Property Step1Choice As Enums.DataIntegrationWizardStep1Choice
        Public Property Step2Choice As Enums.DataIntegrationWizardStep2Choice

#Region "Shared Settings Page"
        ''' <summary>
        ''' Nested settings start instantiated, so the birth/death constructor can read
        ''' MappedFieldSettings.MappedFields without a null check unless a caller assigns Nothing.
        ''' </summary>
        Public Property SharedSettingsPage1 As DataIntegrationWizardSharedSettingsPage1 = New DataIntegrationWizardSharedSettingsPage1
        Public Property SharedSettingsPage2 As DataIntegrationWizardSharedSettingsPage2 = New DataIntegrationWizardSharedSettingsPage2
#End Region
        ''' <summary>
        ''' Its Fields list also starts empty, so a new wizard data object can take fields without
        ''' further setup.
        ''' </summary>
        Public Property DataIntegrationWizardDataFileSettings As DataIntegrationWizardDataFileSettings = New DataIntegrationWizardDataFileSettings
        Public Property MappedFieldSettings As MappedFieldSettings = New MappedFieldSettings
    End Class

    Public Class DataIntegrationWizardDataFileSettings
        Public Property Fields As List(Of DataFileField) = New List(Of DataFileField)
        Public Property Delimiter As DataFileDelimiter
        ''' <summary>
        ''' Defaults to False until set.
        ''' </summary>
        Public Property HasHeaderRow As Boolean
        ''' <summary>
        ''' No initializer, so this stays Nothing unless a caller assigns it.
        ''' </summary>
        Public Property CustomDelimiter As String
    End Class

End Namespace

' Validates the city column of one data file line against a list of existing cities and records
' the outcome as flags. The constructor stores the settings, the line number and the existing
' list. ValidateFieldValues must then be called with the split line to fill CityEntity and to
' decide whether an unmatched city is created or skipped.
Imports DocuPro.Common.Entities

Namespace POCO
    Public Class City
        Public Property LineNumber As Integer
        Public Property LineText As String
        Public Property CityEntity As CityEntity
        Public Property DoesCityExistInMelriBex As Boolean
        Public Property IsCityMissingFromDataFile As Boolean
        Public Property ShouldCreate As Boolean
        Public Property ShouldSkip As Boolean

        Private ReadOnly Property UserSettings As DataIntegrationWizardSettings
        Private ReadOnly Property ExistingCities As List(Of CityEntity)

        Public Sub New(wizardSettings As DataIntegrationWizardSettings, dataFileLineNumber As Integer, citiesFromMelriBex As List(Of CityEntity))
            Me.CityEntity = New CityEntity
            _UserSettings = wizardSettings

            Me.LineNumber = dataFileLineNumber
            _ExistingCities = citiesFromMelriBex

            ' Starts true so that a blank city, which returns early, is not also reported as
            ' unmatched.
            Me.DoesCityExistInMelriBex = True
        End Sub

        Public Sub ValidateFieldValues(lineParts As String())
            Dim cityName As String
            ' Rebuilds the original line text by rejoining the parts with the configured
            ' delimiter.
            Me.LineText = String.Join($"{Me.UserSettings.SharedSettingsPage1.DataFileDelimiter}", lineParts.ToArray())
            Dim mappedCityField = Me.UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.City).SingleOrDefault
            cityName = lineParts(mappedCityField.FieldIndex).Trim
            Me.CityEntity = New CityEntity With {.CityName = cityName}

            If String.IsNullOrWhiteSpace(cityName) Then
                Me.IsCityMissingFromDataFile = True
                Exit Sub
            End If

            ' Existing names are trimmed and compared ignoring case, so an existing " Springfield
            ' " matches a data value of "springfield".
            Dim ce As CityEntity = Me.ExistingCities.Where(Function(c) c.CityName.Trim.Equals(cityName, StringComparison.OrdinalIgnoreCase)).SingleOrDefault

            If ce Is Nothing Then
                Me.DoesCityExistInMelriBex = False
                ' Both flags stay false when the configured option is neither AddAndLog nor
                ' DoNotAddAndLog.
                Me.ShouldCreate = Me.UserSettings.SharedSettingsPage2.InvalidMappedCityOption = Enums.DataIntegrationWizardInvalidCityOptions.AddAndLog
                Me.ShouldSkip = Me.UserSettings.SharedSettingsPage2.InvalidMappedCityOption = Enums.DataIntegrationWizardInvalidCityOptions.DoNotAddAndLog
            Else
                Me.CityEntity.CityId = ce.CityId
            End If
        End Sub
    End Class
End Namespace

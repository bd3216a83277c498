Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports DocuPro.Services

Public Class SubdivisionTests

    <Fact>
    Public Sub ValidateFieldValues_FindsTheStoredSubdivisionAndFlagsAnUnknownOne()
        Dim store As New TestStore()
        Dim settings As New DataIntegrationWizardSettings
        settings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision
        settings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog
        settings.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField("Subdivision") With {.FieldIndex = 0, .MappedMelriBexField = New MelriBexField With {.Field = DataIntegrationWizardMelriBexFields.SubdivisionName}})
        Dim existing = New LegalsService(store.ConnectionString).GetSubdivisionGridItems(Nothing)

        Dim known As New Subdivision(settings, 2, New List(Of CityEntity), existing)
        known.ValidateFieldValues({"oak hills"})
        Assert.True(known.DoesSubdivisionExistInMelriBex)
        Assert.NotEqual(0, known.SubdivisionEntity.SubdivisionId)

        Dim unknown As New Subdivision(settings, 3, New List(Of CityEntity), existing)
        unknown.ValidateFieldValues({"Nowhere Acres"})
        Assert.False(unknown.DoesSubdivisionExistInMelriBex)
        Assert.True(unknown.ShouldCreate)
    End Sub

End Class

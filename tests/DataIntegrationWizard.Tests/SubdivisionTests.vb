Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports DocuPro.Services

''' <summary>
''' Each test builds a Subdivision from settings, a list of cities and the existing subdivisions,
''' then checks what ValidateFieldValues finds for one row of values.
''' </summary>
Public Class SubdivisionTests

    <Fact>
    Public Sub ValidateFieldValues_FindsTheStoredSubdivisionAndFlagsAnUnknownOne()
        Dim store As New TestStore()
        Dim settings As New DataIntegrationWizardSettings
        ' Indexing by subdivision alone means the empty city list passed below plays no part in
        ' the lookup.
        settings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision
        ' AddAndLog is the option under which an unknown subdivision is expected to be marked for
        ' creation.
        settings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog
        settings.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField("Subdivision") With {.FieldIndex = 0, .MappedMelriBexField = New MelriBexField With {.Field = DataIntegrationWizardMelriBexFields.SubdivisionName}})
        Dim existing = New LegalsService(store.ConnectionString).GetSubdivisionGridItems(Nothing)

        Dim known As New Subdivision(settings, 2, New List(Of CityEntity), existing)
        ' The value is lower case while the stored name, "Oak Hills", is not, so the match must
        ' ignore case.
        known.ValidateFieldValues({"oak hills"})
        Assert.True(known.DoesSubdivisionExistInMelriBex)
        ' A match copies the stored row, so the id is no longer 0.
        Assert.NotEqual(0, known.SubdivisionEntity.SubdivisionId)

        Dim unknown As New Subdivision(settings, 3, New List(Of CityEntity), existing)
        unknown.ValidateFieldValues({"Nowhere Acres"})
        Assert.False(unknown.DoesSubdivisionExistInMelriBex)
        ' With AddAndLog, an unmatched name is marked to be created rather than rejected.
        Assert.True(unknown.ShouldCreate)
    End Sub

    <Fact>
    Public Sub ValidateFieldValues_WithCitiesTakesTheSubdivisionOfTheMappedCity()
        Dim settings As New DataIntegrationWizardSettings
        ' With city and subdivision indexing, a subdivision name is looked up within the mapped
        ' city.
        settings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision
        settings.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField("Subdivision") With {.FieldIndex = 0, .MappedMelriBexField = New MelriBexField With {.Field = DataIntegrationWizardMelriBexFields.SubdivisionName}})
        settings.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField("City") With {.FieldIndex = 1, .MappedMelriBexField = New MelriBexField With {.Field = DataIntegrationWizardMelriBexFields.City}})
        Dim cities As New List(Of CityEntity) From {New CityEntity With {.CityId = 1, .CityName = "Springfield"}, New CityEntity With {.CityId = 2, .CityName = "Shelbyville"}}
        ' Both cities have a subdivision called "Oak Hills", so the name alone cannot pick one.
        Dim existing As New List(Of SubdivisionEditItem) From {New SubdivisionEditItem With {.SubdivisionID = 10, .CityId = 1, .Name = "Oak Hills"}, New SubdivisionEditItem With {.SubdivisionID = 20, .CityId = 2, .Name = "Oak Hills"}}

        Dim subdivision As New Subdivision(settings, 2, cities, existing)
        ' The values follow FieldIndex: 0 is the subdivision and 1 is the city. "Shelbyville"
        ' gives CityId 2, and that picks SubdivisionID 20 rather than 10.
        subdivision.ValidateFieldValues({"oak hills", "Shelbyville"})
        Assert.Equal(20, subdivision.SubdivisionEntity.SubdivisionId)
        Assert.Equal(2, subdivision.SubdivisionEntity.CityId)
    End Sub

End Class

Imports DataIntegrationWizard.Enums
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO

Namespace POCO

''' <summary>
''' Represents the subdivision value from one data file line and decides whether it matches an
''' existing subdivision, should be created, or should be skipped. The constructor takes the wizard
''' settings and the lists of existing cities and subdivisions. ValidateFieldValues must then be
''' called with the line's split fields to fill in the name, the matched ids and the flags. It uses
''' the city column as well when legal indexing is CityAndSubdivision, and only the subdivision name
''' otherwise. CleanUp releases the entity afterwards.
''' </summary>
Public Class Subdivision

    Public Property LineNumber As Integer

    Public Property LineText As String

    Public Property SubdivisionEntity As New SubdivisionEntity

    Public Property IsSubdivisionInCity As Boolean

    Public Property ShouldCreate As Boolean

    Public Property ShouldSkip As Boolean

    Public Property IsSubdivisionMissingFromData As Boolean

    Public Property DoesSubdivisionExistInMelriBex As Boolean

    Public Property MappedCityName As String

    Public Property MappedSubdivisionName As String

    Private ReadOnly Property UserSettings As DataIntegrationWizardSettings
    ''' <summary>
    ''' The constructor stores the caller's lists by reference, and they are only read during
    ''' matching.
    ''' </summary>
    Private Property ExistingCities As List(Of CityEntity)
    Private Property ExistingSubdivisions As List(Of SubdivisionEditItem)

    Public Sub New(wizardSettings As DataIntegrationWizardSettings,
                   dataFileLineNumber As Integer,
                   citiesFromMelriBex As List(Of CityEntity),
                   subdivisionsFromMelriBex As List(Of SubdivisionEditItem))

        UserSettings = wizardSettings
        LineNumber = dataFileLineNumber
        ExistingCities = citiesFromMelriBex
        ExistingSubdivisions = subdivisionsFromMelriBex

        ' Both flags start true, so a record counts as found and in its city until validation sets
        ' them false.
        DoesSubdivisionExistInMelriBex = True
        IsSubdivisionInCity = True

    End Sub

    Public Sub ValidateFieldValues(lineParts As String())

        ' Joins the parts with the text form of the delimiter setting to give a text for this
        ' line.
        LineText = String.Join($"{UserSettings.SharedSettingsPage1.DataFileDelimiter}", lineParts.ToArray())

        ' Expects exactly one field mapped to SubdivisionName, because SingleOrDefault throws when
        ' several fields match.
        Dim subdivisionFieldIndex = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso CType(mf.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields) = DataIntegrationWizardMelriBexFields.SubdivisionName).SingleOrDefault().FieldIndex
        Dim trimmedValue As String = lineParts(subdivisionFieldIndex).Trim()

        SubdivisionEntity = New SubdivisionEntity With {.Name = trimmedValue}

        ' A blank value is flagged as missing and is neither created nor skipped, so the existence
        ' flags keep their true defaults.
        If String.IsNullOrWhiteSpace(trimmedValue) Then
            IsSubdivisionMissingFromData = True
            ShouldCreate = False
            ShouldSkip = False
            Return
        End If

        MappedSubdivisionName = trimmedValue

        If UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.CityAndSubdivision Then
            Dim cityFieldMapping = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso CType(mf.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields) = DataIntegrationWizardMelriBexFields.City).SingleOrDefault()

            ' Without a city mapping nothing is matched, and ShouldCreate and ShouldSkip stay
            ' false.
            If cityFieldMapping IsNot Nothing Then
                MappedCityName = lineParts(cityFieldMapping.FieldIndex).Trim()

                ' With a city, both names must match, ignoring case and outer spaces. For example,
                ' city " Austin " with "Oak Hill" matches an existing "oak hill " in city
                ' "AUSTIN". With a blank city, any subdivision of that name matches. Either way,
                ' two or more matches make SingleOrDefault throw.
                Dim matchedSubdivision = If(Not String.IsNullOrWhiteSpace(MappedCityName),
                                            (From s In ExistingSubdivisions
                                             Join
                                                 c In ExistingCities On s.CityId Equals c.CityId
                                             Where c.CityName.ToLower().Trim().Equals(MappedCityName.Trim().ToLower(), StringComparison.OrdinalIgnoreCase) AndAlso s.Name.ToLower().Trim().Equals(trimmedValue, StringComparison.OrdinalIgnoreCase)
                                             Select s).SingleOrDefault(),
                                            (From s In ExistingSubdivisions
                                             Where s.Name.ToLower().Trim().Equals(trimmedValue, StringComparison.OrdinalIgnoreCase)
                                             Select s).SingleOrDefault())

                If matchedSubdivision Is Nothing Then
                    IsSubdivisionInCity = False
                    ' Only AddAndLog sets ShouldCreate and only DoNotAddAndLog sets ShouldSkip;
                    ' any other option leaves both false.
                    ShouldCreate = UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog
                    ShouldSkip = UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog

                    ' The ids are cleared so the entity points at no existing subdivision or city.
                    SubdivisionEntity.SubdivisionId = 0
                    SubdivisionEntity.CityId = Nothing
                Else
                    If SubdivisionEntity Is Nothing Then SubdivisionEntity = New SubdivisionEntity
                    ' Only a match copies both the existing subdivision id and its city id onto
                    ' the entity.
                    SubdivisionEntity.SubdivisionId = matchedSubdivision.SubdivisionID
                    SubdivisionEntity.CityId = matchedSubdivision.CityId
                    ShouldCreate = False
                    ShouldSkip = False
                End If
            End If

        Else

            ' The list can hold several same-named subdivisions from different cities.
            Dim matchedSubdivision = (From s In ExistingSubdivisions
                                      Where s.Name.Trim().Equals(trimmedValue, StringComparison.OrdinalIgnoreCase)
                                      Select s
                                      ).ToList()

            ' The no-match case follows the same option rules as the city branch, but sets
            ' DoesSubdivisionExistInMelriBex instead of IsSubdivisionInCity.
            If Not matchedSubdivision.Any Then
                DoesSubdivisionExistInMelriBex = False
                ShouldCreate = UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog
                ShouldSkip = UserSettings.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog
            ElseIf matchedSubdivision.Count = 1 Then
                If SubdivisionEntity Is Nothing Then SubdivisionEntity = New SubdivisionEntity
                SubdivisionEntity.SubdivisionId = matchedSubdivision(0).SubdivisionID

                ShouldCreate = False
                ShouldSkip = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' After this call, SubdivisionEntity is Nothing for any later reader.
    ''' </summary>
    Public Sub CleanUp()

        SubdivisionEntity = Nothing

    End Sub

End Class
End Namespace

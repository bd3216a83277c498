' Checks the city field of one data-file line against the supplied cities and records the outcome
' in flags. The constructor stores the wizard settings and city list and starts with the city
' marked as existing. ValidateFieldValues is then called with the split line. It finds the column
' mapped to City and either flags the city as missing, flags it as unknown with create or skip set
' from the page-2 option, or copies the matching city's id.
Imports DocuPro.Common.Enums
Imports DocuPro.Common.POCO

Namespace POCO

	''' <summary>
	''' Validation state for the city field of one data-file line, checked against the cities
	''' already in MelriBex.
	''' </summary>
	Public Class DataIntegrationWizardCity
#Region "Properties"

		Public Property LineNumber As Integer
		Public Property LineText As String

		Public Property CityEntity As New DocuPro.Common.Entities.CityEntity

		Public Property DoesCityExistInMelriBex As Boolean
		Public Property IsCityMissingFromDataFile As Boolean
		Public Property ShouldCreate As Boolean
		Public Property ShouldSkip As Boolean

		Private ReadOnly Property UserSettings As DataIntegrationWizardData

		Private ReadOnly Property ExistingCities As List(Of DocuPro.Common.Entities.CityEntity)

#End Region

#Region "Constructors"


		Public Sub New(ByVal wizardSettings As DataIntegrationWizardData, ByVal dataFileLineNumber As Integer,
									 ByVal citiesFromMelriBex As List(Of DocuPro.Common.Entities.CityEntity))

			UserSettings = wizardSettings

			LineNumber = dataFileLineNumber

			ExistingCities = citiesFromMelriBex

			' Only a failed lookup clears this flag, so a blank city still leaves it True.
			DoesCityExistInMelriBex = True

		End Sub

#End Region

#Region "Methods"

		Public Sub ValidateFieldValues(ByVal lineParts As String())

			LineText = String.Join($"{UserSettings.SharedSettingsPage1.DataFileDelimiter}", lineParts.ToArray)

			' SingleOrDefault throws if more than one mapped field targets City.
			Dim mappedField = UserSettings.MappedFieldSettings.MappedFields _
		.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = E_MelriBexFields.City) _
		.SingleOrDefault()

			' Trim runs before the blank check, so a field of only spaces counts as missing.
			Dim cityNameFromDataFile = lineParts(mappedField.FieldIndex).Trim

			CityEntity = New DocuPro.Common.Entities.CityEntity With {
		.CityName = cityNameFromDataFile
	}

			If String.IsNullOrWhiteSpace(cityNameFromDataFile) Then
				IsCityMissingFromDataFile = True

				Return
			End If

			' Stored names are trimmed and compared ignoring case, so " boston " matches "BOSTON";
			' two matches make SingleOrDefault throw.
			Dim cityFromMelriBex = ExistingCities _
		.Where(Function(c) c.CityName.Trim.Equals(cityNameFromDataFile, StringComparison.OrdinalIgnoreCase)) _
		.SingleOrDefault()

			If cityFromMelriBex Is Nothing Then
				DoesCityExistInMelriBex = False
				' If the option is neither AddAndLog nor DoNotAddAndLog, ShouldCreate and
				' ShouldSkip both stay False.
				ShouldCreate = (UserSettings.SharedSettingsPage2.InvalidMappedCityOption =
		DataIntegrationWizard.Enums.DataIntegrationWizardInvalidCityOptions.AddAndLog)
				ShouldSkip = (UserSettings.SharedSettingsPage2.InvalidMappedCityOption =
		DataIntegrationWizard.Enums.DataIntegrationWizardInvalidCityOptions.DoNotAddAndLog)

				Return
			End If

			' CityName keeps the data-file spelling; only the id comes from MelriBex.
			CityEntity.CityId = cityFromMelriBex.CityId

		End Sub


#End Region

	End Class

End Namespace

' Tracks one imported city with its identifiers and flags for lookup, addition and data-type
' errors.
Namespace POCO
Public Class DataIntegrationWizardImportedCity
    Public Sub New(ByVal subIdentifier As String, ByVal foundInMelriBex As Boolean)
        CityName = String.Empty
        CityIdentifier = subIdentifier
        WasFoundInSystemOrSource = foundInMelriBex
    End Sub

    ''' <summary>
    ''' The constructor leaves this as Nothing, while CityName starts as an empty string.
    ''' </summary>
    Property CityId As String

    Property CityName As String

    Property WasOrWillBeAdded As Boolean

    Property CityIdentifier As String

    Property DataTypeValidationError As Boolean

    Property WasFoundInSystemOrSource As Boolean

End Class
End Namespace

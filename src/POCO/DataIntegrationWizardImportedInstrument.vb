' Tracks one imported instrument's identifier, name, code and book type ID, plus flags for lookup,
' addition, field counts, unknown book type and data-type errors.
Namespace POCO
Public Class DataIntegrationWizardImportedInstrument
    ''' <summary>
    ''' Name, code, book type ID and instrument ID start as empty strings, not Nothing; the lookup
    ''' flag goes into WasFoundInSysstemOrSource, so WasFoundInSystemOrSource stays False until set.
    ''' </summary>
    Public Sub New(ByVal subIdentifier As String, ByVal foundInMelriBex As Boolean)
        InstrumentName = String.Empty
        InstrumentCode = String.Empty
        BookTypeId = String.Empty
        InstrumentId = String.Empty
        InstrumentIdentifier = subIdentifier
        WasFoundInSysstemOrSource = foundInMelriBex
    End Sub

    Public Property WasFoundInSysstemOrSource As Boolean

    Property InstrumentName As String

    Property InstrumentCode As String

    Property BookTypeId As String

    Property WasOrWillBeAdded As Boolean

    Property HasExtraFields As Boolean

    Property HasMissingFields As Boolean

    Property HasNonExistentBookTypeId As Boolean

    Property CodeExistsInMelriBex As Boolean

    Property InstrumentId As String

    Property InstrumentIdentifier As String

    Property DataTypeValidationError As Boolean

    Property WasFoundInSystemOrSource As Boolean

    Property MissingInstrumentCode As Boolean
End Class
End Namespace

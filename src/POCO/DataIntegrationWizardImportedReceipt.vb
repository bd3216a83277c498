' Tracks one imported receipt, keyed by document number, with its raw data line, customer and
' instrument references and a flag for each validation problem.
Namespace POCO
Public Class DataIntegrationWizardImportedReceipt
    ''' <summary>
    ''' Only DocumentNumber is set here; the other strings stay Nothing and every flag False.
    ''' </summary>
    Public Sub New(ByVal uniqueIdentifier As String)
        DocumentNumber = uniqueIdentifier
    End Sub

    Public Property WasOrWillBeAdded As Boolean

    Public Property HasExtraFields As Boolean

    Public Property HasMissingFields As Boolean

    Public Property DocumentNumber As String


    ''' <summary>
    ''' Nullable, so it stays Nothing until a customer ID is assigned.
    ''' </summary>
    Public Property CustomerId As Integer?


    Public Property DataTypeValidationError As Boolean


    Property ReceiptNumber As String

    Public Property CustomerName As String

    Public Property CustomerNotProvided As Boolean

    Public Property MissingDocumentNumber As Boolean

    Public Property DocumentNumberNotFoundInMelriBex As Boolean

    Public Property NoChargesInDataFile As Boolean

    Public Property InstrumentNotFoundInMelriBex As Boolean

    Public Property DataLine As String

    Public Property FileInstrumentId As String

End Class
End Namespace

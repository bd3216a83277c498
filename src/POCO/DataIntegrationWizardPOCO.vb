' Plain data holders with no logic of their own. Two settings classes carry the values chosen on
' the wizard pages, and three small records each describe one problem found in a field. Two result
' classes gather the imported items, raw lines and problem lists from creating receipts or
' importing cities. Nothing here validates values or keeps properties consistent with each other,
' so callers set and read them directly.
Imports DataIntegrationWizard.Enums
Imports DocuPro.Common
Imports DocuPro.Common.POCO

Namespace POCO

#Region "Settings"

    Public Class DataIntegrationWizardSharedSettingsPage1
        Public Property DepartmentId As Integer
        Public Property DatabaseConnectionName As String
        Public Property ImagesFolder As String
        Public Property DataFile As String
        Public Property DepartmentName As String
        Public Property ImageNameFormat As String
        Public Property ImageNameFormatId As Integer
        Public Property InstrumentId As Integer
        Public Property InstrumentName As String
        ''' <summary>
        ''' Nullable, so an unset default date stays Nothing, unlike the time below, which always
        ''' starts with a value.
        ''' </summary>
        Public Property DefaultRecordDate As Date?
        ''' <summary>
        ''' Now is evaluated when each instance is constructed, so a new object holds its creation
        ''' date and time until it is overwritten.
        ''' </summary>
        Public Property DefaultRecordTime As Date = Now
        Public Property Notes As String
        Public Property OutputFileFolder As String
        Public Property DataFileHasHeaders As Boolean
        ''' <summary>
        ''' Has no default, so it is Nothing until assigned.
        ''' </summary>
        Public Property DataFileDelimiter As String
        Public Property LegalIndexing As LegalIndexingOptions
        Public Property DefaultDocumentDateOption As DocumentDateDefaultOptions
        ''' <summary>
        ''' AllCaps starts True and ImageDataFileMapping starts at MapsToTIFFIle, so a fresh object
        ''' uses these choices unless the caller changes them.
        ''' </summary>
        Public Property AllCaps As Boolean = True
        Public Property ImageDataFileMapping As DataIntegrationWizardImageMappingOptions = DataIntegrationWizardImageMappingOptions.MapsToTIFFIle
        Public Property IgnoreDocumentsWithExistingImages As Boolean
        Public Property RemoveChildRecords As Boolean
    End Class

    Public Class DataIntegrationWizardSharedSettingsPage2
        Public Property InvalidMappedInstrumentOption As DataIntegrationWizardInvalidInstrumentOptions
        Public Property InvalidMappedCityOption As DataIntegrationWizardInvalidCityOptions
        Public Property InvalidMappedSubdivisionOption As DataIntegrationWizardInvalidSubdivisionOptions
    End Class

#End Region

#Region "Warning POCOs"

    Public Class DataIntegrationWizardTimeFieldsWithInvalidDate
        Public Property MelriBexField As DataIntegrationWizardMelriBexFields
        Public Property Identifier As String
        Public Property FieldValue As String
    End Class

    ''' <summary>
    ''' Same shape as the invalid-date record; only the class tells which check failed.
    ''' </summary>
    Public Class DataIntegrationWizardTimeFieldsWithInvalidTime
        Public Property MelriBexField As DataIntegrationWizardMelriBexFields
        Public Property Identifier As String
        Public Property FieldValue As String
    End Class

    ''' <summary>
    ''' Uses a LineNumber rather than an Identifier, and keeps the bounds as strings so one record
    ''' type fits fields of any kind.
    ''' </summary>
    Public Class DataIntegrationWizardValueOutOfRangeFields
        Public Property MelriBexField As DataIntegrationWizardMelriBexFields
        Public Property LineNumber As Integer
        Public Property FieldValue As String
        Public Property MinimumAllowedValue As String
        Public Property MaximumAllowedValue As String
    End Class

#End Region

    ''' <summary>
    ''' Every list starts empty rather than Nothing, so callers can Add at once. RecordCount is a
    ''' separate value and is not kept in step with Receipts.Count.
    ''' </summary>
    Public Class DataIntegrationWorkerCreateReceiptResults
        Public Property RecordCount As Integer
        Public Property Receipts As New List(Of DataIntegrationWizardImportedReceipt)
        Public Property TruncatedFields As New List(Of DataIntegrationWizardFieldThatExceedsMaxLength)
        Public Property InvalidFields As New List(Of DataIntegrationWizardValueOutOfRangeFields)
        Public Property Lines As New List(Of String)
        Public Property DuplicateLines As New List(Of StringIntegerContainer)
        Public Property LinesWithExtraFields As New List(Of String)
        Public Property LinesWithMissingFields As New List(Of String)
        Public Property FutureDateFields As New List(Of DataIntegrationWizardFutureDateField)
        Public Property DuplicateDocuments As New List(Of String)
    End Class

    ''' <summary>
    ''' Has the same layout as the receipt results, without the future-date and duplicate-document
    ''' lists.
    ''' </summary>
    Public Class DataIntegrationWorkerImportCityResults
        Public Property RecordCount As Integer
        Public Property Cities As New List(Of DataIntegrationWizardImportedCity)
        Public Property TruncatedFields As New List(Of DataIntegrationWizardFieldThatExceedsMaxLength)
        Public Property InvalidFields As New List(Of DataIntegrationWizardValueOutOfRangeFields)
        Public Property Lines As New List(Of String)
        Public Property DuplicateLines As New List(Of StringIntegerContainer)
        Public Property LinesWithExtraFields As New List(Of String)
        Public Property LinesWithMissingFields As New List(Of String)
    End Class

End Namespace

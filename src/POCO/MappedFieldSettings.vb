' Groups a list of mapped fields with two flags saying whether quarter and sixteenth sections and
' the source sort are mapped.
Namespace POCO
Public Class MappedFieldSettings
    Sub New()
        ' Starting with an empty list means MappedFields is not Nothing unless a caller replaces
        ' it.
        MappedFields = New List(Of DataIntegrationWizardMappedField)
    End Sub
#Region "Field Definitions"
    Public Property MappedFields As List(Of DataIntegrationWizardMappedField)
    Public Property AreQuarterSectionAndSixteenthSectionMappedToLegal As Boolean
    Public Property IsSourceSortMappedToLegalAndPartySort As Boolean
#End Region
End Class
End Namespace

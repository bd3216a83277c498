Imports DataIntegrationWizard.Core
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DataIntegrationWizard.Rules
Imports DataIntegrationWizard.Validation

Namespace Models.Import
''' <summary>
'''     Represents the final result of processing an import file.
''' </summary>
Public Class ProcessingResult
    ''' <summary>
    ''' These three lists stay Nothing until assigned, unlike Issues, Exceptions and Summary.
    ''' </summary>
    Public Property MappedFields As List(Of DataIntegrationWizardMappedField)
    Public Property RequiredFields As List(Of String)
    Public Property DuplicateRules As List(Of DuplicateRule)
    Public Property MappedHeadersCount As Integer
    Public Property Operation As ImportOperation
    Public Property TableName As String
    Public Property EntityFriendlyName As String
    ''' <summary>
    ''' Each instance gets its own list here, so callers can add to it without a null check.
    ''' </summary>
    Public Property Issues As New List(Of ValidationIssue)()
    Public Property Exceptions As New List(Of LineProcessingException)()
    Public Property Summary As New ProcessingSummary()
    Public Property OutputFilePath As String

    Public Sub New()
    End Sub

    Public Sub New(operation As ImportOperation, tableName As String, entityFriendlyName As String)
        Me.Operation = operation
        Me.TableName = tableName
        Me.EntityFriendlyName = entityFriendlyName
    End Sub
End Class

''' <summary>
'''     Stores aggregate counts and statistics related to the import processing.
'''     Represents summary data for a data import operation, including record counts and processing results.
''' </summary>
Public Class ProcessingSummary
    Public Property RecordCountInFile As Integer
    ''' <summary>
    ''' The nullable counts keep "not set" (Nothing) apart from an actual count of zero.
    ''' </summary>
    Public Property RecordCountWouldAdd As Integer?
    Public Property RecordCountWouldNotAdd As Integer?
    Public Property RecordCountAdded As Integer?
    Public Property RecordCountNotAdded As Integer?
End Class
End Namespace

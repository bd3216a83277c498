Imports DataIntegrationWizard.Enums

Namespace Core
''' <summary>
'''     Represents a specific exception that occurred while processing a single line of import data.
''' </summary>
Public Class LineProcessingException
    ''' <summary>
    ''' A plain data record rather than an Exception subclass, so one is stored for each failing
    ''' line and is never thrown.
    ''' </summary>
    Public Property Operation As ImportOperation
    Public Property LineNumber As Integer
    Public Property RawLine As String
    Public Property ExceptionMessage As String
    Public Property StackTrace As String

    ''' <summary>
    '''     Parameterless constructor for tools like serializers.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(operation As ImportOperation, lineNumber As Integer, rawLine As String, exceptionMessage As String,
                   stackTrace As String)
        Me.Operation = operation
        Me.LineNumber = lineNumber
        Me.RawLine = rawLine
        Me.ExceptionMessage = exceptionMessage
        Me.StackTrace = stackTrace
    End Sub

    ''' <summary>
    ''' The message and stack trace are copied here, so the record holds no reference to the
    ''' exception. Passing Nothing for ex throws.
    ''' </summary>
    Public Sub New(operation As ImportOperation, lineNumber As Integer, rawLine As String, ex As Exception)
        Me.Operation = operation
        Me.LineNumber = lineNumber
        Me.RawLine = rawLine
        Me.ExceptionMessage = ex.Message
        Me.StackTrace = ex.StackTrace
    End Sub
End Class
End Namespace

' Holds one validation finding: its severity, category, line number and raw line text, and
' message, plus an optional field name with provided and adjusted values. The five-argument
' constructor leaves the field name and both values unset, so they are assigned through the
' properties.
Namespace Validation
Public Class ValidationIssue

#Region "Properties"

    Public Property Severity As Enums.SeverityLevel

    Public Property Category As String

    Public Property LineNumber As Integer

    Public Property RawLine As String

    Public Property FieldName As String

    Public Property ProvidedValue As String

    Public Property AdjustedValue As String

    Public Property Message As String

#End Region

#Region "Constructors"

    Public Sub New()
    End Sub

    Public Sub New(ByVal severity As Enums.SeverityLevel,
                   ByVal category As String,
                   ByVal lineNumber As Integer,
                   ByVal rawLine As String,
                   ByVal message As String)

        Me.Severity = severity
        Me.Category = category
        Me.LineNumber = lineNumber
        Me.RawLine = rawLine
        Me.Message = message

    End Sub

#End Region

End Class
End Namespace

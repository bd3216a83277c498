Namespace Rules

Public Class DuplicateRule
    Public Property RuleName As String
    Public Property MatchFields As List(Of String)
    ''' <summary>
    ''' Stays Critical unless the three-argument constructor sets it; the other two constructors
    ''' keep this default.
    ''' </summary>
    Public Property Severity As DataIntegrationWizard.Enums.SeverityLevel = Enums.SeverityLevel.Critical ' Default value

    Public Sub New()
        ' Starts with an empty list, so callers can add fields at once; RuleName stays Nothing.
        MatchFields = New List(Of String)
    End Sub

    Public Sub New(ruleName As String, matchFields As List(Of String))
        Me.RuleName = ruleName
        ' A Nothing list becomes an empty one, so this constructor never leaves MatchFields as
        ' Nothing.
        Me.MatchFields = If(matchFields, New List(Of String))
    End Sub

    Public Sub New(ruleName As String, matchFields As List(Of String), severity As DataIntegrationWizard.Enums.SeverityLevel)
        Me.RuleName = ruleName
        Me.MatchFields = If(matchFields, New List(Of String))
        Me.Severity = severity
    End Sub
End Class

End Namespace

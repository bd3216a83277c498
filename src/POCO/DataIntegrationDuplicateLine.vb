' Records one repeated line of text, how often it occurs, and the line numbers where it appears.
Namespace POCO
    Public Class DataIntegrationDuplicateLine
        Public Property LineText As String
        Public Property NumberOfOccurrences As Integer
        Public Property LineNumbers As List(Of Integer) = New List(Of Integer)
    End Class
End Namespace

' Records a line's text, how often it occurs, and the line numbers where it occurs.
Namespace POCO
    Public Class DuplicateLineValidationItem
        Public Property LineText As String
        Public Property NumberOfOccurrences As Integer
        Public Property LineNumbers As New List(Of Integer)
    End Class
End Namespace

' Records an input line whose actual field count differs from the expected one, keeping its line
' number and text.
Namespace POCO
Public Class LineWithIncorrectFieldCount
#Region "Field Definitions"
    Public Property LineNumber As Integer
    Public Property LineText As String
    Public Property ExpectedFieldCount As Integer
    Public Property ActualFieldCount As Integer
#End Region
End Class
End Namespace

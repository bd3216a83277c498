' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.POCO

    ''' <summary>A string paired with a number (e.g. a line's text and its line number).</summary>
    <Serializable>
    Public Class StringIntegerContainer
        Public Sub New()
        End Sub

        Public Sub New(stringValue As String, integerValue As Integer)
            Me.StringValue = stringValue
            Me.IntegerValue = integerValue
        End Sub

        Public Property StringValue As String
        Public Property IntegerValue As Integer
    End Class

End Namespace

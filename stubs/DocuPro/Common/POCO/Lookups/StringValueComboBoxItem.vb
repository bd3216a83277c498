' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.POCO.Lookups

    ''' <summary>A combo box entry with a string value (bind with ValueMember "Value", DisplayMember "DisplayText").</summary>
    <Serializable>
    Public Class StringValueComboBoxItem
        Public Sub New()
        End Sub

        Public Sub New(value As String, displayText As String)
            Me.Value = value
            Me.DisplayText = displayText
        End Sub

        Public Property Value As String
        Public Property DisplayText As String

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

End Namespace

' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.POCO.Lookups

    ''' <summary>A combo box entry with a numeric value (bind with ValueMember "Value", DisplayMember "DisplayText").</summary>
    <Serializable>
    Public Class StandardComboBoxItem
        Public Sub New()
        End Sub

        Public Sub New(value As Integer, displayText As String)
            Me.Value = value
            Me.DisplayText = displayText
        End Sub

        Public Property Value As Integer
        Public Property DisplayText As String

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

End Namespace

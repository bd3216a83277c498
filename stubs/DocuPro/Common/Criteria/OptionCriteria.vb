' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Criteria

    ''' <summary>Names the database option to read.</summary>
    Public Class OptionCriteria
        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Property Name As String
    End Class

End Namespace

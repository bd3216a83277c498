Namespace POCO
''' <summary>
'''     Represents a document that was successfully added, along with its page numbers for reporting.
''' </summary>
Public Class AddedDocumentListing
    Public Property DocumentNumber As String
    Public Property DocumentId As Integer
    Public Property Pages As List(Of Integer)

    Public Sub New()
        ' Pages starts empty, so page numbers can be added right away.
        Pages = New List(Of Integer)()
    End Sub
End Class
End Namespace

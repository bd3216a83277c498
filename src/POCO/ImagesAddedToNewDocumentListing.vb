' A document number plus an integer list of added pages that starts empty.
Namespace POCO
    Public Class ImagesAddedToNewDocumentListing
        Property DocumentNumber As String
        Property PagesAdded As List(Of Integer) = New List(Of Integer)
    End Class
End Namespace

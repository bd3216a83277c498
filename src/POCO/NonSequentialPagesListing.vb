' Pairs a document number with the page numbers found out of sequence for it and whether the
' document was created.
Namespace POCO
Public Class NonSequentialPagesListing
#Region "Field Definitions"
    Public Property DocumentNumber As String
    Public Property NonSequentialPages As List(Of Integer)
    Public Property DocumentCreated As Boolean
#End Region 'Field Definitions
#Region "Constructor"
    Sub New()
        ' An empty list lets callers add page numbers without a null check.
        Me.NonSequentialPages = New List(Of Integer)
    End Sub
#End Region 'Constructor
End Class
End Namespace

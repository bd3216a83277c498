' Holds a document number with five integer counts, each 0 until set; the class has no logic.
Namespace POCO
    Public Class DocumentSortOrders
        Property DocumentNumber As String
        Property LegalsCount As Integer
        Property GrantorsCount As Integer
        Property GranteesCount As Integer
        Property AssessorsCount As Integer
        Property RelatedDocCount As Integer
    End Class
End Namespace

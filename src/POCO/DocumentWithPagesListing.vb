' One document with its page lists, its found-in flags and its recorded date, copyable through
' ICloneable.
Namespace POCO
    Public Class DocumentWithPagesListing
        Implements ICloneable

        Public Property DocumentNumber As String
        Public Property DocumentId As Integer?
        ''' <summary>
        ''' Pre-Migration-2.0
        ''' </summary>
        Public Property PagesOLD As List(Of Integer) = New List(Of Integer)
        Public Property Pages As List(Of Page) = New List(Of Page)
        Public Property FoundInMelriBex As Boolean
        Public Property FoundInDataFile As Boolean
        Public Property DateRecorded As DateTime

        'only needed when importing custome pages specifically when we are overwriting existing pages
        Public Property ExistingPages As List(Of Page) = New List(Of Page)

        Sub New()
            ' Starts DocumentNumber as an empty string rather than Nothing.
            DocumentNumber = String.Empty
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            ' MemberwiseClone is shallow: the clone shares the same Pages, PagesOLD and
            ' ExistingPages lists, so adding to one object's list changes the other's.
            Return Me.MemberwiseClone()
        End Function
    End Class
End Namespace

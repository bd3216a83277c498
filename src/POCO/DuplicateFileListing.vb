' A file name plus a location list that starts empty, not Nothing.
Namespace POCO
    Public Class DuplicateFileListing
        Public Property FileName As String
        Public Property LocationsFound As List(Of String) = New List(Of String)
    End Class
End Namespace

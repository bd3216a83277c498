' Holds one file's name and full path, both set by the constructor.
Namespace POCO
Public Class ImageFileException
    Public Sub New(name As String, fullPath As String)
        Me.FileName = name
        Me.FilePath = fullPath
    End Sub
    Public Property FileName As String
    Public Property FilePath As String
End Class
End Namespace

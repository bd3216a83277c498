' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Serialization
Imports DocuPro.Common.Entities

Namespace DocuPro.Services.Store

    ''' <summary>
    ''' The XML file behind one connection string, read on first use and written back after every
    ''' change. One instance per file path, shared by every service; all access goes through its
    ''' lock, so services can be used from several threads.
    ''' </summary>
    Friend NotInheritable Class StoreFile

        Private Shared ReadOnly _files As New Dictionary(Of String, StoreFile)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _filesLock As New Object()
        Private Shared ReadOnly _serializer As XmlSerializer = _CreateSerializer()

        Private ReadOnly _lock As New Object()
        Private _store As MelriBexStore

        Private Sub New(filePath As String)
            Me.FilePath = filePath
        End Sub

        Public ReadOnly Property FilePath As String

        ''' <summary>
        ''' AttachDBFilename when the connection string has one; otherwise
        ''' &lt;application folder&gt;\Database\&lt;Initial Catalog&gt;.xml.
        ''' </summary>
        Public Shared Function ResolvePath(connectionString As String) As String
            Dim builder As New SqlConnectionStringBuilder(connectionString)
            Dim filePath As String
            If Not String.IsNullOrWhiteSpace(builder.AttachDBFilename) Then
                filePath = builder.AttachDBFilename
            Else
                filePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", builder.InitialCatalog & ".xml")
            End If
            Return Path.GetFullPath(filePath)
        End Function

        Public Shared Function ForConnectionString(connectionString As String) As StoreFile
            Dim filePath = ResolvePath(connectionString)
            SyncLock _filesLock
                Dim file As StoreFile = Nothing
                If Not _files.TryGetValue(filePath, file) Then
                    file = New StoreFile(filePath)
                    _files.Add(filePath, file)
                End If
                Return file
            End SyncLock
        End Function

        ''' <summary>Runs a query on the store under the lock.</summary>
        Public Function Read(Of T)(query As Func(Of MelriBexStore, T)) As T
            SyncLock _lock
                Return query(_Loaded())
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs a change on the store under the lock and writes the file. If the change throws,
        ''' the in-memory store is dropped and read again from the file on next use, so a half-made
        ''' change never reaches the file.
        ''' </summary>
        Public Function Change(Of T)(action As Func(Of MelriBexStore, T)) As T
            SyncLock _lock
                Try
                    Dim result = action(_Loaded())
                    _Save()
                    Return result
                Catch
                    _store = Nothing
                    Throw
                End Try
            End SyncLock
        End Function

        Private Function _Loaded() As MelriBexStore
            If _store Is Nothing Then
                If File.Exists(FilePath) Then
                    Using stream = File.OpenRead(FilePath)
                        _store = CType(_serializer.Deserialize(stream), MelriBexStore)
                    End Using
                Else
                    _store = New MelriBexStore()
                End If
            End If
            Return _store
        End Function

        Private Sub _Save()
            Dim folder = Path.GetDirectoryName(FilePath)
            If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
            Dim tempPath = FilePath & ".tmp"
            Using stream = File.Create(tempPath)
                _serializer.Serialize(stream, _store)
            End Using
            If File.Exists(FilePath) Then File.Delete(FilePath)
            File.Move(tempPath, FilePath)
        End Sub

        Private Shared Function _CreateSerializer() As XmlSerializer
            ' A document's assessor numbers and document instruments are rows of their own lists.
            Dim attributeOverrides As New XmlAttributeOverrides()
            attributeOverrides.Add(GetType(DocumentEntity), NameOf(DocumentEntity.AssessorNumbers), New XmlAttributes() With {.XmlIgnore = True})
            attributeOverrides.Add(GetType(DocumentEntity), NameOf(DocumentEntity.DocumentInstruments), New XmlAttributes() With {.XmlIgnore = True})
            Return New XmlSerializer(GetType(MelriBexStore), attributeOverrides)
        End Function

    End Class

End Namespace

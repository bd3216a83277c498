''' <summary>
''' A fresh copy of the seed database for each test, reached through AttachDBFilename.
''' </summary>
Public Class TestStore
    Public ReadOnly Property Folder As String = Path.Combine(Path.GetTempPath(), "wizard-test-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Property ConnectionString As String

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim storeFile = Path.Combine(Folder, "MelriBex.xml")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "MelriBex.xml"), storeFile)
        ConnectionString = $"Data Source=127.0.0.1,14330;Initial Catalog=MelriBex;AttachDBFilename={storeFile}"
    End Sub

    ''' <summary>Writes a data file into the test folder and returns its path.</summary>
    Public Function WriteFile(name As String, ParamArray lines As String()) As String
        Dim filePath = Path.Combine(Folder, name)
        File.WriteAllLines(filePath, lines)
        Return filePath
    End Function
End Class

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

''' <summary>
''' Builds the wizard settings of a data run as the mapping page leaves them: each column mapped to
''' a field whose type and length come from the database.
''' </summary>
Public Module Mapping
    Public Function DataSettings(store As TestStore, dataFile As String, ParamArray columns As (Field As DataIntegrationWizard.Enums.DataIntegrationWizardMelriBexFields, Table As String, PropertyName As String)()) As DataIntegrationWizard.POCO.DataIntegrationWizardSettings
        Dim settings As New DataIntegrationWizard.POCO.DataIntegrationWizardSettings With {.Step1Choice = DataIntegrationWizard.Enums.DataIntegrationWizardStep1Choice.DataOnly}
        With settings.SharedSettingsPage1
            .DataFile = dataFile
            .DataFileDelimiter = ","
            .DataFileHasHeaders = True
            .DepartmentId = 1
            .DepartmentName = "Land Records"
            .InstrumentId = 1
            .InstrumentName = "Deed"
            .DefaultRecordDate = #1/2/2024#
            .OutputFileFolder = Path.Combine(store.Folder, "Reports")
        End With
        Dim utilities As New DocuPro.Services.UtilitiesService(store.ConnectionString)
        For index = 0 To columns.Length - 1
            Dim field = utilities.LoadMelriBexField(New DocuPro.Common.POCO.MelriBexField With {.Field = columns(index).Field, .TableName = columns(index).Table, .PropertyFieldName = columns(index).PropertyName, .MelriBexFieldName = columns(index).PropertyName})
            settings.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizard.POCO.DataIntegrationWizardMappedField(columns(index).PropertyName) With {.FieldIndex = index, .MappedMelriBexField = field})
        Next
        Return settings
    End Function

    ''' <summary>The text of the one report file whose name starts with the given title.</summary>
    Public Function Report(settings As DataIntegrationWizard.POCO.DataIntegrationWizardSettings, title As String) As String
        Return File.ReadAllText(Directory.GetFiles(settings.SharedSettingsPage1.OutputFileFolder, title & "*").Single())
    End Function
End Module

Imports System.ComponentModel
Imports System.IO.Compression
Imports DataIntegrationWizard.Core
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DataIntegrationWizard.Rules
Imports DocuPro.Services

''' <summary>
''' These tests call SubdivisionImporter directly, with settings built by the Mapping module, and
''' read the Word reports it writes.
''' </summary>
Public Class SubdivisionImportTests
    Private ReadOnly store As New TestStore()
    ''' <summary>
    ''' The worker is never started here; it is only passed to the importer methods, which may
    ''' report progress or check for cancellation through it.
    ''' </summary>
    Private ReadOnly worker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}

    Private Function Settings(dataFile As String) As DataIntegrationWizardSettings
        ' The tuples map file columns 0, 1 and 2 in order, with each field's type and length
        ' loaded from the database.
        Dim wizardSettings = Mapping.DataSettings(store, dataFile,
            (DataIntegrationWizardMelriBexFields.SubdivisionName, "Subdivisions", "Name"),
            (DataIntegrationWizardMelriBexFields.SubdivisionCode, "Subdivisions", "Code"),
            (DataIntegrationWizardMelriBexFields.SubdivisionDescription, "Subdivisions", "Description"))
        ' Mapping.DataSettings sets a data-only run, so the choice is switched to the subdivision
        ' import here.
        wizardSettings.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport
        Return wizardSettings
    End Function

    ''' <summary>The rules WizardHostForm's DoWork builds when a code column is mapped.</summary>
    Private Shared Function Rules() As List(Of DuplicateRule)
        ' The rule that needs both Name and Code comes before the two single-column rules.
        Return New List(Of DuplicateRule) From {
            New DuplicateRule("Name and Code Match", New List(Of String) From {"Name", "Code"}),
            New DuplicateRule("Name Matches", New List(Of String) From {"Name"}),
            New DuplicateRule("Code Matches", New List(Of String) From {"Code"})}
    End Function

    ''' <summary>The records provider of WizardHostForm: the subdivisions in the database.</summary>
    Private Function ExistingSubdivisions() As List(Of Dictionary(Of String, Object))
        ' Each existing subdivision becomes a dictionary keyed by column name, ignoring case, so
        ' rules can look up "Name" or "Code" whatever the case.
        Return New LegalsService(store.ConnectionString).GetAllSubdivisionEntities().Select(Function(s) New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"Name", s.Name}, {"Code", s.Code}}).ToList()
    End Function

    Private Shared Function DocxText(folder As String, prefix As String) As String
        ' Single requires exactly one report of the given kind in the folder, so each test writes
        ' to a fresh output folder.
        Using archive = ZipFile.OpenRead(Directory.GetFiles(folder, prefix & "_Subdivision_*.docx").Single())
            Using reader As New StreamReader(archive.GetEntry("word/document.xml").Open())
                ' Each XML tag becomes a space, so phrases are searched in plain text. A phrase
                ' split across several Word text runs would gain extra spaces and would not match
                ' as written.
                Return Text.RegularExpressions.Regex.Replace(reader.ReadToEnd(), "<[^>]+>", " ")
            End Using
        End Using
    End Function

    <Fact>
    Public Sub Analyze_ReportsDuplicateMissingAndOverlongValuesInTheDocx()
        Dim wizardSettings = Settings(store.WriteFile("subs.csv",
            "Name,Code,Description,Unused",
            "Maple Ridge,MR,Lots by the river,a",
            "Maple Ridge,MR2,Second listing,b",
            ",NN,No name here,c",
            "Pine View,PV," & New String("x"c, 300) & ",d"))
        ' A mapping loaded from a file gives an unmapped column an empty field (Field 0).
        wizardSettings.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField("Unused") With {.FieldIndex = 3, .MappedMelriBexField = New DocuPro.Common.POCO.MelriBexField()})
        ' The Call keyword lets the method be called on a new instance in a single statement. Name
        ' is the only required column.
        Call New SubdivisionImporter().AnalyzeImportFile(wizardSettings.SharedSettingsPage1.DataFile, wizardSettings.SharedSettingsPage1.OutputFileFolder, "Subdivisions", "Subdivision", store.ConnectionString, wizardSettings, New List(Of String) From {"Name"}, Rules(), worker)

        Dim text = DocxText(wizardSettings.SharedSettingsPage1.OutputFileFolder, "Analyze")
        Assert.Contains("Duplicate found with line 2", text)
        Assert.Contains("Required field 'Name' is missing", text)
        Assert.Contains("exceeds maximum length", text)
    End Sub

    <Fact>
    Public Sub ValidateAndImport_AddOnlyNewValidSubdivisions()
        ' "Oak Hills" must already be in the seed database, since the import below must leave
        ' exactly one of it.
        Dim wizardSettings = Settings(store.WriteFile("subs.tsv",
            "Name" & vbTab & "Code" & vbTab & "Description",
            "Oak Hills" & vbTab & "OAK" & vbTab & "Already there",
            "Cedar Point" & vbTab & "CP" & vbTab & "New one"))
        ' The delimiter is stored as the text "vbTab", not as a tab character, replacing the comma
        ' that Mapping.DataSettings sets.
        wizardSettings.SharedSettingsPage1.DataFileDelimiter = "vbTab"
        Dim importer As New SubdivisionImporter()
        importer.ValidateImportFile(wizardSettings.SharedSettingsPage1.DataFile, wizardSettings.SharedSettingsPage1.OutputFileFolder, "Subdivisions", "Subdivision", store.ConnectionString, wizardSettings, New List(Of String) From {"Name"}, Rules(), AddressOf ExistingSubdivisions, worker)
        ' Validation only reports, so "Cedar Point" must still be absent from the database
        ' afterwards.
        Assert.Null(New LegalsService(store.ConnectionString).GetSubdivisionId("Cedar Point", False))
        Assert.Contains("Oak Hills", DocxText(wizardSettings.SharedSettingsPage1.OutputFileFolder, "Validate"))

        ' The same importer instance and settings run the import after validation.
        importer.ImportFile(wizardSettings.SharedSettingsPage1.DataFile, wizardSettings.SharedSettingsPage1.OutputFileFolder, "Subdivisions", "Subdivision", store.ConnectionString, wizardSettings, New List(Of String) From {"Name"}, Rules(), AddressOf ExistingSubdivisions, True, worker)
        Dim legals As New LegalsService(store.ConnectionString)
        ' A case-insensitive count of 1 shows the existing "Oak Hills" was not added again.
        Assert.Equal(1, legals.GetAllSubdivisionEntities().Where(Function(s) s.Name.Equals("Oak Hills", StringComparison.OrdinalIgnoreCase)).Count())
        ' The exact match on "CEDAR POINT" requires the import to store the name in upper case,
        ' with its code kept as given.
        Assert.Equal("CP", legals.GetAllSubdivisionEntities().Single(Function(s) s.Name = "CEDAR POINT").Code)
        Assert.NotEmpty(Directory.GetFiles(wizardSettings.SharedSettingsPage1.OutputFileFolder, "Import_Subdivision_*.docx"))
    End Sub

End Class

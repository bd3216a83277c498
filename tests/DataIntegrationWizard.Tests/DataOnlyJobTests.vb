Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DocuPro.Services

''' <summary>
''' Each test writes a CSV into its own store, runs one wizard results class over it line by line,
''' then checks two things: the report text that Mapping.Report reads back from the settings, and
''' the documents left in the store as seen through DocumentService.
''' </summary>
Public Class DataOnlyJobTests
    ''' <summary>
    ''' xUnit creates a new instance of the class for each Fact, so each test starts with its own
    ''' TestStore and folder.
    ''' </summary>
    Private ReadOnly store As New TestStore()

    ''' <summary>
    ''' The tuples follow the column order of the files below: Number, Instrument, Recorded,
    ''' Grantor, Grantee, Lot. Grantor and Grantee both map to Parties.PartyName.
    ''' </summary>
    Private Function Settings(dataFile As String) As DataIntegrationWizardSettings
        ' Assigning to the function name sets its return value, so the Add below changes the same
        ' settings object that is returned. FieldIndex 6 is the seventh position, one past the six
        ' columns these files have.
        Settings = Mapping.DataSettings(store, dataFile,
            (DataIntegrationWizardMelriBexFields.DocNumber, "Documents", "DocumentNumber"),
            (DataIntegrationWizardMelriBexFields.InstrumentName, "Instruments", "Name"),
            (DataIntegrationWizardMelriBexFields.RecordDate, "Documents", "DateRecorded"),
            (DataIntegrationWizardMelriBexFields.Grantor, "Parties", "PartyName"),
            (DataIntegrationWizardMelriBexFields.Grantee, "Parties", "PartyName"),
            (DataIntegrationWizardMelriBexFields.Lot, "Legals", "Lot"))
        ' A column left unmapped on the mapping page.
        Settings.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField("Comment") With {.FieldIndex = 6})
    End Function

    ''' <summary>Feeds the data file to the results class as WizardHostForm._AnalyzeDataFile does.</summary>
    <Fact>
    Public Sub AnalyzeData_ReportsMissingNumbersBadDatesDuplicatesAndFieldCounts()
        ' The second D100 line differs from the first only by a trailing space after the lot. The
        ' test expects one duplicated line. The blank-number line, the "not a date" line and the
        ' three-field D102 line supply the other findings asserted below.
        Dim dataFile = store.WriteFile("analyze.csv",
            "Number,Instrument,Recorded,Grantor,Grantee,Lot",
            "D100,Deed,01/05/2024,SMITH JOHN,DOE JANE,1",
            "D100,Deed,01/05/2024,SMITH JOHN,DOE JANE,1 ",
            ",Deed,01/05/2024,SMITH JOHN,DOE JANE,2",
            "D101,Deed,not a date,BROWN ANN,GREEN TOM,3",
            "D102,Deed,01/05/2024")
        ' The analysis pass reuses the data settings, then clears the default record date as the
        ' analysis page does.
        Dim wizardSettings = Settings(dataFile)
        ' The analysis page leaves the record date and instrument unset.
        wizardSettings.SharedSettingsPage1.DefaultRecordDate = Nothing
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.Analysis
        Dim results As New AnalyzeDataResults(store.ConnectionString, wizardSettings)
        Dim lineNumber = 1
        For Each line In File.ReadLines(dataFile)
            If lineNumber = 1 Then results.ExpectedFieldCount = line.Split(","c).Length Else results.AnalyzeDataFileLine(line, lineNumber)
            lineNumber += 1
        Next
        ' After the loop, lineNumber is one past the last line, so 7 - 1 = 6 lines are counted,
        ' header included.
        results.LinesInFile = lineNumber - 1
        results.ReportAnalyzeDataResults(New DataIntegrationWizardArgs With {.BaseTitle = "Data Only", .SecondaryTitle = "Analyze"}, Now, Now)

        Dim summary = Mapping.Report(wizardSettings, "Analyze Data - Summary")
        Assert.Contains("Number of lines without Document Numbers: 1", summary)
        Assert.Contains("Number of lines duplicated: 1", summary)
        Dim critical = Mapping.Report(wizardSettings, "Analyze Data - Critical Issues")
        Assert.Contains("not a date", critical)
        Assert.Contains("D102", critical)
        ' Analysis only reports. D100 must still be absent from the store afterwards.
        Assert.Null(New DocumentService(store.ConnectionString).GetDocument("D100", 1))
    End Sub

    ''' <summary>
    ''' D200 appears twice with different grantors and lots, one line has no number, and D201 uses a
    ''' different instrument and date. Several tests below share these lines.
    ''' </summary>
    Private Function CreateFile() As String
        Return store.WriteFile("create.csv",
            "Number,Instrument,Recorded,Grantor,Grantee,Lot",
            "D200,Deed,01/05/2024,SMITH JOHN,DOE JANE,1",
            "D200,Deed,01/05/2024,SMITH MARY,,2",
            ",Deed,01/05/2024,NO NUMBER,,4",
            "D201,Mortgage,02/06/2024,BROWN ANN,FIRST BANK,3")
    End Function

    ''' <summary>Feeds the lines to the results class as WizardHostForm._ValidateDataFile does.</summary>
    Private Function Validate(wizardSettings As DataIntegrationWizardSettings) As ValidateDataResults
        Dim results As New ValidateDataResults(store.ConnectionString, wizardSettings)
        Dim lineNumber = 1
        For Each line In File.ReadLines(wizardSettings.SharedSettingsPage1.DataFile)
            ' The header line is counted but never validated.
            If lineNumber > 1 Then
                If wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then results.ValidateDataFileLineForCreate(line, lineNumber) Else results.ValidateDataFileLineForUpdate(line, lineNumber)
            End If
            lineNumber += 1
        Next
        results.LinesInFile = lineNumber - 1
        Dim args As New DataIntegrationWizardArgs With {.BaseTitle = "Data Only", .SecondaryTitle = "Validate", .IsValidating = True}
        If wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then results.ReportValidateDataResultsForCreate(args, Now, Now) Else results.ReportValidateDataResultsForUpdate(args, Now, Now)
        ' Dispose follows the report, and the disposed results object is what the caller receives.
        results.Dispose()
        Return results
    End Function

    ''' <summary>Feeds the lines to the results class as WizardHostForm._ProcessDataFile does.</summary>
    Private Function Process(wizardSettings As DataIntegrationWizardSettings) As ProcessDataResults
        Dim results As New ProcessDataResults(store.ConnectionString, wizardSettings)
        Dim lines = File.ReadAllLines(wizardSettings.SharedSettingsPage1.DataFile)
        ' Lines run from 2 to the end. lines(lineNumber - 1) turns the 1-based number into an
        ' array index, and the third argument is True only for the final line; for a five-line
        ' file, only at lineNumber 5.
        For lineNumber = 2 To lines.Length
            If wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                results.ProcessDataFileLineForCreate(lines(lineNumber - 1), lineNumber, lineNumber = lines.Length)
            Else
                results.ProcessDataFileLineForUpdate(lines(lineNumber - 1), lineNumber, lineNumber = lines.Length)
            End If
        Next
        ' LinesInFile is the whole file length, header included, as in Validate.
        results.LinesInFile = lines.Length
        Dim args As New DataIntegrationWizardArgs With {.BaseTitle = "Data Only", .SecondaryTitle = "Process"}
        If wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then results.ReportProcessDataResultsForCreate(args, Now, Now) Else results.ReportProcessDataResultsForUpdate(args, Now, Now)
        results.Dispose()
        Return results
    End Function

    <Fact>
    Public Sub ValidateCreateNew_ReportsTheDocumentsToAddAndWritesNothing()
        Dim wizardSettings = Settings(CreateFile())
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        Validate(wizardSettings)

        ' The assertion only needs "2" somewhere in the summary. The second assertion checks that
        ' validation wrote no D200 to the store.
        Assert.Contains("2", Mapping.Report(wizardSettings, "Validate Data - Summary"))
        Assert.False(New DocumentService(store.ConnectionString).DoesDocumentExist("D200", 1))
    End Sub

    <Fact>
    Public Sub ProcessCreateNew_SavesEachDocumentWithItsPartiesAndLegals()
        Dim wizardSettings = Settings(CreateFile())
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        wizardSettings.SharedSettingsPage1.Notes = "LOADED BY WIZARD"
        Process(wizardSettings)

        Dim documents As New DocumentService(store.ConnectionString)
        Dim d200 = documents.GetDocument("D200", 1)
        ' The VB literal #1/5/2024# is January 5, so "01/05/2024" is expected to be read month
        ' first. Notes from the first settings page land on the saved document.
        Assert.Equal(#1/5/2024#, d200.DateRecorded.Value.Date)
        Assert.Equal("LOADED BY WIZARD", d200.Notes)
        Assert.True(documents.DoesDocumentExist("D201", 1))
        Assert.NotEmpty(Mapping.Report(wizardSettings, "Process Data - Summary"))
    End Sub

    <Fact>
    Public Sub ProcessCreateNew_SavesALineWhoseDocumentWasSavedBeforeAnotherStarted()
        Dim wizardSettings = Settings(store.WriteFile("repeat.csv",
            "Number,Instrument,Recorded,Grantor,Grantee,Lot",
            "D500,Deed,01/05/2024,FIRST SELLER,,1",
            "D501,Deed,01/05/2024,OTHER SELLER,,2",
            "D500,Deed,01/05/2024,LATE SELLER,,3",
            "D502,Deed,01/05/2024,LAST SELLER,,4"))
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        Validate(wizardSettings)
        Process(wizardSettings)

        Dim storeText = File.ReadAllText(Path.Combine(store.Folder, "MelriBex.xml"))
        Assert.Contains("LATE SELLER", storeText)
        ' Splitting on a text that occurs exactly once yields 2 parts, so FIRST SELLER must appear
        ' in the store file once, not twice.
        Assert.Equal(2, storeText.Split({"FIRST SELLER"}, StringSplitOptions.None).Length)
    End Sub

    <Fact>
    Public Sub ProcessCreateNew_KeepsEachAssessorNumberOfADocumentOnce()
        ' Both lines are D600 with different assessor numbers. Both the results' single document
        ' and the stored one must hold A-1 then A-2, each once.
        Dim wizardSettings = Mapping.DataSettings(store, store.WriteFile("assessor.csv", "Number,Recorded,Assessor", "D600,01/05/2024,A-1", "D600,01/05/2024,A-2"),
            (DataIntegrationWizardMelriBexFields.DocNumber, "Documents", "DocumentNumber"),
            (DataIntegrationWizardMelriBexFields.RecordDate, "Documents", "DateRecorded"),
            (DataIntegrationWizardMelriBexFields.AssessorNumber, "AssessorNumbers", "AssessorNumber"))
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        Dim results = Process(wizardSettings)

        Assert.Equal({"A-1", "A-2"}, results.Documents.Single().AssessorNumbers)
        Assert.Equal({"A-1", "A-2"}, New DocumentService(store.ConnectionString).GetDocument("D600", 1).AssessorNumbers.Select(Function(a) a.AssessorNumber1))
    End Sub

    <Fact>
    Public Sub ValidateCreateNew_ReportsLinesWithoutNumbersAndUnknownInstruments()
        ' One line has no document number and one names an instrument that Settings does not map.
        ' With SkipDocumentAndLog, both must appear under critical issues.
        Dim wizardSettings = Settings(store.WriteFile("faults.csv",
            "Number,Instrument,Recorded,Grantor,Grantee,Lot",
            ",Deed,01/05/2024,SMITH JOHN,DOE JANE,1",
            "D301,Quitclaim,02/06/2024,BROWN ANN,FIRST BANK,3"))
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        wizardSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog
        Validate(wizardSettings)

        Dim critical = Mapping.Report(wizardSettings, "Validate Data - Critical Issues")
        Assert.Contains(",Deed,01/05/2024,SMITH JOHN", critical)
        ' ToUpper lets the instrument match whatever case the report uses.
        Assert.Contains("QUITCLAIM", critical.ToUpper())
    End Sub

    <Fact>
    Public Sub ValidateCreateNew_ListsEachUnknownInstrumentOfAFirstColumn()
        ' Here the instrument is the first column. With UseDefaultAndLog, each unknown instrument
        ' must be listed under non-critical issues rather than critical ones.
        Dim wizardSettings = Mapping.DataSettings(store, store.WriteFile("first.csv",
                "Instrument,Number",
                "Easement,D600",
                "Right Of Way,D601"),
            (DataIntegrationWizardMelriBexFields.InstrumentName, "Instruments", "Name"),
            (DataIntegrationWizardMelriBexFields.DocNumber, "Documents", "DocumentNumber"))
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        wizardSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog
        Validate(wizardSettings)

        Dim nonCritical = Mapping.Report(wizardSettings, "Validate Data - Non Critical").ToUpper()
        Assert.Contains("INSTRUMENT NAME: EASEMENT", nonCritical)
        Assert.Contains("INSTRUMENT NAME: RIGHT OF WAY", nonCritical)
    End Sub

    <Fact>
    Public Sub ProcessUpdateIndexing_ReplacesTheChildRecordsOfExistingDocumentsOnly()
        ' CreateFile is processed first, so D200 exists with the SMITH MARY party from its second
        ' line.
        Dim wizardSettings = Settings(CreateFile())
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        Process(wizardSettings)

        wizardSettings = Settings(store.WriteFile("update.csv",
            "Number,Instrument,Recorded,Grantor,Grantee,Lot",
            "D200,Deed,01/05/2024,SMITH JOHN,NEW OWNER,9",
            "D999,Deed,01/05/2024,NOBODY,NOBODY,1"))
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting
        ' With RemoveChildRecords, the update must replace D200's parties and legals. SMITH MARY
        ' disappears, NEW OWNER appears, and D999, not in the store, is not created.
        wizardSettings.SharedSettingsPage1.RemoveChildRecords = True
        Process(wizardSettings)

        Dim documents As New DocumentService(store.ConnectionString)
        Assert.False(documents.DoesDocumentExist("D999", 1))
        Dim storeText = File.ReadAllText(Path.Combine(store.Folder, "MelriBex.xml"))
        Assert.Contains("NEW OWNER", storeText)
        Assert.DoesNotContain("SMITH MARY", storeText)
    End Sub

    <Fact>
    Public Sub PermanentlyDelete_DeletesTheNamedDocumentsButNotWhileValidating()
        Dim wizardSettings = Settings(CreateFile())
        wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        Process(wizardSettings)
        Dim deleteFile = store.WriteFile("delete.csv", "Number", "D200", "D404")
        Dim deleteSettings = Mapping.DataSettings(store, deleteFile, (DataIntegrationWizardMelriBexFields.DocNumber, "Documents", "DocumentNumber"))
        deleteSettings.Step2Choice = DataIntegrationWizardStep2Choice.PermanentlyDelete
        Dim documents As New DocumentService(store.ConnectionString)

        ' The validating pass runs first so that D200 still exists when it is checked. Only the
        ' second pass deletes it, which is why DoesDocumentExist equals validating. D404 is
        ' reported as not found in both passes.
        For Each validating In {True, False}
            ' As WizardHostForm._ProcessDeleteFromFile: the header is passed over.
            Dim deleting As New DeleteDataResults(store.ConnectionString, deleteSettings) With {.IsValidating = validating}
            Dim lines = File.ReadAllLines(deleteFile)
            For lineNumber = 2 To lines.Length
                deleting.ProcessDataFileLine(lines(lineNumber - 1), lineNumber, lineNumber = lines.Length)
            Next
            deleting.LinesInFile = lines.Length
            deleting.ReportDeleteDataResults(New DataIntegrationWizardArgs With {.IsValidating = validating}, Now, Now)
            Assert.Equal(validating, documents.DoesDocumentExist("D200", 1))
            Assert.Equal("D404", deleting.DocumentsNotFound.Single().StringValue)
        Next
        ' D201 was not named in the delete file and must survive. The summary read after the loop
        ' reports the one deletion from the non-validating pass.
        Assert.True(documents.DoesDocumentExist("D201", 1))
        Assert.Contains("Documents deleted: 1", Mapping.Report(deleteSettings, "Delete Data - Summary"))
    End Sub

End Class

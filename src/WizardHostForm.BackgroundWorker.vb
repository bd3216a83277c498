' Runs the wizard's long work on a BackgroundWorker and reports its progress back to the form. The
' DoWork handler reads the persisted step 1 and step 2 choices and sends the run to data-file
' routines, recursive image-folder walks or a subdivision importer. Most branches get a
' DataIntegrationWizardArgs filled from the form's titles, connection text and validation flag.
' The image walks share the _fileCounter field with ReportProgress and ProgressChanged, so each
' caller resets it to 1 and sets StartTime before a walk, then records EndTime and writes results
' only if no cancellation is pending. Any exception is logged, both worker handlers are detached,
' and the exception is handed back as the worker's result.
Option Explicit On ' The Visual Basic Option Explicit statement forces you to declare all variables before you use them. Option Explicit On (the default and preferred choice) produces compiler errors when you attempt to use undeclared variables.
Option Infer On ' (the default setting) allows the compiler to use type inference to determine the type of a local variable based on the value used to initialize the variable.
Option Strict On ' (not the default) enforces type safety.

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports NameParser
Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports DataIntegrationWizard.Core
Imports DataIntegrationWizard.Models.Import
Imports DataIntegrationWizard.Rules

Partial Public Class WizardHostForm
    Inherits System.Windows.Forms.Form

#Region " Member Variables "

    ' For use in dependency injection by other apps
#End Region

#Region " Controls "

#End Region

#Region " Background Worker Events "

    ''' <summary>
    ''' Executes upon the IntegrationWorker.DoWork() function call.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub IntegrationWorker_DoWork(sender As Object,
                                         e As DoWorkEventArgs)

        ' Every branch below runs inside this Try, so a failure anywhere (a missing folder, a
        ' database error, an importer exception) ends the whole run in the Catch at the bottom
        ' rather than propagating out of DoWork.
        Try

            ' Processing requires that a user have selected a destination directory and a database.
            'NOTE: Whether or not we are validating does not matter here as both actions require
            'that those params have been set
            Select Case PersistedData.Step1Choice
                ' Data-only runs and data runs with mapped images take the same path; both are
                ' driven entirely by the data file.
                Case DataIntegrationWizardStep1Choice.DataOnly, DataIntegrationWizardStep1Choice.DataFileWithMappedImages

                    ' When the data file does not exist, no routine runs and no event log entry is
                    ' written; the handler simply returns with no result set.
                    If File.Exists(PersistedData.SharedSettingsPage1.DataFile) Then

                        ' A fresh args object is built for each run from the form's current
                        ' titles, connection text and IsValidating, so the called routine sees the
                        ' settings in effect when the worker started.
                        Dim integrationWizardArgs As New DataIntegrationWizardArgs
                        integrationWizardArgs.BaseTitle = BaseTitle
                        integrationWizardArgs.SecondaryTitle = SecondaryTitle
                        integrationWizardArgs.ConnectionText = ConnectionText
                        integrationWizardArgs.IsValidating = IsValidating

                        ' The step 2 choice picks the operation; a choice not listed here runs
                        ' nothing and logs nothing.
                        Select Case PersistedData.Step2Choice
                            Case DataIntegrationWizardStep2Choice.CreateNew
                                If IsValidating Then
                                    ' Validation and processing get the same args object; the
                                    ' IsValidating flag travels inside it as well as choosing
                                    ' which routine is called.
                                    _ValidateDataFile(integrationWizardArgs)

                                    _WriteEventLog("Completed Data Only Validation: Create New",
                                                   EventLogEntryType.Information)

                                Else
                                    _ProcessDataFile(integrationWizardArgs)

                                    _WriteEventLog("Completed Data Only: Create New",
                                                   EventLogEntryType.Information)
                                End If

                            Case DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting
                                If IsValidating Then
                                    _ValidateDataFile(integrationWizardArgs)

                                    _WriteEventLog("Completed Data Only Validation: Updating Existing Documents",
                                                   EventLogEntryType.Information)
                                Else

                                    ' Updating existing documents calls the same data-file routine
                                    ' as creating new ones; only the step 2 choice stored in
                                    ' PersistedData tells the two apart.
                                    _ProcessDataFile(integrationWizardArgs)


                                    _WriteEventLog("Completed Data Only: Updating Existing Documents",
                                                   EventLogEntryType.Information)
                                End If
                            Case DataIntegrationWizardStep2Choice.AttachToExistingDocuments
                                If IsValidating Then
                                    _WriteEventLog("Completed Data Only Validation: Attach To Existing",
                                                   EventLogEntryType.Information)

                                Else
                                    _WriteEventLog("Completed Data Only: Attach To Existing",
                                                   EventLogEntryType.Information)
                                End If
                            Case DataIntegrationWizardStep2Choice.PermanentlyDelete
                                ' The delete routine is called in both modes; only the log text
                                ' here depends on IsValidating, while the flag also reaches the
                                ' routine through the args.
                                _ProcessDeleteFromFile(integrationWizardArgs)
                                If IsValidating Then
                                    _WriteEventLog("Completed Data Only Validation: Permanently Delete",
                                                EventLogEntryType.Information)

                                Else
                                    _WriteEventLog("Completed Data Only: Permanently Delete",
                                               EventLogEntryType.Information)

                                End If
                            Case DataIntegrationWizardStep2Choice.Analysis
                                ' Analysis runs the same call whether or not IsValidating is set.
                                _AnalyzeDataFile(integrationWizardArgs)

                                _WriteEventLog("Completed Data Only: Data Analysis",
                                               EventLogEntryType.Information)
                        End Select
                    End If

                ' Images with data also requires the data file to exist before any step 2 branch
                ' runs.
                Case DataIntegrationWizardStep1Choice.ImagesAndData

                    If File.Exists(PersistedData.SharedSettingsPage1.DataFile) Then

                        Dim integrationWizardArgs As New DataIntegrationWizardArgs
                        integrationWizardArgs.BaseTitle = BaseTitle
                        integrationWizardArgs.SecondaryTitle = SecondaryTitle
                        integrationWizardArgs.ConnectionText = ConnectionText
                        integrationWizardArgs.IsValidating = IsValidating


                        Select Case PersistedData.Step2Choice
                            Case DataIntegrationWizardStep2Choice.CreateNew
                                If IsValidating Then
                                    _WriteEventLog("Completed Data & Images: Create Documents Validation",
                                                   EventLogEntryType.Information)

                                Else
                                    _WriteEventLog("Completed Data & Images: Create Documents Processing",
                                                   EventLogEntryType.Information)
                                End If
                            Case DataIntegrationWizardStep2Choice.AttachToExistingDocuments
                                If IsValidating Then
                                    _WriteEventLog("Completed Data & Images Validation: Attach To Existing",
                                               EventLogEntryType.Information)

                                Else
                                    _WriteEventLog("Completed Data & Images: Attach To Existing",
                                               EventLogEntryType.Information)
                                End If
                            Case DataIntegrationWizardStep2Choice.Analysis

                                _WriteEventLog("Completed Data & Images: Data Analysis",
                                               EventLogEntryType.Information)
                        End Select
                    End If

                ' Images-only runs do not check the data file; they walk
                ' PersistedData.SharedSettingsPage1.ImagesFolder instead.
                Case DataIntegrationWizardStep1Choice.ImagesOnly
                    'NOTE: Whether or not we are validating does not matter here as both actions require
                    'that those params have been set

                    Dim integrationWizardArgs As New DataIntegrationWizardArgs
                    integrationWizardArgs.BaseTitle = BaseTitle
                    integrationWizardArgs.SecondaryTitle = SecondaryTitle
                    integrationWizardArgs.ConnectionText = ConnectionText
                    integrationWizardArgs.IsValidating = IsValidating

                    Select Case PersistedData.Step2Choice
                        Case DataIntegrationWizardStep2Choice.CreateNew
                            If IsValidating Then

                                ' StartTime is set before the results object is built because the
                                ' constructor receives it; EndTime is stamped after the walk and
                                ' passed to the writer.
                                StartTime = Now

                                ' The results object collects per-file outcomes during the
                                ' recursive walk and is given the selected database's connection
                                ' string up front.
                                Dim results As New ValidateImageResults(PersistedData,
                                                                        StartTime,
                                                                        DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)

                                ' The counter starts at 1 and each file adds one, so after N files
                                ' it holds N + 1, and the values sent to ReportProgress run from 2
                                ' to N + 1.
                                _fileCounter = 1
                                _ValidateImages(PersistedData.SharedSettingsPage1.ImagesFolder,
                                                results)

                                EndTime = Now

                                ' If the user cancelled, the walk stopped early; the results file
                                ' is not written and Explorer is not opened, but the event log
                                ' entry below is still written.
                                If _integrationWorker.CancellationPending = False Then

                                    results.WriteResults(EndTime,
                                                     integrationWizardArgs)


                                    ' Opens the output folder so the user can see the results file
                                    ' just written.
                                    Process.Start("explorer.exe",
                                              PersistedData.SharedSettingsPage1.OutputFileFolder)

                                End If

                                _WriteEventLog("Completed Images Only: Attach to Existing Documents Validation",
                                               EventLogEntryType.Information)

                            Else

                                StartTime = Now

                                ' Processing uses ProcessImageResults, which also receives the
                                ' connection string, so each file can be handled against the
                                ' selected database.
                                Dim results As New ProcessImageResults(PersistedData,
                                                                       StartTime,
                                                                       DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)

                                _fileCounter = 1
                                _ProcessImages(PersistedData.SharedSettingsPage1.ImagesFolder,
                                           results)

                                EndTime = Now

                                If _integrationWorker.CancellationPending = False Then

                                    ' For new documents the add-new report is written; the attach
                                    ' branch below runs the same walk but writes the
                                    ' attach-to-existing report.
                                    results.WriteAddNewDocumentsResults(EndTime,
                                                                    integrationWizardArgs)

                                    Process.Start("explorer.exe",
                                             PersistedData.SharedSettingsPage1.OutputFileFolder)

                                End If

                                _WriteEventLog("Completed Images Only: Attach to Existing Documents Validation",
                                               EventLogEntryType.Information)
                            End If

                        Case DataIntegrationWizardStep2Choice.AttachToExistingDocuments
                            If IsValidating Then

                                StartTime = Now

                                Dim results As New ValidateImageResults(PersistedData,
                                                                        StartTime,
                                                                        DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)

                                _fileCounter = 1
                                ' Same walk as the create-new validation; the step 2 choice stored
                                ' in PersistedData is the only difference the results object can
                                ' see.
                                _ValidateImages(PersistedData.SharedSettingsPage1.ImagesFolder,
                                                results)

                                EndTime = Now

                                If _integrationWorker.CancellationPending = False Then

                                    results.WriteResults(EndTime,
                                                     integrationWizardArgs)


                                    Process.Start("explorer.exe",
                                              PersistedData.SharedSettingsPage1.OutputFileFolder)

                                End If

                                _WriteEventLog("Completed Images Only: Attach to Existing Documents Validation",
                                               EventLogEntryType.Information)

                            Else

                                StartTime = Now

                                Dim results As New ProcessImageResults(PersistedData,
                                                                       StartTime,
                                                                       DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)

                                _fileCounter = 1
                                _ProcessImages(PersistedData.SharedSettingsPage1.ImagesFolder,
                                           results)

                                EndTime = Now

                                If _integrationWorker.CancellationPending = False Then

                                    ' This is the only difference from the create-new processing
                                    ' branch: a different report writer on the same results
                                    ' object.
                                    results.WriteAttachToExistingResults(EndTime,
                                                                    integrationWizardArgs)

                                    Process.Start("explorer.exe",
                                             PersistedData.SharedSettingsPage1.OutputFileFolder)

                                End If

                                _WriteEventLog("Completed Images Only: Attach to Existing Documents Validation",
                                               EventLogEntryType.Information)
                            End If

                        Case DataIntegrationWizardStep2Choice.RemoveExistingImagesAndReplaceWithNewImages

                            If IsValidating Then

                                _WriteEventLog("Completed Images Only: REMOVE Existing Images & Replace with Provided Images Validation",
                                               EventLogEntryType.Information)


                            Else
                                _WriteEventLog("Completed Images Only: Attach to Existing Documents Validation",
                                               EventLogEntryType.Information)
                            End If


                        ' Analysis ignores IsValidating and gives its results object no connection
                        ' string, only the persisted settings and start time.
                        Case DataIntegrationWizardStep2Choice.Analysis

                            StartTime = Now

                            Dim results As New AnalyzeImagesResults(PersistedData,
                                                                     StartTime)

                            _fileCounter = 1
                            ' The analysis walk shares the counter and cancellation checks with
                            ' the validate and process walks.
                            _AnalyzeImages(PersistedData.SharedSettingsPage1.ImagesFolder,
                                           results)

                            EndTime = Now

                            If _integrationWorker.CancellationPending = False Then

                                results.WriteResults(EndTime,
                                                     integrationWizardArgs)

                                Process.Start("explorer.exe",
                                              PersistedData.SharedSettingsPage1.OutputFileFolder)
                            End If
                            _WriteEventLog("Completed Images Only Image Analysis",
                                           EventLogEntryType.Information)
                    End Select


                ' All of these import kinds need the data file, and each gets a readable label
                ' used in the log text below.
                Case DataIntegrationWizardStep1Choice.InstrumentImport, DataIntegrationWizardStep1Choice.CitiesImport, DataIntegrationWizardStep1Choice.SubdivisionsImport, DataIntegrationWizardStep1Choice.TRSImport, DataIntegrationWizardStep1Choice.CustomerImport, DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments
                    If File.Exists(PersistedData.SharedSettingsPage1.DataFile) Then

                        Dim integrationWizardArgs As New DataIntegrationWizardArgs
                        ' importType stays empty only if Step1Choice matches none of the cases
                        ' below, which cannot happen inside this Case list.
                        Dim importType = String.Empty

                        Select Case PersistedData.Step1Choice
                            Case DataIntegrationWizardStep1Choice.InstrumentImport
                                importType = "Instrument"
                            Case DataIntegrationWizardStep1Choice.CitiesImport
                                importType = "Cities"
                            Case DataIntegrationWizardStep1Choice.SubdivisionsImport
                                importType = "Subdivisions"
                            Case DataIntegrationWizardStep1Choice.TRSImport
                                importType = "TRS Records"
                            Case DataIntegrationWizardStep1Choice.CustomerImport
                                importType = "Customers"
                            Case DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments
                                importType = "Receipts"
                        End Select
                        integrationWizardArgs.BaseTitle = BaseTitle
                        integrationWizardArgs.SecondaryTitle = SecondaryTitle
                        integrationWizardArgs.ConnectionText = ConnectionText
                        integrationWizardArgs.IsValidating = IsValidating
                        ' Visual Basic Case blocks do not fall through, so the empty cases for
                        ' instrument, cities, TRS and customer imports run nothing in this Select;
                        ' only subdivisions and receipts have work here.
                        Select Case PersistedData.Step1Choice
                            Case DataIntegrationWizardStep1Choice.InstrumentImport
                            Case DataIntegrationWizardStep1Choice.CitiesImport
                            Case DataIntegrationWizardStep1Choice.SubdivisionsImport
                                'Remember that the name field is required for importing Subdivisions so we just need to make sure its mapped.
                                Dim nameField = PersistedData.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) (item.MappedMelriBexField IsNot Nothing) AndAlso item.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.SubdivisionName)

                                'Legal lot and block names are not required and work best as a tuple. Wee need to check if they are mapped in the event the user wants to import those as well.
                                Dim lotField = PersistedData.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) (item.MappedMelriBexField IsNot Nothing) AndAlso item.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.SubdivisionCode)


                                ' The lookups above use SingleOrDefault, so they give Nothing when
                                ' no mapped field targets that field and throw when more than one
                                ' does, which sends the run to the Catch.
                                If nameField Is Nothing Then
                                    ' DoWork runs off the UI thread, so the message box is
                                    ' marshalled with Invoke; Invoke waits until the user closes
                                    ' it, and then the branch ends without importing or opening
                                    ' Explorer.
                                    Me.Invoke(New MethodInvoker(Sub() MessageBox.Show(Me, "Subdivision Name must be mapped in order to process the Subdivision Import file. Please go back and map the name field before processing.", event_source, MessageBoxButtons.OK, MessageBoxIcon.Error)))
                                Else

                                    ' Only the name column's file field name is passed as a mapped
                                    ' field, even when the code field is also mapped.
                                    Dim mappedFields As New List(Of String) From {nameField.FileFieldName}

                                    ' Import Goes here
                                    Dim importer = New SubdivisionImporter
                                    Dim duplicateRules As List(Of DuplicateRule)

                                    ' With a code field mapped, three rules are built in this
                                    ' order: name plus code, name alone, code alone. For example,
                                    ' name mapped to "SubName" and code to "SubCode" gives rules
                                    ' over {SubName, SubCode}, {SubName} and {SubCode}.
                                    If lotField IsNot Nothing Then
                                        duplicateRules = New List(Of DuplicateRule) From {
                                            New DuplicateRule("Name and Code Match", New List(Of String) From {nameField.MappedMelriBexField.MelriBexFieldName, lotField.MappedMelriBexField.MelriBexFieldName}),
                                            New DuplicateRule("Name Matches", New List(Of String) From {nameField.MappedMelriBexField.MelriBexFieldName}),
                                            New DuplicateRule("Code Matches", New List(Of String) From {lotField.MappedMelriBexField.MelriBexFieldName})
                                        }
                                    Else
                                        ' Without a mapped code field, only the name rule applies.
                                        duplicateRules = New List(Of DuplicateRule) From {
                                            New DuplicateRule("Name Matches", New List(Of String) From {nameField.MappedMelriBexField.MelriBexFieldName})
                                        }
                                    End If

                                    ' The result is assigned in every branch but not read
                                    ' afterwards in this method.
                                    Dim result As ProcessingResult
                                    ' Analysis is tested first, so it wins over IsValidating;
                                    ' validation and import are only chosen for other step 2
                                    ' choices.
                                    If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis Then
                                        result = importer.AnalyzeImportFile(PersistedData.SharedSettingsPage1.DataFile,
                                                                            PersistedData.SharedSettingsPage1.OutputFileFolder,
                                                                            "Subdivisions",
                                                                            "Subdivision",
                                                                            DatabaseSettingsControlMain.SelectedDatabase.ConnectionString,
                                                                            PersistedData,
                                                                            mappedFields,
                                                                            duplicateRules,
                                                                            _integrationWorker)
                                    ElseIf IsValidating Then
                                        ' Validation and import also take the
                                        ' existing-subdivisions provider, which analysis does not
                                        ' receive.
                                        result = importer.ValidateImportFile(PersistedData.SharedSettingsPage1.DataFile,
                                                                             PersistedData.SharedSettingsPage1.OutputFileFolder,
                                                                             "Subdivisions",
                                                                             "Subdivision",
                                                                             DatabaseSettingsControlMain.SelectedDatabase.ConnectionString,
                                                                             PersistedData,
                                                                             mappedFields,
                                                                             duplicateRules,
                                                                            Me.existingSubdivisionsRecordsProvider,
                                                                             _integrationWorker)

                                    Else

                                        ' Only the real import receives the AllCaps setting, and
                                        ' the worker is passed so the importer can check for
                                        ' cancellation.
                                        result = importer.ImportFile(PersistedData.SharedSettingsPage1.DataFile,
                                                                     PersistedData.SharedSettingsPage1.OutputFileFolder,
                                                                      "Subdivisions",
                                                                      "Subdivision",
                                                                      DatabaseSettingsControlMain.SelectedDatabase.ConnectionString,
                                                                      PersistedData,
                                                                      mappedFields,
                                                                      duplicateRules,
                                                                      Me.existingSubdivisionsRecordsProvider,
                                                                      PersistedData.SharedSettingsPage1.AllCaps,
                                                                      _integrationWorker)
                                    End If
                                    ' Explorer opens on the output folder unless cancellation was
                                    ' requested, whatever the importer returned.
                                    If _integrationWorker.CancellationPending = False Then
                                        Process.Start("explorer.exe", PersistedData.SharedSettingsPage1.OutputFileFolder)
                                    End If
                                End If

                            Case DataIntegrationWizardStep1Choice.TRSImport
                            Case DataIntegrationWizardStep1Choice.CustomerImport
                            Case DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments
                                ' Receipts support only create-new (validate or process) and
                                ' analysis; other step 2 choices run nothing here.
                                Select Case PersistedData.Step2Choice
                                    Case DataIntegrationWizardStep2Choice.CreateNew
                                        If IsValidating Then
                                            _ValidateReceiptFile(integrationWizardArgs)

                                            _WriteEventLog($"Completed {importType} Import Validation: Create New",
                                                   EventLogEntryType.Information)

                                        Else
                                            ' Receipt processing receives an args object whose
                                            ' titles, connection text and IsValidating were set
                                            ' just above.
                                            _ProcessReceiptFile(integrationWizardArgs)

                                            _WriteEventLog($"Completed {importType} Import: Create New",
                                                   EventLogEntryType.Information)
                                        End If

                                    Case DataIntegrationWizardStep2Choice.Analysis
                                        _AnalyzeReceiptFile(integrationWizardArgs)

                                        _WriteEventLog($"Completed {importType} Import: Data Analysis",
                                                   EventLogEntryType.Information)
                                End Select

                                ' This entry is written after the inner Select for every receipts
                                ' run, whatever the step 2 choice.
                                _WriteEventLog("Completed Create Receipts from Docuemnts: Data Analysis",
                                                   EventLogEntryType.Information)
                        End Select


                        ' This Select runs for every import kind, including subdivisions and
                        ' receipts. For example, CitiesImport with CreateNew while not validating
                        ' logs "Completed Cities Import: Create New".
                        Select Case PersistedData.Step2Choice
                            Case DataIntegrationWizardStep2Choice.CreateNew
                                If IsValidating Then
                                    _WriteEventLog($"Completed {importType} Import Validation: Create New",
                                                   EventLogEntryType.Information)

                                Else
                                    _WriteEventLog($"Completed {importType} Import: Create New",
                                                   EventLogEntryType.Information)
                                End If
                            Case DataIntegrationWizardStep2Choice.Analysis
                                _WriteEventLog($"Completed {importType} Import: Data Analysis",
                                                   EventLogEntryType.Information)
                        End Select
                    End If
            End Select


        Catch ex As Exception

            ' ex.ToString() carries the exception type, message and stack trace into the event log
            ' entry.
            _WriteEventLog(ex.ToString(),
                           EventLogEntryType.Error)

            ' The handlers are detached only when an exception reaches here; the successful path
            ' leaves them attached.
            RemoveHandler _integrationWorker.ProgressChanged,
                          AddressOf IntegrationWorker_ProgressChanged

            RemoveHandler _integrationWorker.DoWork,
                          AddressOf IntegrationWorker_DoWork

            ' Because the exception is caught, BackgroundWorker reports no Error to
            ' RunWorkerCompleted; the exception arrives there as the Result value instead.
            e.Result = ex

        End Try

    End Sub

    ''' <summary>
    ''' Handles the ProgressChanged signal from the BackgoundWorker.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub IntegrationWorker_ProgressChanged(sender As Object,
                                                  e As ProgressChangedEventArgs)

        ' The image walks pass _fileCounter rather than a percentage, so the bar's Maximum has to
        ' be on the same scale. With Maximum 100, a value of 101 leaves the bar where it is, while
        ' the status label below still updates.
        If Not e.ProgressPercentage > ProgressBarControlFinish.Properties.Maximum Then

            ProgressBarControlFinish.Position = e.ProgressPercentage
            ' Update forces an immediate repaint so the bar moves even while the UI thread is busy
            ' handling a burst of progress events.
            ProgressBarControlFinish.Update()
        End If

        ' The ReportProgress overload that takes only a number leaves UserState as Nothing, as in
        ' the image walks here, so the label keeps its previous text in that case.
        If e.UserState IsNot Nothing Then

            LabelStatus.Text = e.UserState.ToString
        End If

    End Sub

    ''' <summary>
    ''' Processes the image(s) via recrusive function.
    ''' </summary>
    ''' <param name="directory"></param>
    ''' <remarks></remarks>
    Private Sub _AnalyzeImages(directory As String,
                               results As AnalyzeImagesResults)

        ' A missing or unreadable folder makes GetFiles throw, which ends the whole run in
        ' DoWork's Catch.
        Dim currentDirectoryInfo As New DirectoryInfo(directory)

        ' Process files in current directory.
        Dim filesInDirectory = currentDirectoryInfo.GetFiles()

        ' Hidden files are skipped, but subfolders are not filtered, so hidden subfolders are
        ' still walked.
        Dim files = filesInDirectory.Where(Function(file) Not file.Attributes.HasFlag(FileAttributes.Hidden)).ToList()

        ' Files are handled in name order within each folder, and all files in a folder are
        ' finished before its subfolders, giving a depth-first, pre-order walk.
        For Each file In files.OrderBy(Function(f) f.Name).ToList()

            ' Cancellation is checked before each file, so a file already started always finishes.
            If _integrationWorker.CancellationPending Then Exit For

            results.AnalyzeImage(file)

            _fileCounter += 1

            ' The running counter, not a percentage, is reported; it is shared across all folders
            ' of the walk.
            _integrationWorker.ReportProgress(_fileCounter)

        Next

        ' Recursively process the files in subdirectories.
        If _integrationWorker.CancellationPending = False Then

            ' Subfolders are visited in the order GetDirectories returns them, each with the same
            ' results object so the outcomes of the whole tree build up in one place.
            For Each subDir In currentDirectoryInfo.GetDirectories()

                _AnalyzeImages(subDir.FullName,
                     results)
            Next subDir

        End If

    End Sub

    ''' <summary>
    ''' Validates the image(s) via recrusive function.
    ''' </summary>
    ''' <param name="imagesFolder"></param>
    ''' <remarks></remarks>
    Private Sub _ValidateImages(imagesFolder As String,
                                results As ValidateImageResults)

        ' Same walk as _AnalyzeImages, but each file goes to ValidateImage on the shared results
        ' object.
        Dim currentDirectoryInfo As New DirectoryInfo(imagesFolder)

        ' Process files in current directory.
        Dim filesInDirectory = currentDirectoryInfo.GetFiles()

        ' Hidden files are excluded here as in the other walks, so they are neither validated nor
        ' counted.
        Dim files = filesInDirectory.Where(Function(file) Not file.Attributes.HasFlag(FileAttributes.Hidden)).ToList()

        For Each file In files.OrderBy(Function(f) f.Name).ToList()

            ' When cancellation is requested, the loop stops and the recursion below is skipped,
            ' so the rest of the tree is never visited.
            If _integrationWorker.CancellationPending Then Exit For

            results.ValidateImage(file)

            _fileCounter += 1

            _integrationWorker.ReportProgress(_fileCounter)

        Next

        ' Recursively process the files in subdirectories.
        If _integrationWorker.CancellationPending = False Then

            For Each subDir In currentDirectoryInfo.GetDirectories()

                ' Each recursive call uses and advances the same _fileCounter, so progress keeps
                ' climbing across folders.
                _ValidateImages(subDir.FullName,
                     results)
            Next subDir

        End If

    End Sub

    ''' <summary>
    ''' Processes the image(s) via recrusive function.
    ''' </summary>
    ''' <param name="imagesFolder"></param>
    ''' <remarks></remarks>
    Private Sub _ProcessImages(imagesFolder As String,
                              results As ProcessImageResults)

        ' Same walk shape as validation, but files go to ProcessImage along with a last-file flag
        ' and the resource path.
        Dim currentDirectoryInfo As New DirectoryInfo(imagesFolder)

        ' Process files in current directory.
        Dim filesInDirectory = currentDirectoryInfo.GetFiles()

        Dim filesList = filesInDirectory.Where(Function(file) Not file.Attributes.HasFlag(FileAttributes.Hidden)).ToList()

        Dim isLastFile As Boolean

        ' A new service and option lookup are made on each recursive call, so the resource path is
        ' read once per folder rather than once per run.
        Dim utilitiesService As New DocuPro.Services.UtilitiesService(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
        ' A trailing backslash is trimmed, so a stored value such as "share\docs\" becomes
        ' "share\docs" before it is handed to ProcessImage.
        Dim resource_path = utilitiesService.GetOption(New DocuPro.Common.Criteria.OptionCriteria("resource_path")).TrimEnd("\"c)

        For Each file In filesList.OrderBy(Function(f) f.Name).ToList()

            ' The flag is computed before the counter is incremented. With Maximum 3 and the
            ' counter starting at 1, the files see 1, 2 and 3, so only the third file in the whole
            ' walk gets isLastFile = True.
            isLastFile = _fileCounter = ProgressBarControlFinish.Properties.Maximum

            'Add documents to the database and possibly write the PDF to SharedDocs if so indicated.
            'If we are simply updating the image location due to a move of the image file location,
            '   then no documents are added and the PDF images are not copied.
            If _integrationWorker.CancellationPending Then Exit For

            ' The results object receives each file in walk order, with the flag telling it which
            ' file is the final one.
            results.ProcessImage(file, isLastFile, resource_path)

            _fileCounter += 1

            _integrationWorker.ReportProgress(_fileCounter)

        Next

        ' Recursively process the files in subdirectories.
        If _integrationWorker.CancellationPending = False Then

            For Each subDir In currentDirectoryInfo.GetDirectories()
                ' Subfolders reuse the same results object and counter, so the last-file test
                ' above works across the whole tree.
                _ProcessImages(subDir.FullName,
                               results)
            Next subDir

        End If

    End Sub

    ''' <summary>
    ''' Joins two messages with a line break only when the first holds visible text. ("A", "B")
    ''' gives "A", a new line, then "B"; ("", "B") and (Nothing, "B") give "B"; a whitespace-only "
    ''' " gives "  B" with no line break.
    ''' </summary>
    Private Function _AppendErrorText(originalText As String,
                                      textToAppend As String) As String

        If String.IsNullOrWhiteSpace(originalText) = False Then

            originalText &= Environment.NewLine

        End If

        Dim result As String = $"{originalText}{textToAppend}"

        Return result

    End Function


    ''' <summary>
    ''' Returns true on successful connection, false on connection error
    ''' </summary>
    ''' <returns></returns>
    Private Function CheckDbConnection(ByVal connectionString As String) As Boolean
        ' Only SqlException is caught, so a malformed connection string, which makes SqlConnection
        ' throw an ArgumentException, still escapes to the caller.
        Try
            ' The Using block closes and disposes the connection when the function returns, so the
            ' check leaves no open connection.
            Using tempSqlConnection As New SqlConnection(connectionString)
                tempSqlConnection.Open()
                Return True
            End Using
        Catch ex As SqlException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides how to start processing: offer validation first, start the worker directly, or back
    ''' out.
    ''' </summary>
    Private Sub _CheckIfValidatedBeforeProcessing()


        ' The default is No, so when WasValidated is already True the user is not asked and the
        ' worker starts at once.
        Dim dialogResult As Windows.Forms.DialogResult = Windows.Forms.DialogResult.No

        If WasValidated = False Then
            ' YesNoCancel gives three outcomes: Yes validates first, No processes without
            ' validating, Cancel (or closing the box) abandons the run.
            dialogResult = MessageBox.Show(Me, "Validation has not been performed, would you like to run the validation process now?", "Image Processing", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        End If

        If dialogResult = Windows.Forms.DialogResult.Yes Then
            _PerformValidation()

        ElseIf dialogResult = Windows.Forms.DialogResult.No Then
            ' The connection string is passed as the worker argument, although DoWork reads the
            ' connection string from DatabaseSettingsControlMain itself.
            _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
        Else
            ' On cancel, the completion step controls are reset and the status label is cleared so
            ' the form can be used again.
            _SetCompletionStepProcessingControlState(False)
            LabelStatus.Text = String.Empty
        End If

    End Sub
#End Region


#Region " Utility Functions "

    ''' <summary>
    ''' Returns default location of "Data" Folder.
    ''' </summary>
    ''' <remarks>Expected Usage: To find data folder as referenced in the install directory</remarks>
    Private Function _GetDataDirectory() As String

        ' On developer machines, wizard is located: Clients\BrateNo\Trunk\Libraries\BrateNoBaseButtons\bin
        ' in order to reference the BrateNoLibraries project. In a published environmnet, the relative directories
        ' are: xCopy Wizard to "Libraries" Folder, go up one folder to "Library", go down to "Data" folder.
        Dim dirPath As String

        'Try the solution structure first...
        dirPath = "../../../Data"

        ' Relative paths resolve against the process's current working directory, not the
        ' executable's folder, so the result depends on how the program was started.
        If Directory.Exists(dirPath) = False Then

            'Try the ClickOnce structure next...
            dirPath = "../../Data"

            If Directory.Exists(dirPath) = False Then

                'Try the Setup structure finally...
                dirPath = "../Data"

                ' The candidates are tried three, two and one levels up; if none exists, "Data" is
                ' returned without checking that it exists.
                If Directory.Exists(dirPath) = False Then

                    'Default to the parent "Data" directory with the thinking that we want data stored at the root.
                    dirPath = "Data"

                End If
            End If
        End If


        ' The returned path is still relative, so callers resolve it against the working directory
        ' in effect when they use it.
        Return dirPath

    End Function

#End Region

End Class

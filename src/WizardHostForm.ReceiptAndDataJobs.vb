' Drives the wizard's shared settings page and the background passes over a delimited data file.
' One routine enables or disables controls from the two saved step choices, another creates an
' instrument and rebinds the instrument list, and another writes to the Windows event log. The
' five file passes share one shape: build a results object from the selected database's connection
' string and PersistedData, stream the file line by line on _integrationWorker, record the
' expected field count and the line total, then, unless cancelled, write a report and open the
' output folder. They share the form's StartTime and EndTime, and database errors in any pass go
' through _DisplaySqlError.
Imports System.IO
Imports DocuPro.Common.Arguments
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.Entities
Imports DocuPro.Services
Imports DocuProUtilities
Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.POCO

Partial Public Class WizardHostForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets control availability in three layers, and the order matters because a later assignment
    ''' overrides an earlier one. The Step1 case builds a base state, the receipt check below
    ''' re-enables two combos, and the Step2 branch then switches off what that operation cannot
    ''' use. A control that the matching case does not mention keeps whatever Enabled value it
    ''' already had.
    ''' </summary>
    Private Sub _SetSharedSettingsEnabledState()
        Select Case PersistedData.Step1Choice
            Case Enums.DataIntegrationWizardStep1Choice.ImagesOnly
                CheckBoxAllCaps.Enabled = True
                GroupBoxGeneralOptions.Enabled = True
                TextBoxImageDirectory.Enabled = True
                TextBoxDataFile.Enabled = False
                ButtonSelectDataFile.Enabled = False
                ButtonSelectImageFolder.Enabled = True
                GroupBoxDelimiters.Enabled = False
                CheckBoxFileHasHeaders.Enabled = False
                ComboBoxFilenameFormat.Enabled = True
                GroupBoxInvalidInstrumentMapping.Enabled = False
                GroupBoxInvalidCityMapping.Enabled = False
                GroupBoxInvalidSubdivisionMapping.Enabled = False
                GroupBoxLegalIndexing.Enabled = True
                CheckBoxIgnoreDocumentsWithExistingImages.Enabled = True
                GroupBoxImageMapping.Enabled = True
            ' DataOnly is the only case here that turns on ComboBoxDepartmentSelection,
            ' ComboBoxInstrument, GroupBoxDocumentDate and TextBoxNotes. ImagesOnly,
            ' DataFileWithMappedImages and ImagesAndData leave those controls as an earlier call
            ' set them.
            Case Enums.DataIntegrationWizardStep1Choice.DataOnly
                ComboBoxDepartmentSelection.Enabled = True
                CheckBoxAllCaps.Enabled = True
                GroupBoxGeneralOptions.Enabled = True
                TextBoxDataFile.Enabled = True
                TextBoxImageDirectory.Enabled = False
                ButtonSelectDataFile.Enabled = True
                ButtonSelectImageFolder.Enabled = False
                GroupBoxDelimiters.Enabled = True
                CheckBoxFileHasHeaders.Enabled = True
                ComboBoxFilenameFormat.Enabled = False
                GroupBoxInvalidInstrumentMapping.Enabled = True
                GroupBoxInvalidCityMapping.Enabled = True
                GroupBoxInvalidSubdivisionMapping.Enabled = True
                GroupBoxLegalIndexing.Enabled = True
                CheckBoxIgnoreDocumentsWithExistingImages.Enabled = False
                GroupBoxImageMapping.Enabled = False
                ComboBoxInstrument.Enabled = True
                DateEditDefaultRecordDate.Enabled = True
                TimeEditDefaultRecordTime.Enabled = True
                GroupBoxDocumentDate.Enabled = True
                TextBoxNotes.Enabled = True
            Case Enums.DataIntegrationWizardStep1Choice.DataFileWithMappedImages
                CheckBoxAllCaps.Enabled = True
                GroupBoxGeneralOptions.Enabled = True
                TextBoxDataFile.Enabled = True
                TextBoxImageDirectory.Enabled = True
                ButtonSelectDataFile.Enabled = True
                ButtonSelectImageFolder.Enabled = True
                GroupBoxDelimiters.Enabled = True
                CheckBoxFileHasHeaders.Enabled = True
                ComboBoxFilenameFormat.Enabled = True
                GroupBoxInvalidInstrumentMapping.Enabled = True
                GroupBoxInvalidCityMapping.Enabled = True
                GroupBoxInvalidSubdivisionMapping.Enabled = True
                GroupBoxLegalIndexing.Enabled = True
                GroupBoxImageMapping.Enabled = True
                DateEditDefaultRecordDate.Enabled = True
                TimeEditDefaultRecordTime.Enabled = True
                CheckBoxIgnoreDocumentsWithExistingImages.Enabled = True
            Case Enums.DataIntegrationWizardStep1Choice.ImagesAndData
                CheckBoxAllCaps.Enabled = True
                GroupBoxGeneralOptions.Enabled = True
                TextBoxImageDirectory.Enabled = True
                TextBoxDataFile.Enabled = True
                ButtonSelectDataFile.Enabled = True
                ButtonSelectImageFolder.Enabled = True
                GroupBoxDelimiters.Enabled = True
                CheckBoxFileHasHeaders.Enabled = True
                ComboBoxFilenameFormat.Enabled = True
                GroupBoxInvalidInstrumentMapping.Enabled = True
                GroupBoxInvalidCityMapping.Enabled = True
                GroupBoxInvalidSubdivisionMapping.Enabled = True
                GroupBoxLegalIndexing.Enabled = True
                CheckBoxIgnoreDocumentsWithExistingImages.Enabled = True
                GroupBoxImageMapping.Enabled = True
            ' The table-style imports and receipt creation read only a data file, so image,
            ' mapping, legal-indexing and default-record options are switched off.
            Case Enums.DataIntegrationWizardStep1Choice.InstrumentImport, Enums.DataIntegrationWizardStep1Choice.CitiesImport, Enums.DataIntegrationWizardStep1Choice.SubdivisionsImport, Enums.DataIntegrationWizardStep1Choice.TRSImport, Enums.DataIntegrationWizardStep1Choice.CustomerImport, Enums.DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments
                CheckBoxAllCaps.Enabled = True
                TextBoxDataFile.Enabled = True
                TextBoxImageDirectory.Enabled = False
                ButtonSelectDataFile.Enabled = True
                ButtonSelectImageFolder.Enabled = False
                GroupBoxDelimiters.Enabled = True
                GroupBoxGeneralOptions.Enabled = True
                ComboBoxFilenameFormat.Enabled = False
                GroupBoxInvalidInstrumentMapping.Enabled = False
                GroupBoxInvalidCityMapping.Enabled = False
                GroupBoxInvalidSubdivisionMapping.Enabled = False
                GroupBoxLegalIndexing.Enabled = False
                CheckBoxIgnoreDocumentsWithExistingImages.Enabled = False
                GroupBoxImageMapping.Enabled = False
                ComboBoxDepartmentSelection.Enabled = False
                ComboBoxInstrument.Enabled = False
                DateEditDefaultRecordDate.Enabled = False
                TimeEditDefaultRecordTime.Enabled = False
                GroupBoxDefaultOptions.Enabled = False
                GroupBoxDocumentDate.Enabled = False
                TextBoxNotes.Enabled = False
                CheckBoxFileHasHeaders.Enabled = False
                CheckBoxFileHasHeaders.Checked = True
        End Select

        ' Receipts look their documents up in the chosen department, and take the chosen
        ' instrument when no instrument column is mapped.
        If PersistedData.Step1Choice = Enums.DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
            ComboBoxDepartmentSelection.Enabled = True
            ComboBoxInstrument.Enabled = True
        End If

        ' In Analysis mode the options that shape what gets written are disabled. The database
        ' picker is enabled for every Step1 choice except ImagesOnly.
        If PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.Analysis Then
            ComboBoxDepartmentSelection.Enabled = False
            DateEditDefaultRecordDate.Enabled = False
            TimeEditDefaultRecordTime.Enabled = False
            ComboBoxInstrument.Enabled = False
            CheckBoxAllCaps.Enabled = False
            TextBoxNotes.Enabled = False
            GroupBoxDocumentDate.Enabled = False
            GroupBoxInvalidInstrumentMapping.Enabled = False
            GroupBoxInvalidCityMapping.Enabled = False
            GroupBoxInvalidSubdivisionMapping.Enabled = False
            CheckBoxIgnoreDocumentsWithExistingImages.Enabled = False
            GroupBoxImageMapping.Enabled = False
            GroupBoxLegalIndexing.Enabled = False
            DatabaseSettingsControlMain.Enabled = Not PersistedData.Step1Choice = Enums.DataIntegrationWizardStep1Choice.ImagesOnly
        ElseIf PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.PermanentlyDelete Then
            ' Only DataFileWithMappedImages keeps the default record date and time as its Step1
            ' case set them; every other choice has them disabled for deletion.
            If Not PersistedData.Step1Choice = Enums.DataIntegrationWizardStep1Choice.DataFileWithMappedImages Then
                DateEditDefaultRecordDate.Enabled = False
                TimeEditDefaultRecordTime.Enabled = False
            End If
            ComboBoxInstrument.Enabled = False
            CheckBoxAllCaps.Enabled = False
            TextBoxNotes.Enabled = False
            GroupBoxDocumentDate.Enabled = False
            GroupBoxInvalidInstrumentMapping.Enabled = False
            GroupBoxInvalidCityMapping.Enabled = False
            GroupBoxInvalidSubdivisionMapping.Enabled = False
            DatabaseSettingsControlMain.Enabled = True
            ComboBoxDepartmentSelection.Enabled = True
            GroupBoxImageMapping.Enabled = False
            GroupBoxDefaultOptions.Enabled = False
        ElseIf PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.AttachToExistingDocuments OrElse
            PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.RemoveExistingImagesAndReplaceWithNewImages Then
            ' For both image operations, the instrument, the default date and time, and the
            ' invalid-value mappings are off, while image mapping, the database picker and the
            ' department are forced on. The four data-dependent options below are on unless Step1
            ' is ImagesOnly.
            ComboBoxInstrument.Enabled = False
            DateEditDefaultRecordDate.Enabled = False
            TimeEditDefaultRecordTime.Enabled = False
            GroupBoxInvalidInstrumentMapping.Enabled = False
            GroupBoxInvalidCityMapping.Enabled = False
            GroupBoxInvalidSubdivisionMapping.Enabled = False
            GroupBoxImageMapping.Enabled = True
            DatabaseSettingsControlMain.Enabled = True
            ComboBoxDepartmentSelection.Enabled = True
            GroupBoxDocumentDate.Enabled = Not PersistedData.Step1Choice = Enums.DataIntegrationWizardStep1Choice.ImagesOnly
            CheckBoxAllCaps.Enabled = Not PersistedData.Step1Choice = Enums.DataIntegrationWizardStep1Choice.ImagesOnly
            GroupBoxDefaultOptions.Enabled = Not PersistedData.Step1Choice = Enums.DataIntegrationWizardStep1Choice.ImagesOnly
            TextBoxNotes.Enabled = Not PersistedData.Step1Choice = Enums.DataIntegrationWizardStep1Choice.ImagesOnly
        ElseIf PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting OrElse
            PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.UpdateIndexingAndAttachImagesToExistingDocuments Then
            ' This is the only place in the routine that touches CheckBoxRemoveChildRecords, and
            ' it only ever sets it to True.
            CheckBoxRemoveChildRecords.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Creates an instrument with the given name and returns its id. It returns 0 when no database
    ''' is selected or when saving or reloading throws, so 0 means no instrument id is available.
    ''' The entity is saved as an active document type that shows only the main tab and has
    ''' ExportToiDoc set. ComboBoxInstrument is then rebound to a fresh list so the new name can be
    ''' picked.
    ''' </summary>
    Private Function _AddNewInstrument(instrumentName As String) As Integer
        Dim instrumentId As Integer

        ' instrumentId still holds its default of 0 here.
        If DatabaseSettingsControlMain.SelectedDatabase Is Nothing Then
            Return instrumentId
        End If

        Try
            Dim instrumentService As New InstrumentService(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            Dim saveInstrumentArgs As New SaveInstrumentArgs
            saveInstrumentArgs.Instrument = New InstrumentEntity
            saveInstrumentArgs.Instrument.Name = instrumentName
            saveInstrumentArgs.Instrument.IsDocumentType = True
            saveInstrumentArgs.Instrument.Active = True
            saveInstrumentArgs.Instrument.CanRelease = False
            saveInstrumentArgs.Instrument.ExportToiDoc = True
            saveInstrumentArgs.Instrument.ShowMainTab = True
            saveInstrumentArgs.Instrument.ShowFeeTab = False
            saveInstrumentArgs.Instrument.ShowRelatingTab = False
            saveInstrumentArgs.Instrument.ShowLegalsTab = False
            saveInstrumentArgs.Instrument.ShowExtendedTab = False
            saveInstrumentArgs.Instrument.ShowAssessorTab = False
            saveInstrumentArgs.Instrument.ShowCollateralTab = False
            saveInstrumentArgs.Instrument.ShowBirthTab = False
            saveInstrumentArgs.Instrument.ShowBirthTab = False
            saveInstrumentArgs.Instrument.ShowDeathTab = False
            saveInstrumentArgs.Instrument.ShowCPLTab = False
            saveInstrumentArgs.Instrument.ShowBusinessRegistrationTab = False
            saveInstrumentArgs.Instrument.PT55 = False
            instrumentService.SaveInstrument(saveInstrumentArgs, False)
            ' Requests a list with an additional leading item whose text is empty, placed ahead of
            ' the instruments.
            Dim availableInstruments = instrumentService.GetInstrumentsForSelection(New InstrumentCriteria With {
                                                                                    .IncludeAdditionalItemFirst = True,
                                                                                    .AdditionalItemFirstText = String.Empty
                                                                                })
            ComboBoxInstrument.DataSource = availableInstruments
            ComboBoxInstrument.DisplayMember = "DisplayText"
            ComboBoxInstrument.ValueMember = "Value"

            ' The id is read from the same entity object that was passed to SaveInstrument, after
            ' the list has been reloaded.
            instrumentId = saveInstrumentArgs.Instrument.InstrumentId
        Catch ex As Exception
            ' Any failure, whether from the save or from the list reload, yields 0, even when the
            ' save completed before the reload failed.
            instrumentId = 0
        End Try

        Return instrumentId
    End Function

    ''' <summary>
    ''' Writes to the Application log under event_source, registering the source first if it is
    ''' missing. Registering a source on Windows needs administrative rights; that failure and any
    ''' other are swallowed, so a logging problem never reaches the caller.
    ''' </summary>
    Public Sub _WriteEventLog(message As String, entryType As EventLogEntryType)
        Try
            If Not EventLog.SourceExists(event_source) Then
                EventLog.CreateEventSource(event_source, "Application")
            End If

            EventLog.WriteEntry(event_source, message, entryType)
        Catch ex As Exception
        End Try
    End Sub

    Private Function _AnalyzeReceiptFile(args As DataIntegrationWizardArgs) As AnalyzeReceiptResults
        Dim analyzeResults As AnalyzeReceiptResults
        Dim lineNumber As Integer

        ' StartTime and EndTime are form fields written by every pass, so they hold the timing of
        ' the most recent pass.
        StartTime = Now

        ' The results object gets the connection string and the whole PersistedData, so it works
        ' from the same wizard settings the form shows.
        analyzeResults = New AnalyzeReceiptResults(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString, PersistedData)

        lineNumber = 1
        ' File.ReadLines streams the file lazily, so the file stays open for the whole loop and is
        ' never loaded into memory at once.
        For Each line As String In File.ReadLines(PersistedData.SharedSettingsPage1.DataFile)
            Try
                ' Cancellation is checked before each line. Exit For still runs the Finally block,
                ' so the line at which cancelling was noticed is still added to lineNumber.
                If _integrationWorker.CancellationPending Then
                    Exit For
                Else
                    If Not PersistedData.SharedSettingsPage1.DataFileHasHeaders OrElse lineNumber > 1 Then
                        If lineNumber = 1 Then
                            ' A delimiter setting of "vbtab", in any letter case, stands for a tab
                            ' character; any other value is used as given.
                            Dim dataFileFieldValues() As String = line.Split(If(String.Equals(PersistedData.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, PersistedData.SharedSettingsPage1.DataFileDelimiter))
                            analyzeResults.ExpectedFieldCount = dataFileFieldValues.Count
                        End If
                        analyzeResults.AnalyzeDataFileLine(line, lineNumber)
                    Else
                        Dim dataFileFieldValues() As String = line.Split(If(String.Equals(PersistedData.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, PersistedData.SharedSettingsPage1.DataFileDelimiter))
                        analyzeResults.ExpectedFieldCount = dataFileFieldValues.Count
                    End If

                    ' The 1-based line number, header included, is passed as the progress value;
                    ' the worker's progress handler decides how to show it.
                    _integrationWorker.ReportProgress(lineNumber)
                End If
            Catch sqlEx As System.Data.SqlClient.SqlException
                ' A SqlException or EntityException prompts the user. Answering Yes returns here,
                ' and the loop moves on to the next line, because Finally still advances
                ' lineNumber. Any other exception is rethrown and ends the pass.
                _DisplaySqlError()
            Catch entEx As System.Data.Entity.Core.EntityException
                _DisplaySqlError()
            Catch ex As Exception
                Throw ex
            Finally
                lineNumber += 1
            End Try
        Next

        analyzeResults.LinesInFile = lineNumber - 1

        EndTime = Now

        ' A cancelled pass writes no report and opens no folder, but it still returns its partial
        ' results to the caller.
        If Not _integrationWorker.CancellationPending Then
            analyzeResults.ReportAnalyzeReceiptResults(args, StartTime, EndTime)
            ' process was successful
            Process.Start("explorer.exe", PersistedData.SharedSettingsPage1.OutputFileFolder)
        End If

        Return analyzeResults
    End Function

    ''' <summary>
    ''' Uses the same loop as the receipt analysis, but each data line goes to ValidateDataFileLine
    ''' on a ProcessReceiptResults and the report comes from ReportResults. It shares its results
    ''' type with _ProcessReceiptFile, so both passes set ExpectedFieldCount and LinesInFile the
    ''' same way before reporting.
    ''' </summary>
    Private Function _ValidateReceiptFile(args As DataIntegrationWizardArgs) As ProcessReceiptResults
        Dim processResults As ProcessReceiptResults
        Dim lineNumber As Integer

        StartTime = Now

        processResults = New ProcessReceiptResults(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString, PersistedData)

        lineNumber = 1
        For Each line As String In File.ReadLines(PersistedData.SharedSettingsPage1.DataFile)
            Try
                If _integrationWorker.CancellationPending Then
                    Exit For
                Else
                    If Not PersistedData.SharedSettingsPage1.DataFileHasHeaders OrElse lineNumber > 1 Then
                        If lineNumber = 1 Then
                            Dim dataFileFieldValues() As String = line.Split(If(String.Equals(PersistedData.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, PersistedData.SharedSettingsPage1.DataFileDelimiter))
                            processResults.ExpectedFieldCount = dataFileFieldValues.Count
                        End If

                        processResults.ValidateDataFileLine(line, lineNumber)
                    Else
                        Dim dataFileFieldValues() As String = line.Split(If(String.Equals(PersistedData.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, PersistedData.SharedSettingsPage1.DataFileDelimiter))
                        processResults.ExpectedFieldCount = dataFileFieldValues.Count
                    End If

                    _integrationWorker.ReportProgress(lineNumber)
                End If
            Catch sqlEx As System.Data.SqlClient.SqlException
                _DisplaySqlError()
            Catch entEx As System.Data.Entity.Core.EntityException
                _DisplaySqlError()
            Catch ex As Exception
                Throw ex
            Finally
                lineNumber += 1
            End Try
        Next

        ' LinesInFile includes the header line when there is one; for example, a header plus 4
        ' records gives 5.
        processResults.LinesInFile = lineNumber - 1

        EndTime = Now

        If Not _integrationWorker.CancellationPending Then
            processResults.ReportResults(args, StartTime, EndTime)
            ' process was successful
            Process.Start("explorer.exe", PersistedData.SharedSettingsPage1.OutputFileFolder)
        End If

        Return processResults
    End Function

    ''' <summary>
    ''' Hands each data line to ProcessDataFileLine. The header handling, cancellation and counting
    ''' follow the validation pass exactly, and a database must be selected before the worker
    ''' starts.
    ''' </summary>
    Private Function _ProcessReceiptFile(args As DataIntegrationWizardArgs) As ProcessReceiptResults
        Dim processResults As ProcessReceiptResults
        Dim lineNumber As Integer

        StartTime = Now

        processResults = New ProcessReceiptResults(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString, PersistedData)

        lineNumber = 1
        For Each line As String In File.ReadLines(PersistedData.SharedSettingsPage1.DataFile)
            Try
                If _integrationWorker.CancellationPending Then
                    Exit For
                Else
                    If Not PersistedData.SharedSettingsPage1.DataFileHasHeaders OrElse lineNumber > 1 Then
                        If lineNumber = 1 Then
                            Dim dataFileFieldValues() As String = line.Split(If(String.Equals(PersistedData.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, PersistedData.SharedSettingsPage1.DataFileDelimiter))
                            processResults.ExpectedFieldCount = dataFileFieldValues.Count
                        End If

                        processResults.ProcessDataFileLine(line, lineNumber)
                    Else
                        Dim dataFileFieldValues() As String = line.Split(If(String.Equals(PersistedData.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, PersistedData.SharedSettingsPage1.DataFileDelimiter))
                        processResults.ExpectedFieldCount = dataFileFieldValues.Count
                    End If

                    _integrationWorker.ReportProgress(lineNumber)
                End If
            Catch sqlEx As System.Data.SqlClient.SqlException
                _DisplaySqlError()
            Catch entEx As System.Data.Entity.Core.EntityException
                _DisplaySqlError()
            Catch ex As Exception
                Throw ex
            Finally
                lineNumber += 1
            End Try
        Next

        processResults.LinesInFile = lineNumber - 1

        EndTime = Now

        If Not _integrationWorker.CancellationPending Then
            ' ReportResults receives the args handed to the worker together with this pass's start
            ' and end times.
            processResults.ReportResults(args, StartTime, EndTime)
            ' process was successful
            Process.Start("explorer.exe", PersistedData.SharedSettingsPage1.OutputFileFolder)
        End If

        Return processResults
    End Function

    ''' <summary>
    ''' Analysis pass for general data files, built on AnalyzeDataResults and reported through
    ''' ReportAnalyzeDataResults. Its loop matches the receipt analysis: a header line only sets
    ''' ExpectedFieldCount, and every later line is analyzed.
    ''' </summary>
    Private Function _AnalyzeDataFile(args As DataIntegrationWizardArgs) As AnalyzeDataResults
        Dim analyzeResults As AnalyzeDataResults
        Dim lineNumber As Integer

        StartTime = Now

        analyzeResults = New AnalyzeDataResults(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString, PersistedData)

        lineNumber = 1
        For Each line As String In File.ReadLines(PersistedData.SharedSettingsPage1.DataFile)
            Try
                If _integrationWorker.CancellationPending Then
                    Exit For
                Else
                    If Not PersistedData.SharedSettingsPage1.DataFileHasHeaders OrElse lineNumber > 1 Then
                        If lineNumber = 1 Then
                            Dim dataFileFieldValues() As String = line.Split(If(String.Equals(PersistedData.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, PersistedData.SharedSettingsPage1.DataFileDelimiter))
                            analyzeResults.ExpectedFieldCount = dataFileFieldValues.Count
                        End If
                        analyzeResults.AnalyzeDataFileLine(line, lineNumber)
                    Else
                        Dim dataFileFieldValues() As String = line.Split(If(String.Equals(PersistedData.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, PersistedData.SharedSettingsPage1.DataFileDelimiter))
                        analyzeResults.ExpectedFieldCount = dataFileFieldValues.Count
                    End If

                    _integrationWorker.ReportProgress(lineNumber)
                End If
            Catch sqlEx As System.Data.SqlClient.SqlException
                _DisplaySqlError()
            Catch entEx As System.Data.Entity.Core.EntityException
                _DisplaySqlError()
            Catch ex As Exception
                Throw ex
            Finally
                lineNumber += 1
            End Try
        Next

        analyzeResults.LinesInFile = lineNumber - 1

        EndTime = Now

        If Not _integrationWorker.CancellationPending Then
            analyzeResults.ReportAnalyzeDataResults(args, StartTime, EndTime)
            ' process was successful
            Process.Start("explorer.exe", PersistedData.SharedSettingsPage1.OutputFileFolder)
        End If

        Return analyzeResults
    End Function

    ''' <summary>
    ''' Asks whether to retry after a database error. No calls Application.Exit; Yes simply returns,
    ''' and the calling loop carries on. Each pass calls it from its catch blocks inside the line
    ''' loop, so the prompt can appear once for each line that fails.
    ''' </summary>
    Private Sub _DisplaySqlError()
        Dim result As DialogResult

        result = MessageBox.Show(Me,
                            "There was an error connecting to the database, try again?",
                            "Database Connection Failed",
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question)

        If result = DialogResult.No Then
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Validation pass for general data files. Unlike the other passes it never sets
    ''' ExpectedFieldCount, and a header line is simply skipped. A line is checked for update when
    ''' Step2 is UpdateIndexingOnExisting or for creation when it is CreateNew. Any other Step2
    ''' choice checks no lines and writes no report, yet still opens the output folder when not
    ''' cancelled.
    ''' </summary>
    Private Function _ValidateDataFile(args As DataIntegrationWizardArgs) As ValidateDataResults
        Dim validateResults As ValidateDataResults
        Dim lineNumber As Integer

        StartTime = Now

        validateResults = New ValidateDataResults(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString, PersistedData)

        lineNumber = 1
        For Each line As String In File.ReadLines(PersistedData.SharedSettingsPage1.DataFile)
            Try
                If _integrationWorker.CancellationPending Then
                    Exit For
                Else
                    If Not PersistedData.SharedSettingsPage1.DataFileHasHeaders OrElse lineNumber > 1 Then
                        If PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting Then
                            validateResults.ValidateDataFileLineForUpdate(line, lineNumber)
                        ElseIf PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.CreateNew Then
                            validateResults.ValidateDataFileLineForCreate(line, lineNumber)
                        End If
                    End If

                    ' Progress is reported for the header line and for lines no branch checked, so
                    ' the count still advances across the whole file.
                    _integrationWorker.ReportProgress(lineNumber)
                End If
            Catch sqlEx As System.Data.SqlClient.SqlException
                _DisplaySqlError()
            Catch entEx As System.Data.Entity.Core.EntityException
                _DisplaySqlError()
            Catch ex As Exception
                Throw ex
            Finally
                lineNumber += 1
            End Try
        Next

        ' LinesInFile counts every line read, including the header and any lines that were not
        ' checked.
        validateResults.LinesInFile = lineNumber - 1

        EndTime = Now

        If Not _integrationWorker.CancellationPending Then
            ' The report method chosen here matches the per-line check above, so the two Step2
            ' tests must stay in step with each other.
            If PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.CreateNew Then
                validateResults.ReportValidateDataResultsForCreate(args, StartTime, EndTime)

            ElseIf PersistedData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting Then
                validateResults.ReportValidateDataResultsForUpdate(args, StartTime, EndTime)
            End If

            ' process was successful
            Process.Start("explorer.exe", PersistedData.SharedSettingsPage1.OutputFileFolder)
        End If

        Return validateResults
    End Function
End Class

' Moves wizard settings between the form's controls and the PersistedData object, and from there
' to XML files. The load methods copy SharedSettingsPage1 and SharedSettingsPage2 into controls,
' mapping stored enum values and delimiter strings onto radio buttons. The persist methods do the
' reverse, and the save methods persist first, write the ToXml output to a prefixed file in the
' data directory, then reload the cached settings. _LoadSourceFieldsFromFile builds the
' mapped-field list from the first line of the data file and binds it to the field grid.
' _PerformValidation locks the completion page through _SetCompletionStepProcessingControlState
' and starts the background integration worker with the selected database's connection string.
Imports System.ComponentModel
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DevExpress.Office.Utils
Imports DevExpress.Utils.Behaviors
Imports DocuPro.Common.Core
Imports DocuPro.Common.Core.Extensions
Imports System.IO

Partial Public Class WizardHostForm
    Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Pushes the stored page 1 settings into the controls. When no page 1 settings exist nothing
    ''' is changed, so the controls keep whatever they already show.
    ''' </summary>
    Private Sub _LoadSharedSettingsPage1FieldsFromPersistedData()
        If PersistedData.SharedSettingsPage1 Is Nothing Then
            Return
        End If

        TextBoxImageDirectory.Text = PersistedData.SharedSettingsPage1.ImagesFolder
        ' A missing connection name leaves the current database selection as it is instead of
        ' clearing the combo box text.
        If PersistedData.SharedSettingsPage1.DatabaseConnectionName IsNot Nothing Then _
            DatabaseSettingsControlMain.ComboBoxDatabaseSelection.Text = PersistedData.SharedSettingsPage1.DatabaseConnectionName
        CheckBoxIgnoreDocumentsWithExistingImages.Checked = PersistedData.SharedSettingsPage1.IgnoreDocumentsWithExistingImages
        ComboBoxFilenameFormat.SelectedValue = PersistedData.SharedSettingsPage1.ImageNameFormatId
        TextBoxDataFile.Text = PersistedData.SharedSettingsPage1.DataFile
        ComboBoxInstrument.SelectedValue = PersistedData.SharedSettingsPage1.InstrumentId
        ' The date shows only when one is stored and it is later than Date.MinValue; an unset
        ' date, which _PersistSharedSettingsPage1 saves as Date.MinValue, comes back as empty
        ' text.
        DateEditDefaultRecordDate.Text = If(PersistedData.SharedSettingsPage1.DefaultRecordDate.HasValue AndAlso _
                                            Date.Compare(PersistedData.SharedSettingsPage1.DefaultRecordDate.Value, Date.MinValue) > 0, _
                                            PersistedData.SharedSettingsPage1.DefaultRecordDate.Value.ToShortDateString(), _
                                            String.Empty)
        ComboBoxDepartmentSelection.SelectedValue = PersistedData.SharedSettingsPage1.DepartmentId
        TextBoxOutputFileFolder.Text = PersistedData.SharedSettingsPage1.OutputFileFolder
        TextBoxNotes.Text = PersistedData.SharedSettingsPage1.Notes
        CheckBoxAllCaps.Checked = PersistedData.SharedSettingsPage1.AllCaps
        CheckBoxFileHasHeaders.Checked = PersistedData.SharedSettingsPage1.DataFileHasHeaders
        ' Cleared first so the custom delimiter box only shows text when the stored delimiter
        ' falls through to the Other branch further down.
        TextBoxOtherDelimiter.Text = String.Empty
        TimeEditDefaultRecordTime.Time = PersistedData.SharedSettingsPage1.DefaultRecordTime
        CheckBoxRemoveChildRecords.Checked = PersistedData.SharedSettingsPage1.RemoveChildRecords

        ' Any other mapping value checks neither radio button, so the pair keeps its current
        ' state.
        If PersistedData.SharedSettingsPage1.ImageDataFileMapping = DataIntegrationWizardImageMappingOptions.MapsToFolder Then
            RadioButtonImageMapsToFolder.Checked = True
        ElseIf PersistedData.SharedSettingsPage1.ImageDataFileMapping = DataIntegrationWizardImageMappingOptions.MapsToTIFFIle Then
            RadioButtonImageMappedToTifFile.Checked = True
        End If

        ' Unrecognised values, as well as NoLegals, select the no-legals option.
        If PersistedData.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
            RadioButtonLegalIndexingCityAndSubdivision.Checked = True
        ElseIf PersistedData.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision Then
            RadioButtonLegalIndexingSubdivisionOnly.Checked = True
        ElseIf PersistedData.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.NoCitiesOrSubdivisions Then
            RadioButtonLegalIndexingNoCitiesOrSubdivisions.Checked = True
        Else
            RadioButtonLegalIndexingNoLegals.Checked = True
        End If

        ' Both NullDate and OldestCommonlyUsedDate select the blank option; since saving the blank
        ' option writes NullDate, a loaded OldestCommonlyUsedDate becomes NullDate on the next
        ' save. Every other value selects today's date and is saved back as CurrentDate.
        If PersistedData.SharedSettingsPage1.DefaultDocumentDateOption = DocuPro.Common.DocumentDateDefaultOptions.NullDate OrElse
           PersistedData.SharedSettingsPage1.DefaultDocumentDateOption = DocuPro.Common.DocumentDateDefaultOptions.OldestCommonlyUsedDate Then
            RadioButtonDocumentDateBlank.Checked = True
        Else
            RadioButtonDocumentDateUseToday.Checked = True
        End If

        ' A tab is stored as the literal text vbTab rather than a tab character, matching what
        ' _PersistSharedSettingsPage1 writes. A blank or whitespace delimiter changes no radio
        ' button. Example: a stored ';' matches none of the three known values, so the Other
        ' option is checked and ';' is put in its text box.
        If Not String.IsNullOrWhiteSpace(PersistedData.SharedSettingsPage1.DataFileDelimiter) Then
            If PersistedData.SharedSettingsPage1.DataFileDelimiter.Equals(",", StringComparison.OrdinalIgnoreCase) Then
                RadioButtonCommaDelimiter.Checked = True
            ElseIf PersistedData.SharedSettingsPage1.DataFileDelimiter.Equals("|", StringComparison.OrdinalIgnoreCase) Then
                RadioButtonPipeDelimiter.Checked = True
            ElseIf PersistedData.SharedSettingsPage1.DataFileDelimiter.Equals("vbTab", StringComparison.OrdinalIgnoreCase) Then
                RadioButtonTabDelimiter.Checked = True
            Else
                RadioButtonOtherDelimiter.Checked = True
                TextBoxOtherDelimiter.Text = PersistedData.SharedSettingsPage1.DataFileDelimiter
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirrors _PersistSharedSettingsPage2 for the invalid instrument, city and subdivision
    ''' policies. Any value not matched below falls back to the add-and-log radio button, so each
    ''' group shows a selection once page 2 settings exist.
    ''' </summary>
    Private Sub _LoadSharedSettingsPage2FieldsFromPersistedData()
        If PersistedData.SharedSettingsPage2 Is Nothing Then
            Return
        End If

        If PersistedData.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
            RadioButtonAddInvalidInstrument.Checked = True
        ElseIf PersistedData.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
            RadioButtonUseDefaultWhenInvalidInstrument.Checked = True
        ElseIf PersistedData.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
            RadioButtonSkipDocsWithInvalidInstrument.Checked = True
        Else
            RadioButtonAddInvalidInstrument.Checked = True
        End If

        If PersistedData.SharedSettingsPage2.InvalidMappedCityOption = DataIntegrationWizardInvalidCityOptions.AddAndLog Then
            RadioButtonAddInvalidCity.Checked = True
        ElseIf PersistedData.SharedSettingsPage2.InvalidMappedCityOption = DataIntegrationWizardInvalidCityOptions.DoNotAddAndLog Then
            RadioButtonSkipInvalidCity.Checked = True
        Else
            RadioButtonAddInvalidCity.Checked = True
        End If

        If PersistedData.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog Then
            RadioButtonAddInvalidSubdivision.Checked = True
        ElseIf PersistedData.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog Then
            RadioButtonSkipInvalidSubdivision.Checked = True
        Else
            RadioButtonAddInvalidSubdivision.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the field list shown on the mapping page from the first line of the data file, split
    ''' with the delimiter _GetDelimiter gives. Entries are appended to MappedFields; nothing here
    ''' clears earlier entries. The StreamReader constructor throws if the data file path is missing
    ''' or invalid.
    ''' </summary>
    Private Sub _LoadSourceFieldsFromFile()
        Dim currentLine As String
        Dim i As Int32
        Dim currentFieldNumber As Integer = 1

        Dim currentDelimiter = _GetDelimiter()

        Using dataFileReader = New StreamReader(PersistedData.SharedSettingsPage1.DataFile)
            ' i starts at 0 and is raised once inside the loop, so exactly one line is read. An
            ' empty file makes ReadLine return Nothing, and no field is added.
            While i < 1
                currentLine = dataFileReader.ReadLine()
                If currentLine Is Nothing Then Exit While

                Dim fields = currentLine.Split(currentDelimiter)

                For Each fieldValue As String In fields
                    If CheckBoxFileHasHeaders.Checked Then
                        ' FieldIndex is zero-based while currentFieldNumber starts at 1. Example:
                        ' a header line ' Name,Date ' split on a comma gives 'Name' with index 0
                        ' and 'Date' with index 1 after trimming; without headers the same line
                        ' yields 'Field 1' and 'Field 2' with the same indexes.
                        PersistedData.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField(fieldValue.Trim()) With {.FieldIndex = currentFieldNumber - 1})
                    Else
                        PersistedData.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField($"Field {currentFieldNumber}") With {.FieldIndex = currentFieldNumber - 1})
                    End If

                    currentFieldNumber += 1
                Next

                i += 1
            End While

            dataFileReader.Close()
        End Using

        ' The grid rows are the objects held in MappedFields, so what the grid shows comes
        ' straight from PersistedData.MappedFieldSettings.
        GridControlFileFields.DataSource = PersistedData.MappedFieldSettings.MappedFields
        GridViewFileFields.BestFitColumns()

        'set the focus to the first record
        GridViewFileFields.MoveFirst()
        GridViewFileFields.Focus()
    End Sub

    ''' <summary>
    ''' Starts the validation pass for the current combination of Step1Choice and Step2Choice.
    ''' Controls are locked and the worker and progress bar prepared before any RunWorkerAsync call
    ''' so they are ready when the worker starts. RunWorkerAsync returns at once, so WasValidated is
    ''' set while the work may still be running, and it is set whichever branch ran, including a
    ''' combination that starts no worker.
    ''' </summary>
    Private Sub _PerformValidation()
        _WriteEventLog("Entering _PerformValidation Method", EventLogEntryType.Information)

        'this will allow the user to go back to the File Field Mapping Page while validating and skip over the File Field Mapping Page
        Me.IsValidating = True

        Me.LabelStatus.Text = "Validating..."

        _SetCompletionStepProcessingControlState(True) 'lock down the back button on the completion page
        _InitializeIntegrationWorker() 'get the background worker set up to handle the int
        _InitializeProgressBar()

        _WriteEventLog("Done setting control state and initializing background worker and progress bar", EventLogEntryType.Information)

        ' For images only, the worker starts for every Step2Choice; the checks around it only pick
        ' the log message.
        If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly Then
            If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                _WriteEventLog("Beginning to run validation on Images Only: Create New Documents", EventLogEntryType.Information)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.AttachToExistingDocuments Then
                _WriteEventLog("Beginning to run validation on Images Only: Attach To Existing Documents", EventLogEntryType.Information)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.RemoveExistingImagesAndReplaceWithNewImages Then
                _WriteEventLog("Beginning to run validation on Images Only: REMOVE Existing Images & Replace with Provided Images", EventLogEntryType.Information)
            End If

            ' The selected database's connection string is passed as the worker's argument, so
            ' DatabaseSettingsControlMain must have a selected database by this point.
            _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataOnly Then
            If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                _WriteEventLog("Beginning to run validation on Data Only: Create New Documents", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting Then
                _WriteEventLog("Beginning to run validation on Data Only: Update Indexing on Existing Documents", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.PermanentlyDelete Then
                _WriteEventLog("Beginning to run validation on Data Only: Permanently Delete Documents", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            End If
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataFileWithMappedImages Then
            If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                _WriteEventLog("Beginning to run validation on Data with Mapped Images: Create New Documents", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting Then
                _WriteEventLog("Beginning to run validation on Data with Mapped Images: Update Indexing on Existing Documents", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.PermanentlyDelete Then
                _WriteEventLog("Beginning to run validation on Data with Mapped Images: Permanently Delete Documents", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            End If
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndData Then
            If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                _WriteEventLog("Beginning to run validation on Images & Data: Create New Documents & Attach Images", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingAndAttachImagesToExistingDocuments Then
                _WriteEventLog("Beginning to run validation on Images & Data: Update Indexing on Existing Documents & Attach Images", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            End If
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport OrElse
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport OrElse
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport OrElse
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport OrElse
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport OrElse
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
            ' dataType only fills in the log message; all six imports share the same worker call,
            ' and only CreateNew starts it. Example: CitiesImport with CreateNew logs 'Import
            ' Cities: Add New Cities'.
            Dim dataType = String.Empty
            If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport Then
                dataType = "Instruments"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport Then
                dataType = "Cities"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                dataType = "Subdivisions"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport Then
                dataType = "TRS Records"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport Then
                dataType = "Customers"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                dataType = "Receipts"
            End If

            If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                _WriteEventLog($"Beginning to run validation on Import {dataType}: Add New {dataType}", EventLogEntryType.Information)
                _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            End If
        End If

        Me.WasValidated = True
    End Sub

    ''' <summary>
    ''' Copies page 1 controls into PersistedData.SharedSettingsPage1, first comparing the data
    ''' file, delimiter and header flag with their stored values. Those checks must run before the
    ''' assignments below overwrite the stored values. HaveDataOptionsChanged is only set to True
    ''' here, never reset, and a blank stored file or delimiter counts as no change, so a first save
    ''' does not raise it through those two checks.
    ''' </summary>
    Private Sub _PersistSharedSettingsPage1()
        ' Case is ignored, so a path that differs only in letter case is not treated as a change.
        If Not String.IsNullOrWhiteSpace(PersistedData.SharedSettingsPage1.DataFile) AndAlso
           Not PersistedData.SharedSettingsPage1.DataFile.Equals(TextBoxDataFile.Text, StringComparison.OrdinalIgnoreCase) Then
            HaveDataOptionsChanged = True
        End If
        ' The current delimiter is turned into the stored text form before comparing, so a tab
        ' becomes vbTab. Example: a stored ',' with the pipe option now selected compares ',' with
        ' '|' and raises the flag.
        If Not String.IsNullOrWhiteSpace(PersistedData.SharedSettingsPage1.DataFileDelimiter) AndAlso
           Not PersistedData.SharedSettingsPage1.DataFileDelimiter.Equals(If(_GetDelimiter() = vbTab, "vbTab", CStr(_GetDelimiter())), StringComparison.OrdinalIgnoreCase) Then

            HaveDataOptionsChanged = True
        End If

        ' True when the header flag differs from the stored one in either direction.
        If (PersistedData.SharedSettingsPage1.DataFileHasHeaders AndAlso Not CheckBoxFileHasHeaders.Checked) OrElse
           (Not PersistedData.SharedSettingsPage1.DataFileHasHeaders AndAlso CheckBoxFileHasHeaders.Checked) Then

            HaveDataOptionsChanged = True
        End If

        PersistedData.SharedSettingsPage1.DataFile = TextBoxDataFile.Text
        PersistedData.SharedSettingsPage1.ImagesFolder = TextBoxImageDirectory.Text
        PersistedData.SharedSettingsPage1.DataFileHasHeaders = CheckBoxFileHasHeaders.Checked

        If RadioButtonLegalIndexingCityAndSubdivision.Checked Then
            PersistedData.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision
        ElseIf RadioButtonLegalIndexingSubdivisionOnly.Checked Then
            PersistedData.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.Subdivision
        ElseIf RadioButtonLegalIndexingNoCitiesOrSubdivisions.Checked Then
            PersistedData.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.NoCitiesOrSubdivisions
        Else
            PersistedData.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.NoLegals
        End If

        ' If no delimiter option is checked the stored delimiter is left unchanged.
        If Me.RadioButtonTabDelimiter.Checked Then
            PersistedData.SharedSettingsPage1.DataFileDelimiter = "vbTab"
        ElseIf Me.RadioButtonCommaDelimiter.Checked Then
            PersistedData.SharedSettingsPage1.DataFileDelimiter = ","
        ElseIf Me.RadioButtonPipeDelimiter.Checked Then
            PersistedData.SharedSettingsPage1.DataFileDelimiter = "|"
        ElseIf Me.RadioButtonOtherDelimiter.Checked Then
            PersistedData.SharedSettingsPage1.DataFileDelimiter = TextBoxOtherDelimiter.Text
        End If

        If RadioButtonDocumentDateBlank.Checked Then
            PersistedData.SharedSettingsPage1.DefaultDocumentDateOption = DocuPro.Common.DocumentDateDefaultOptions.NullDate
        Else
            PersistedData.SharedSettingsPage1.DefaultDocumentDateOption = DocuPro.Common.DocumentDateDefaultOptions.CurrentDate
        End If

        PersistedData.SharedSettingsPage1.DatabaseConnectionName = DatabaseSettingsControlMain.ComboBoxDatabaseSelection.Text
        ' CInt of a Nothing SelectedValue gives 0, so with no selection in the filename format or
        ' department combo box the stored id becomes 0.
        PersistedData.SharedSettingsPage1.ImageNameFormatId = CInt(ComboBoxFilenameFormat.SelectedValue)
        PersistedData.SharedSettingsPage1.ImageNameFormat = ComboBoxFilenameFormat.Text
        PersistedData.SharedSettingsPage1.IgnoreDocumentsWithExistingImages = CheckBoxIgnoreDocumentsWithExistingImages.Checked
        PersistedData.SharedSettingsPage1.DepartmentId = CInt(ComboBoxDepartmentSelection.SelectedValue)
        PersistedData.SharedSettingsPage1.DepartmentName = ComboBoxDepartmentSelection.Text
        PersistedData.SharedSettingsPage1.InstrumentName = ComboBoxInstrument.Text
        ' An editor with no date holds Date.MinValue, which is stored as is and shown again as
        ' empty text by _LoadSharedSettingsPage1FieldsFromPersistedData.
        PersistedData.SharedSettingsPage1.DefaultRecordDate = If(Date.Compare(DateEditDefaultRecordDate.DateTime, Date.MinValue) = 0, Date.MinValue,
                                                                 DateEditDefaultRecordDate.DateTime)
        PersistedData.SharedSettingsPage1.DefaultRecordTime = TimeEditDefaultRecordTime.Time
        PersistedData.SharedSettingsPage1.Notes = TextBoxNotes.Text
        PersistedData.SharedSettingsPage1.OutputFileFolder = TextBoxOutputFileFolder.Text
        PersistedData.SharedSettingsPage1.AllCaps = CheckBoxAllCaps.Checked
        PersistedData.SharedSettingsPage1.RemoveChildRecords = CheckBoxRemoveChildRecords.Checked

        ' With neither mapping option checked the stored mapping keeps its earlier value.
        If RadioButtonImageMapsToFolder.Checked Then
            PersistedData.SharedSettingsPage1.ImageDataFileMapping = DataIntegrationWizardImageMappingOptions.MapsToFolder
        ElseIf RadioButtonImageMappedToTifFile.Checked Then
            PersistedData.SharedSettingsPage1.ImageDataFileMapping = DataIntegrationWizardImageMappingOptions.MapsToTIFFIle
        End If

        ' A Nothing SelectedValue means the typed instrument text matches no list item, so the
        ' instrument is added through _AddNewInstrument. An id above zero counts as success and is
        ' selected in the combo box; otherwise an error box is shown and the stored InstrumentId
        ' keeps its earlier value. InstrumentName was already taken from the text above, so it
        ' holds the typed name either way.
        If ComboBoxInstrument.SelectedValue IsNot Nothing Then
            PersistedData.SharedSettingsPage1.InstrumentId = CInt(ComboBoxInstrument.SelectedValue)
        Else
            Dim insertedId = _AddNewInstrument(ComboBoxInstrument.Text)

            If insertedId > 0 Then
                ComboBoxInstrument.SelectedValue = insertedId
                PersistedData.SharedSettingsPage1.InstrumentId = insertedId
            Else
                MessageBox.Show(Me, $"Unable to add instrument: {ComboBoxInstrument.Text}. Please check your database connection.", "Cannot Add Instrument", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each policy always receives a value: the last option in each group is the fallback when the
    ''' earlier radio buttons are unchecked.
    ''' </summary>
    Private Sub _PersistSharedSettingsPage2()
        If RadioButtonAddInvalidInstrument.Checked Then
            PersistedData.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog
        ElseIf RadioButtonUseDefaultWhenInvalidInstrument.Checked Then
            PersistedData.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog
        Else
            PersistedData.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog
        End If

        If RadioButtonAddInvalidCity.Checked Then
            PersistedData.SharedSettingsPage2.InvalidMappedCityOption = DataIntegrationWizardInvalidCityOptions.AddAndLog
        Else
            PersistedData.SharedSettingsPage2.InvalidMappedCityOption = DataIntegrationWizardInvalidCityOptions.DoNotAddAndLog
        End If

        If RadioButtonAddInvalidSubdivision.Checked Then
            PersistedData.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.AddAndLog
        Else
            PersistedData.SharedSettingsPage2.InvalidMappedSubdivisionOption = DataIntegrationWizardInvalidSubdivisionOptions.DoNotAddAndLog
        End If
    End Sub

    ''' <summary>
    ''' Writes the mapped fields to the prefix plus settingsName plus '.xml' in the data directory,
    ''' replacing any file of that name. The ToXml text is parsed into an XmlDocument before saving,
    ''' so malformed XML throws before Save runs. The saved mappings are then reloaded under the
    ''' same name.
    ''' </summary>
    Private Sub _SaveFieldMappings(settingsName As String)
        Dim fileNameFragment = $"{field_mappings_prefix}{settingsName}.xml"
        Dim dataDirectory = _GetDataDirectory()
        Dim fullFilePath = Path.Combine(dataDirectory, fileNameFragment)
        Dim generatedXml = PersistedData.MappedFieldSettings.ToXml()

        Dim doc = new Xml.XmlDocument()
        doc.LoadXml(generatedXml)
        doc.Save(fullFilePath)

        Me._LoadSavedMappings(settingsName)
    End Sub

    ''' <summary>
    ''' Persists the controls first so the file holds what the user currently sees, then saves in
    ''' the same way as _SaveFieldMappings using the page 1 prefix. Example: settingsName 'County'
    ''' gives a file named by the page 1 prefix followed by 'County.xml'.
    ''' </summary>
    Private Sub _SaveSharedSettingsPage1(settingsName As String)
        _PersistSharedSettingsPage1()

        Dim fileNameFragment = $"{shared_settings_page_1_prefix}{settingsName}.xml"
        Dim dataDirectory = _GetDataDirectory()
        Dim fullFilePath = Path.Combine(dataDirectory, fileNameFragment)
        Dim generatedXml = PersistedData.SharedSettingsPage1.ToXml()

        Dim doc = new Xml.XmlDocument()
        doc.LoadXml(generatedXml)
        doc.Save(fullFilePath)

        Me._LoadSharedSettings(settingsName) 'reloading the cache (some settings files were saved or deleted and the underlying cache must be refreshed)
    End Sub

    ''' <summary>
    ''' Same steps as _SaveSharedSettingsPage1 with the page 2 settings and prefix; both reload the
    ''' shared settings under the saved name afterwards.
    ''' </summary>
    Private Sub _SaveSharedSettingsPage2(settingsName As String)
        _PersistSharedSettingsPage2()

        Dim fileNameFragment = $"{shared_settings_page_2_prefix}{settingsName}.xml"
        Dim dataDirectory = _GetDataDirectory()
        Dim fullFilePath = Path.Combine(dataDirectory, fileNameFragment)
        Dim generatedXml = PersistedData.SharedSettingsPage2.ToXml()

        Dim doc = new Xml.XmlDocument()
        doc.LoadXml(generatedXml)
        doc.Save(fullFilePath)

        Me._LoadSharedSettings(settingsName) 'reloading the cache (some settings files were saved or deleted and the underlying cache must be refreshed)
    End Sub

    ''' <summary>
    ''' Acts on whichever wizard page is selected at the time of the call. While processing,
    ''' Process, Validate, Back and Cancel are disabled and Finish is enabled; passing False
    ''' reverses all five.
    ''' </summary>
    Private Sub _SetCompletionStepProcessingControlState(ByVal isProcessing As Boolean)
        Me.ButtonCompletionProcess.Enabled = Not isProcessing
        Me.ButtonCompletionValidate.Enabled = Not isProcessing

        Me.WizardControlMain.SelectedPage.AllowBack = Not isProcessing
        Me.WizardControlMain.SelectedPage.AllowFinish = isProcessing
        Me.WizardControlMain.SelectedPage.AllowCancel = Not isProcessing
    End Sub

#End Region

End Class

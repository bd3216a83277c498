' Handlers for the wizard's settings and field-mapping pages. The shared settings pages restore
' saved values and validate paths, delimiter, record date, instrument, department and database
' according to the step 1 and step 2 choices kept in PersistedData. On the mapping page, each
' source column is a DataIntegrationWizardMappedField row in GridViewFileFields and the available
' targets are a List(Of MelriBexField) behind GridControlMelriBexFields. Mapping a target that
' does not allow several sources removes it from that list, and unmapping, clearing a row or
' resetting puts it back sorted by FieldName. A target whose Field is None counts as unmapped
' everywhere, which decides which button is enabled and whether the page may be left. Commit
' handlers copy delimiter and header choices into PersistedData.
Imports System.IO
Imports DataIntegrationWizard.POCO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraWizard
Imports DocuPro.Common.Core
Imports DocuPro.Common.Core.Extensions
Imports DocuPro.Common.Enums
Imports DocuPro.Common.Models
Imports DocuPro.Common.POCO
Imports DocuPro.Services

Partial Public Class WizardHostForm
    Inherits Form

#Region "Page Events - Shared Settings"

    ''' <summary>
    ''' Sets the page titles and, when a saved settings entry is selected, loads both settings pages
    ''' from persisted data here, since the second page's init does not load anything; the enabled
    ''' state is applied after loading.
    ''' </summary>
    Private Sub WizardPageSharedSettings_PageInit(sender As Object, e As EventArgs) Handles WizardPageSharedSettings1.PageInit
        WizardPageSharedSettings1.Text = BaseTitle
        WizardPageSharedSettings1.DescriptionText = $"{SecondaryTitle}: Settings"

        LabelConnection_SharedSettingsPage1.Text = $"Connected To: {ConnectionText}"

        'Load any saved settings
        If ComboBoxSavedSharedSettings.SelectedItem IsNot Nothing Then
            _LoadSharedSettingsPage1FieldsFromPersistedData()
            _LoadSharedSettingsPage2FieldsFromPersistedData()
        End If

        _SetSharedSettingsEnabledState()
    End Sub

    Private Sub WizardPageSharedSettings_PageValidating(sender As Object, e As WizardPageValidatingEventArgs) Handles WizardPageSharedSettings1.PageValidating
        ' The checks inside this block only run when moving forward. Each failing check sets Valid
        ' to False and passes its message through _AppendErrorText, so all problems show together.
        If e.Direction = Direction.Forward Then
            Select Case PersistedData.Step1Choice
                Case Enums.DataIntegrationWizardStep1Choice.ImagesOnly,
                     Enums.DataIntegrationWizardStep1Choice.ImagesAndData
                    ' Image choices need an images folder and a filename format. The first message
                    ' is assigned directly because no earlier check can have set ErrorText.
                    If String.IsNullOrWhiteSpace(TextBoxImageDirectory.Text) Then
                        e.Valid = False
                        e.ErrorText = "Please select the images folder"
                    End If

                    ' A selected value of 0 is treated as no format chosen.
                    If CInt(ComboBoxFilenameFormat.SelectedValue) = 0 Then
                        e.Valid = False
                        e.ErrorText = _AppendErrorText(e.ErrorText, "Please select the filename format")
                    End If

                Case Enums.DataIntegrationWizardStep1Choice.DataOnly,
                     Enums.DataIntegrationWizardStep1Choice.InstrumentImport,
                     Enums.DataIntegrationWizardStep1Choice.CitiesImport,
                     Enums.DataIntegrationWizardStep1Choice.SubdivisionsImport,
                     Enums.DataIntegrationWizardStep1Choice.TRSImport,
                     Enums.DataIntegrationWizardStep1Choice.CustomerImport,
                     Enums.DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments
                    ' Data-file choices need a file, a delimiter and, for Other, a non-blank
                    ' custom delimiter.
                    If String.IsNullOrWhiteSpace(TextBoxDataFile.Text) Then
                        e.Valid = False
                        e.ErrorText = _AppendErrorText(e.ErrorText, "Please select a data file")
                    End If

                    If Not RadioButtonCommaDelimiter.Checked AndAlso
                       Not RadioButtonPipeDelimiter.Checked AndAlso
                       Not RadioButtonTabDelimiter.Checked AndAlso
                       Not RadioButtonOtherDelimiter.Checked Then
                        e.Valid = False
                        e.ErrorText = _AppendErrorText(e.ErrorText, "Please select a delimiter")
                    End If

                    If RadioButtonOtherDelimiter.Checked AndAlso String.IsNullOrWhiteSpace(TextBoxOtherDelimiter.Text) Then
                        e.Valid = False
                        e.ErrorText = _AppendErrorText(e.ErrorText, "Please enter the data file delimiter.")
                    End If

                    ' The file check runs even when the path is blank, so an empty path reports
                    ' both "select a data file" and "does not exist".
                    If Not File.Exists(TextBoxDataFile.Text) Then
                        e.Valid = False
                        e.ErrorText = _AppendErrorText(e.ErrorText, "Selected data file does not exist")
                    End If
            End Select

            ' The record date and instrument are only required for CreateNew or
            ' UpdateIndexingOnExisting when step 1 is not one of the import choices or
            ' CreateReceipsFromDocuments.
            Select Case PersistedData.Step2Choice
                Case Enums.DataIntegrationWizardStep2Choice.CreateNew,
                     Enums.DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting
                    'This will be revisited depending on whether or not
                    'indexing is the case.
                    If PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.InstrumentImport AndAlso
                       PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.CitiesImport AndAlso
                       PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.SubdivisionsImport AndAlso
                       PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.TRSImport AndAlso
                       PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.CustomerImport AndAlso
                       PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                        If String.IsNullOrWhiteSpace(DateEditDefaultRecordDate.Text) Then
                            e.Valid = False
                            e.ErrorText = _AppendErrorText(e.ErrorText, "Please enter a default record date")
                        End If

                        ' Index 0 counts as no instrument. Index -1 with typed text is accepted as
                        ' a new instrument, while -1 with blank text is rejected.
                        If ComboBoxInstrument.SelectedIndex = 0 OrElse
                           (ComboBoxInstrument.SelectedIndex = -1 AndAlso String.IsNullOrWhiteSpace(ComboBoxInstrument.Text)) Then
                            e.Valid = False
                            e.ErrorText = _AppendErrorText(e.ErrorText, "Please select or add an instrument")
                        End If
                    End If
            End Select

            'Department is null if 'Step 1 Choice' is 'Instrument Import'
            'Step 2 choice could be Null if coming from Delete Instrument Type
            If PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.InstrumentImport AndAlso
               PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.CitiesImport AndAlso
               PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.SubdivisionsImport AndAlso
               PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.TRSImport AndAlso
               PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.CustomerImport AndAlso
               PersistedData.Step1Choice <> Enums.DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments AndAlso
               PersistedData.Step2Choice <> Enums.DataIntegrationWizardStep2Choice.Analysis AndAlso
               ComboBoxDepartmentSelection.SelectedIndex = 0 Then
                e.Valid = False
                e.ErrorText = _AppendErrorText(e.ErrorText, "Please select a department")
            End If

            If String.IsNullOrWhiteSpace(TextBoxOutputFileFolder.Text) Then
                e.Valid = False
                e.ErrorText = _AppendErrorText(e.ErrorText, "Please select a log file folder")
            End If

            ' A legal indexing type is only required while the choice is enabled; when it is
            ' disabled, no selection is needed.
            If RadioButtonLegalIndexingCityAndSubdivision.Enabled AndAlso
               Not RadioButtonLegalIndexingCityAndSubdivision.Checked AndAlso
               Not RadioButtonLegalIndexingSubdivisionOnly.Checked AndAlso
               Not RadioButtonLegalIndexingNoLegals.Checked AndAlso
               Not RadioButtonLegalIndexingNoCitiesOrSubdivisions.Checked Then
                e.Valid = False
                e.ErrorText = _AppendErrorText(e.ErrorText, "Please select the legal indexing type.")
            End If
        End If

        ' These database checks sit outside the forward-only block, so they also run when moving
        ' back, and a failed connection test or missing database blocks either direction.
        If DatabaseSettingsControlMain.SelectedDatabase IsNot Nothing Then
            If Not CheckDbConnection(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString) Then
                e.Valid = False
                e.ErrorText = _AppendErrorText(e.ErrorText, "Unable to connect to selected database.")
            End If
        End If

        ' A negative index means nothing is chosen in the database combo, whether or not
        ' SelectedDatabase is set.
        If DatabaseSettingsControlMain.ComboBoxDatabaseSelection.SelectedIndex < 0 Then
            e.Valid = False
            e.ErrorText = _AppendErrorText(e.ErrorText, "Please select a database.")
        End If
    End Sub

    Private Sub WizardPageSharedSettings1_PageCommit(sender As Object, e As EventArgs) Handles WizardPageSharedSettings1.PageCommit
        _PersistSharedSettingsPage1()
    End Sub

#End Region

#Region "Page Events - Shared Settings 2"

    Private Sub WizardPageSharedSettings2_PageInit(sender As Object, e As EventArgs) Handles WizardPageSharedSettings2.PageInit
        WizardPageSharedSettings2.Text = BaseTitle
        WizardPageSharedSettings2.DescriptionText = $"{SecondaryTitle}: Settings"

        LabelConnection_SharedSettingsPage2.Text = $"Connected To: {ConnectionText}"
    End Sub

    Private Sub WizardPageSharedSettings2_PageCommit(sender As Object, e As EventArgs) Handles WizardPageSharedSettings2.PageCommit
        _PersistSharedSettingsPage2()
    End Sub

#End Region

#Region "Field Mapping"

    ''' <summary>
    ''' Maps the focused source row to the focused target. It refuses when the row already has a
    ''' real target and the chosen target is single-source, and asks for a selection on both sides
    ''' when either row is missing.
    ''' </summary>
    Private Sub ButtonMapFields_Click(sender As Object, e As EventArgs) Handles ButtonMapFields.Click
        Dim rowHandle As Integer = GridViewFileFields.FocusedRowHandle
        Dim mappedField As DataIntegrationWizardMappedField = CType(GridViewFileFields.GetRow(rowHandle), DataIntegrationWizardMappedField)
        Dim selectedField As MelriBexField = CType(GridViewMelriBexFields.GetRow(GridViewMelriBexFields.FocusedRowHandle), MelriBexField)

        If mappedField IsNot Nothing AndAlso selectedField IsNot Nothing AndAlso
           mappedField.MappedMelriBexField IsNot Nothing AndAlso
           (mappedField.MappedMelriBexField.Field <> Enums.DataIntegrationWizardMelriBexFields.None AndAlso Not selectedField.AllowMappingFromMultipleSourceFields) Then
            MessageBox.Show(Me, "This field is already mapped.", "Unable to Map Field", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf mappedField IsNot Nothing AndAlso selectedField IsNot Nothing Then
            ' The row gets a new MelriBexField with the values copied, so it does not hold the
            ' same object that is shown in the target list.
            mappedField.MappedMelriBexField = New MelriBexField() With {
                .Field = selectedField.Field,
                .DataType = selectedField.DataType,
                .MaxLength = selectedField.MaxLength,
                .TableName = selectedField.TableName,
                .MelriBexFieldName = selectedField.MelriBexFieldName,
                .FieldName = selectedField.FieldName,
                .PropertyFieldName = selectedField.PropertyFieldName,
                .AllowMappingFromMultipleSourceFields = selectedField.AllowMappingFromMultipleSourceFields
            }

            ' Updates the grid cell so the row shows the new target name at once.
            GridViewFileFields.SetFocusedRowCellValue("MelriBexFieldName", mappedField.MappedMelriBexField.MelriBexFieldName)

            ' A single-source target leaves the available list once used, and reassigning the data
            ' source makes the grid show the shorter list. Multi-source targets stay available.
            If Not selectedField.AllowMappingFromMultipleSourceFields Then
                Dim melriBexFields As List(Of MelriBexField) = CType(GridControlMelriBexFields.DataSource, List(Of MelriBexField))
                melriBexFields.Remove(selectedField)
                GridControlMelriBexFields.DataSource = melriBexFields
                GridViewMelriBexFields.BestFitColumns()
            End If

            GridViewMelriBexFields.MoveFirst()
            GridViewMelriBexFields.Focus()

            GridViewFileFields.MoveLast()
            ' Focus moves to the next row so the user can map down the file; on the last row it
            ' stays put. For example, with 5 rows, handle 2 goes to 3 and handle 4 stays at 4.
            GridViewFileFields.FocusedRowHandle = If(rowHandle < GridViewFileFields.RowCount - 1, rowHandle + 1, rowHandle)
            GridViewFileFields.BestFitColumns()
        Else
            MessageBox.Show(Me, "Please select a field from both sides.", "Unable to Map Field", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Removes the focused row's mapping. Unlike mapping, focus stays on the same row afterwards.
    ''' </summary>
    Private Sub ButtonUnmap_Click(sender As Object, e As EventArgs) Handles ButtonUnmapField.Click
        Dim rowHandle As Integer = GridViewFileFields.FocusedRowHandle
        Dim mappedField As DataIntegrationWizardMappedField = CType(GridViewFileFields.GetRow(rowHandle), DataIntegrationWizardMappedField)

        Dim melriBexFields As List(Of MelriBexField) = CType(GridControlMelriBexFields.DataSource, List(Of MelriBexField))
        ' A real single-source target goes back into the available list, and the list is sorted
        ' again by FieldName.
        If mappedField.MappedMelriBexField.Field <> Enums.DataIntegrationWizardMelriBexFields.None AndAlso Not mappedField.MappedMelriBexField.AllowMappingFromMultipleSourceFields Then
            ' The row's own target object is added back rather than a copy.
            melriBexFields.Add(mappedField.MappedMelriBexField)
        End If
        ' OrderBy and ToList give a new sorted list, and that new list becomes the data source
        ' that later handlers cast and change.
        GridControlMelriBexFields.DataSource = melriBexFields.OrderBy(Function(field) field.FieldName).ToList()
        GridViewMelriBexFields.BestFitColumns()
        GridViewMelriBexFields.MoveFirst()
        GridViewMelriBexFields.Focus()

        mappedField.MappedMelriBexField = Nothing
        GridViewFileFields.MoveLast()
        GridViewFileFields.FocusedRowHandle = rowHandle
        GridViewFileFields.SetFocusedRowCellValue("MelriBexFieldName", String.Empty)
        GridViewFileFields.BestFitColumns()
    End Sub

    Private Sub GridViewFileFields_FocusedRowChanged(sender As Object, e As FocusedRowChangedEventArgs) Handles GridViewFileFields.FocusedRowChanged
        Dim mappedField As DataIntegrationWizardMappedField = CType(GridViewFileFields.GetRow(e.FocusedRowHandle), DataIntegrationWizardMappedField)
        ' Map is available only for rows with no real target (no mapping object or Field 0), and
        ' Unmap only for rows that have one.
        ButtonMapFields.Enabled = mappedField.MappedMelriBexField Is Nothing OrElse mappedField.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.None
        ButtonUnmapField.Enabled = mappedField.MappedMelriBexField IsNot Nothing AndAlso mappedField.MappedMelriBexField.Field <> Enums.DataIntegrationWizardMelriBexFields.None
    End Sub

    ''' <summary>
    ''' After confirmation, returns every real single-source target to the available list, clears
    ''' the mapping on every file row and moves both grids to their first row.
    ''' </summary>
    Private Sub ButtonResetFieldMappings_Click(sender As Object, e As EventArgs) Handles ButtonResetFieldMappings.Click
        Dim result As DialogResult = MessageBox.Show(Me, "Are you sure you want to reset and clear all mappings?", "Reset Mappings", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = DialogResult.Yes Then
            ' Index 0 in the saved mappings combo stands for no saved mapping being chosen.
            ComboBoxSavedFieldMappings.SelectedIndex = 0

            Dim melriBexFields As List(Of MelriBexField) = CType(GridControlMelriBexFields.DataSource, List(Of MelriBexField))
            ' The targets to return are read from PersistedData's mapped fields, while the rows
            ' that are cleared come from the file grid's data source.
            For Each mappedField As DataIntegrationWizardMappedField In PersistedData.MappedFieldSettings.MappedFields
                If mappedField.MappedMelriBexField IsNot Nothing AndAlso mappedField.MappedMelriBexField.Field <> Enums.DataIntegrationWizardMelriBexFields.None AndAlso
                   Not mappedField.MappedMelriBexField.AllowMappingFromMultipleSourceFields Then
                    melriBexFields.Add(mappedField.MappedMelriBexField)
                End If
            Next
            GridControlMelriBexFields.DataSource = melriBexFields.OrderBy(Function(item) item.FieldName).ToList()
            GridViewMelriBexFields.BestFitColumns()
            GridViewMelriBexFields.Focus()

            ' Every row's target is set to Nothing, not to a Field-0 placeholder.
            Dim fileFields As List(Of DataIntegrationWizardMappedField) = CType(GridControlFileFields.DataSource, List(Of DataIntegrationWizardMappedField))
            For Each fileField As DataIntegrationWizardMappedField In fileFields
                fileField.MappedMelriBexField = Nothing
            Next
            GridControlFileFields.DataSource = fileFields
            GridViewFileFields.BestFitColumns()
            GridViewFileFields.Focus()

            GridViewFileFields.MoveFirst()
            GridViewMelriBexFields.MoveFirst()
        End If
    End Sub

    ''' <summary>
    ''' Opens the save dialog with the current mapping name as its starting text, flags it as a
    ''' mapping save, and only saves when the dialog returns OK.
    ''' </summary>
    Private Sub ButtonSaveFieldMappings_Click(sender As Object, e As EventArgs) Handles ButtonSaveFieldMappings.Click
        Using saveForm As New SaveSettingsForm(ComboBoxSavedFieldMappings.Text)
            saveForm.IsForDataMappings = True
            saveForm.IsForSharedSettingsPage1 = False
            Dim result As DialogResult = saveForm.ShowDialog()
            If result = DialogResult.OK Then
                _SaveFieldMappings(saveForm.TextBoxSettingsSaveName.Text)
            End If
        End Using
    End Sub

    Private Sub ComboBoxSavedFieldMappings_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxSavedFieldMappings.SelectedIndexChanged
        ' Does nothing while the combo list is being filled or when the text is blank, so filling
        ' the list or choosing an empty entry does not load a file.
        If Not IsLoadingFieldMappingsList AndAlso Not String.IsNullOrWhiteSpace(ComboBoxSavedFieldMappings.Text) Then
            Dim dataDirectory As String = _GetDataDirectory()
            If Directory.Exists(dataDirectory) Then
                Dim dataDirectoryInfo As New DirectoryInfo(dataDirectory)
                ' Looks for files with the mapping prefix in the data directory and compares the
                ' name taken from each file name, ignoring case. Only the first match is loaded.
                For Each mappingFile As FileInfo In dataDirectoryInfo.GetFiles($"{field_mappings_prefix}*")
                    Dim mappingName As String = _GetFieldMappingNameFromFile(mappingFile.Name)
                    If mappingName.Equals(ComboBoxSavedFieldMappings.Text, StringComparison.OrdinalIgnoreCase) Then
                        Dim xml As String = File.ReadAllText(mappingFile.FullName)
                        Dim loadedSettings As MappedFieldSettings
                        Try
                            ' The file is first read as a MappedFieldSettings object. When
                            ' XmlSerializer throws InvalidOperationException, the same XML is read
                            ' again as a plain list of mapped fields and wrapped in new settings.
                            loadedSettings = XmlSerializerExtensions.FromXml(Of MappedFieldSettings)(xml)
                        Catch ex As InvalidOperationException
                            loadedSettings = New MappedFieldSettings()
                            loadedSettings.MappedFields = XmlSerializerExtensions.FromXml(Of List(Of DataIntegrationWizardMappedField))(xml)
                        End Try

                        ' Targets that come back null get an empty MelriBexField with Field 0.
                        ' Elsewhere a Field of 0 counts as unmapped: it is not returned to the
                        ' target list on reset, and it does not satisfy the page's mapping check.
                        For Each mappedField As DataIntegrationWizardMappedField In loadedSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField Is Nothing)
                            mappedField.MappedMelriBexField = New MelriBexField()
                        Next

                        _LoadSelectedMappedFields(loadedSettings)
                        Exit For
                    End If
                Next

                ' The focused row may now have a different mapping without focus moving, so the
                ' Map/Unmap buttons are set again with the same rule as the focus-change handler.
                Dim focusedField As DataIntegrationWizardMappedField = CType(GridViewFileFields.GetRow(GridViewFileFields.FocusedRowHandle), DataIntegrationWizardMappedField)
                ButtonMapFields.Enabled = focusedField.MappedMelriBexField Is Nothing OrElse focusedField.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.None
                ButtonUnmapField.Enabled = focusedField.MappedMelriBexField IsNot Nothing AndAlso focusedField.MappedMelriBexField.Field <> Enums.DataIntegrationWizardMelriBexFields.None
            End If
        End If
    End Sub

    Private Sub GridViewMelriBexFields_LostFocus(sender As Object, e As EventArgs) Handles GridViewMelriBexFields.LostFocus
        ' Copies the focused-row look into the hidden-selection look, so the selected target stays
        ' highlighted after focus moves to the other grid or a button.
        GridViewMelriBexFields.Appearance.HideSelectionRow.Assign(GridViewMelriBexFields.Appearance.FocusedRow)
    End Sub

    Private Sub GridViewFileFields_CustomRowCellEdit(sender As Object, e As CustomRowCellEditEventArgs) Handles GridViewFileFields.CustomRowCellEdit
        Dim view As GridView = CType(sender, GridView)
        ' In the commands column, rows with a blank FieldName get the disabled button editor and
        ' all other rows get the working one.
        If e.Column.Name.Equals(GridColumnCommands.Name, StringComparison.OrdinalIgnoreCase) Then
            Dim fieldName As String = view.GetRowCellValue(e.RowHandle, "FieldName").ToString()
            If String.IsNullOrWhiteSpace(fieldName) Then
                e.RepositoryItem = RepositoryItemButtonEditDisabledControls
            Else
                e.RepositoryItem = RepositoryItemButtonEditControls
            End If
        End If
    End Sub

    Private Sub GridViewFileFields_LostFocus(sender As Object, e As EventArgs) Handles GridViewFileFields.LostFocus
        ' Keeps the selected source row highlighted when the grid loses focus, in the same way as
        ' the target grid.
        GridViewFileFields.Appearance.HideSelectionRow.Assign(GridViewFileFields.Appearance.FocusedRow)
    End Sub

    Private Sub RepositoryItemButtonEditControls_Click(sender As Object, e As EventArgs) Handles RepositoryItemButtonEditControls.Click
        ' Handles the button inside the grid row. It does the same job as Unmap but adds a copy of
        ' the target and does not move the file grid's focus.
        Dim rowHandle As Integer = GridViewFileFields.FocusedRowHandle
        Dim mappedField As DataIntegrationWizardMappedField = CType(GridViewFileFields.GetRow(rowHandle), DataIntegrationWizardMappedField)

        ' Only a row that has a mapping is changed. A real single-source target is copied back
        ' into the available list before the row is cleared.
        If mappedField.MappedMelriBexField IsNot Nothing Then
            Dim melriBexFields As List(Of MelriBexField) = CType(GridControlMelriBexFields.DataSource, List(Of MelriBexField))
            If mappedField.MappedMelriBexField.Field <> Enums.DataIntegrationWizardMelriBexFields.None AndAlso Not mappedField.MappedMelriBexField.AllowMappingFromMultipleSourceFields Then
                melriBexFields.Add(New MelriBexField() With {
                    .Field = mappedField.MappedMelriBexField.Field,
                    .DataType = mappedField.MappedMelriBexField.DataType,
                    .MaxLength = mappedField.MappedMelriBexField.MaxLength,
                    .TableName = mappedField.MappedMelriBexField.TableName,
                    .MelriBexFieldName = mappedField.MappedMelriBexField.MelriBexFieldName,
                    .FieldName = mappedField.MappedMelriBexField.FieldName,
                    .PropertyFieldName = mappedField.MappedMelriBexField.PropertyFieldName
                })
            End If
            ' The list is sorted and rebound even when nothing was added, for example for a
            ' Field-0 placeholder or a multi-source target.
            GridControlMelriBexFields.DataSource = melriBexFields.OrderBy(Function(item) item.FieldName).ToList()
            GridViewMelriBexFields.BestFitColumns()
            GridViewMelriBexFields.Focus()

            mappedField.MappedMelriBexField = Nothing
            GridViewFileFields.SetFocusedRowCellValue("MelriBexFieldName", String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Picking a fixed delimiter clears the custom text, so a custom delimiter typed earlier does
    ''' not stay after switching to comma, tab or pipe.
    ''' </summary>
    Private Sub RadioButtonCommaDelimiter_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonCommaDelimiter.CheckedChanged
        If CType(sender, RadioButton).Checked Then
            TextBoxOtherDelimiter.Text = String.Empty
        End If
    End Sub

    Private Sub RadioButtonTabDelimiter_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTabDelimiter.CheckedChanged
        If CType(sender, RadioButton).Checked Then
            TextBoxOtherDelimiter.Text = String.Empty
        End If
    End Sub

    Private Sub RadioButtonPipeDelimiter_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonPipeDelimiter.CheckedChanged
        If CType(sender, RadioButton).Checked Then
            TextBoxOtherDelimiter.Text = String.Empty
        End If
    End Sub

#End Region

#Region "Page Events - Data File Settings"

    Private Sub WizardPageDataFileSettings_PageInit(sender As Object, e As EventArgs) Handles WizardPageDataFileSettings.PageInit
        WizardPageDataFileSettings.Text = BaseTitle
        WizardPageDataFileSettings.DescriptionText = $"{SecondaryTitle}: Data File Field Mapping"

        LabelConnection_DataFileSettings.Text = $"Connected To: {ConnectionText}"

        ToolTipMap.SetToolTip(ButtonMapFields, "Map Fields")
        ToolTipUnmap.SetToolTip(ButtonUnmapField, "Unmap Fields")

        'In future if data file source contains columns to match all fields, we 
        'won't clear or load on every entry into Field Mapping Page and just stick
        'with what is there or has been defaulted on first load.
        Dim clearAndRefresh As Boolean
        ' The source and target lists are rebuilt on the first visit, when the grid is empty, or
        ' after the data file options change. Otherwise the current mappings are kept when the
        ' page is entered again.
        If GridViewFileFields.DataRowCount = 0 Then
            clearAndRefresh = True
        ElseIf HaveDataOptionsChanged Then 'HaveDataOptionsChanged gets set in _ProcessAppStopForDataFile method
            MessageBox.Show(Me, "Source data file and/or options have changed. This will cause your data fields to be cleared and refreshed.", "Source File Changed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            clearAndRefresh = True
        End If

        If clearAndRefresh Then
            ' Old mappings and the saved mapping selection are cleared before the source columns
            ' and targets are reloaded, so no mapping from the old file remains.
            PersistedData.MappedFieldSettings.MappedFields.Clear()
            ComboBoxSavedFieldMappings.SelectedIndex = 0

            _LoadSourceFieldsFromFile()
            _LoadMelriBexFields()
        End If

        ' The flag is reset after each entry, so a later visit without changes does not clear the
        ' mappings again.
        HaveDataOptionsChanged = False
    End Sub


    Private Sub WizardPageDataFileSettings_PageValidating(sender As Object, e As WizardPageValidatingEventArgs) Handles WizardPageDataFileSettings.PageValidating
        If e.Direction = Direction.Forward Then
            Dim mappedFields = PersistedData.MappedFieldSettings.MappedFields
            ' At least one row must have a target whose Field is not None. For example, a loaded
            ' mapping where every target came back empty still fails, because those rows hold
            ' Field-0 placeholders.
            If Not mappedFields.Any(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field <> Enums.DataIntegrationWizardMelriBexFields.None) Then
                e.Valid = False
                e.ErrorText = "At least one field must be mapped to continue."
            End If
        End If
    End Sub

    Private Sub WizardPageDataFileSettings_PageCommit(sender As Object, e As EventArgs) Handles WizardPageDataFileSettings.PageCommit
        ' The first checked delimiter wins. The custom text is only stored for Other, and if no
        ' button is checked the stored delimiter is left unchanged; the header flag is always
        ' written.
        If RadioButtonCommaDelimiter.Checked Then
            PersistedData.DataIntegrationWizardDataFileSettings.Delimiter = DataFileDelimiter.Comma
        ElseIf RadioButtonTabDelimiter.Checked Then
            PersistedData.DataIntegrationWizardDataFileSettings.Delimiter = DataFileDelimiter.Tab
        ElseIf RadioButtonPipeDelimiter.Checked Then
            PersistedData.DataIntegrationWizardDataFileSettings.Delimiter = DataFileDelimiter.Pipe
        ElseIf RadioButtonOtherDelimiter.Checked Then
            PersistedData.DataIntegrationWizardDataFileSettings.Delimiter = DataFileDelimiter.Other
            PersistedData.DataIntegrationWizardDataFileSettings.CustomDelimiter = TextBoxOtherDelimiter.Text
        End If
        PersistedData.DataIntegrationWizardDataFileSettings.HasHeaderRow = CheckBoxFileHasHeaders.Checked
    End Sub

#End Region

#Region "Page Events - Completion"

    ''' <summary>
    ''' Runs the validation routine when the user asks for it on the completion page.
    ''' </summary>
    Private Sub ButtonCompletionValidate_Click(sender As Object, e As EventArgs) Handles ButtonCompletionValidate.Click
        _PerformValidation()
    End Sub

#End Region

End Class

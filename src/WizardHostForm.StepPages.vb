' Handles the first two pages of a DevExpress wizard and reloads saved shared settings. Page 1
' picks the kind of import, and page 2 picks the action for that kind. Each page has an init, a
' forward-only validate and a commit handler, and the commits store the choices in PersistedData
' along with the titles BaseTitle and SecondaryTitle. Page 2 reads Step1Choice, so page 1's commit
' must run before page 2's init and validation. Picking a name in the shared-settings combo reads
' matching files from the data directory into PersistedData and then copies them into the page
' fields.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Events
Imports DataIntegrationWizard.POCO
Imports DevExpress.Utils.DragDrop
Imports DevExpress.Utils.Filtering
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Localization
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraWizard
Imports DocuPro.Common.Core
Imports DocuPro.Common.Core.Extensions
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Enums
Imports DocuPro.Services
Imports DocuProUtilities
Imports Utilities.Classes.Core
Imports System.Data.Entity
Imports Utilities.Classes
Imports System.Threading

Partial Public Class WizardHostForm
    Inherits System.Windows.Forms.Form

#Region " Private Members "

    ''' <summary>
    ''' Set only by the page 1 commit, to a label for the chosen kind of import; the page 2 commit
    ''' sets SecondaryTitle to match the chosen action.
    ''' </summary>
    Private Property BaseTitle As String
    ''' <summary>
    ''' Gives an empty string while no database is selected; otherwise, for a database named Main on
    ''' server S1 with database D1, it gives "Main (Server: S1, Database: D1)".
    ''' </summary>
    Private ReadOnly Property ConnectionText As String
        Get
            Dim result As String = String.Empty
            If DatabaseSettingsControlMain.SelectedDatabase IsNot Nothing Then
                result = $"{DatabaseSettingsControlMain.SelectedDatabase.Name} (Server: {DatabaseSettingsControlMain.SelectedDatabase.Server}, Database: {DatabaseSettingsControlMain.SelectedDatabase.Database})"
            End If

            Return result

        End Get
    End Property
    ''' <summary>
    ''' While True, ComboBoxSavedSharedSettings_SelectedIndexChanged does nothing, so refilling the
    ''' combo list does not load a setting as a side effect.
    ''' </summary>
    Property IsLoadingSharedSettingsList As Boolean
    Property IsLoadingFieldMappingsList As Boolean
    Property IsValidating As Boolean
    Property SecondaryTitle As String
    ''' <summary>
    ''' Created once in the constructor. The step commits and the shared-settings loader then write
    ''' into it, and later wizard pages read the choices back from it.
    ''' </summary>
    Private Property PersistedData As DataIntegrationWizard.POCO.DataIntegrationWizardSettings
    Private Property WasValidated As Boolean
    ''' <summary>
    ''' Set to True whenever a saved page 1 setting, or an old-format setting, is loaded into the
    ''' fields.
    ''' </summary>
    Private Property HaveDataOptionsChanged As Boolean
    Private Property StartTime As DateTime
    Private Property EndTime As DateTime

    ''' <summary>
    ''' Builds one case-insensitive dictionary per subdivision. The keys are the mapped MelriBex
    ''' field names. Only SubdivisionName and SubdivisionCode are filled; other mapped fields are
    ''' left out. With no mappings, each subdivision yields an empty dictionary. If two mappings
    ''' share a field name, the last one wins.
    ''' </summary>
    Private existingSubdivisionsRecordsProvider As Func(Of List(Of Dictionary(Of String, Object))) =
        Function()
            ' A new service is built on every call from the selected database's connection string,
            ' so a database must already be selected when this provider is invoked.
            Dim legalsService As New LegalsService(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            Dim subdivisions As List(Of SubdivisionEntity) = legalsService.GetAllSubdivisionEntities()
            Dim records As New List(Of Dictionary(Of String, Object))
            ' The list keeps the order given by GetAllSubdivisionEntities, and it gets exactly one
            ' dictionary per subdivision, even an empty one.
            For Each subdivision As SubdivisionEntity In subdivisions
                Dim record As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                ' All mapped fields are scanned for each subdivision. With 3 subdivisions and 5
                ' mappings, where only one maps SubdivisionName, the result is 3 dictionaries that
                ' each hold one key.
                For Each mappedField As DataIntegrationWizardMappedField In PersistedData.MappedFieldSettings.MappedFields
                    If mappedField.MappedMelriBexField IsNot Nothing Then
                        Dim fieldName As String = mappedField.MappedMelriBexField.MelriBexFieldName
                        Select Case mappedField.MappedMelriBexField.Field
                            Case DataIntegrationWizardMelriBexFields.SubdivisionName
                                record(fieldName) = subdivision.Name
                            Case DataIntegrationWizardMelriBexFields.SubdivisionCode
                                record(fieldName) = subdivision.Code
                        End Select
                    End If
                Next
                records.Add(record)
            Next
            Return records
        End Function

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Wizard entry point
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Captures the synchronization context of the thread building the form, before the event
        ' subscriptions below are made through AppEvents.
        AppEvents.Initialize(System.Threading.SynchronizationContext.Current)

        ' The window title shows the file version of the running assembly, plus the ClickOnce
        ' deployment version when there is one.
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(asm.Location)
        Dim strAppVer As String = fvi.FileVersion
        Dim deploymentStr As String = "Running Locally"
        ' CurrentDeployment throws when the app is not network-deployed, so it is read only behind
        ' this check; a local run keeps "Running Locally".
        If (System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed) Then
            deploymentStr = System.Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString()
        End If
        Me.Text = $"Data Integration Wizard v{strAppVer} (Deployment Version: {deploymentStr})"
        ' Add any initialization after the InitializeComponent() call.
        PersistedData = New DataIntegrationWizard.POCO.DataIntegrationWizardSettings

        ' Setup app-wide connection change
        AppEvents.DocuProEventAggregator _
                .GetEvent(Of Utilities.Events.DatabaseSelectionChanged) _
                .Subscribe(AddressOf Handle_DatabaseChanged)

        ' Setup progress updates
        AppEvents.DocuProEventAggregator.GetEvent(Of DataIntegrationWizard.Events.ImageProcessed).Subscribe(AddressOf Handle_image_processed)

        'bind configured list of departments
        _LoadDepartments()

        ' Fills the lists behind the wizard's selections before any page is shown.
        _LoadInstruments()

        'bind saved shared settings
        _LoadSharedSettings("")

        _LoadSavedMappings("")

        _LoadFileNameFormats()

        ' The startup event is logged only when a database is already selected at construction
        ' time.
        If DatabaseSettingsControlMain.SelectedDatabase IsNot Nothing Then
            'updates to go to log file and DB
            _WriteEventLog("Started Data Integration Wizard", EventLogEntryType.Information)

        End If
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Only forward moves are checked, so Back always works. Moving forward fails when none of the
    ''' ten step 1 radio buttons is checked.
    ''' </summary>
    Private Sub WizardPageStep1_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPageStep1.PageValidating
        If e.Direction = Direction.Forward Then
            If (RadioButtonStep1DataOnly.Checked = False) AndAlso (RadioButtonStep1ImagesOnly.Checked = False) AndAlso (RadioButtonStep1ImagesAndData.Checked = False) AndAlso (Not RadioButtonInstrumentImport.Checked) AndAlso (Not RadioButtonCitiesImport.Checked) AndAlso (Not RadioButtonSubdivisionsImport.Checked) AndAlso (Not RadioButtonTRSImport.Checked) AndAlso (Not RadioButtonCustomerImport.Checked) AndAlso (Not RadioButtonDataWithImageMapping.Checked) AndAlso (Not RadioButtonCreateReceipts.Checked) Then
                e.Valid = False
                e.ErrorText = "Please make a selection"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the checked radio button into Step1Choice and BaseTitle. The first checked button in
    ''' this chain wins. If none is checked, nothing is written, but validation blocks going forward
    ''' in that case.
    ''' </summary>
    Private Sub WizardPageStep1_PageCommit(sender As Object, e As EventArgs) Handles WizardPageStep1.PageCommit
        If RadioButtonStep1ImagesOnly.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly
            BaseTitle = "Images Only"
        ElseIf RadioButtonStep1DataOnly.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataOnly
            BaseTitle = "Data Only"
        ElseIf RadioButtonDataWithImageMapping.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataFileWithMappedImages
            BaseTitle = "Data File with Image Mappings"

        ElseIf RadioButtonStep1ImagesAndData.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndData
            BaseTitle = "Images & Data"
        ElseIf RadioButtonInstrumentImport.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport
            BaseTitle = "Instrument Import"
        ElseIf RadioButtonCitiesImport.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport
            BaseTitle = "Cities Import"
        ElseIf RadioButtonSubdivisionsImport.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport
            BaseTitle = "Subdivisions Import"
        ElseIf RadioButtonTRSImport.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport
            BaseTitle = "TRS Import"
        ElseIf RadioButtonCustomerImport.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport
            BaseTitle = "Customer Import"
        ElseIf RadioButtonCreateReceipts.Checked = True Then
            PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments
            BaseTitle = "Create Receipts from Documents"
        End If
    End Sub

    ''' <summary>
    ''' All three choice groups start hidden; page 2's init shows the one that fits the step 1
    ''' choice.
    ''' </summary>
    Private Sub WizardPageStep1_PageInit(sender As Object, e As EventArgs) Handles WizardPageStep1.PageInit
        GroupBoxImagesOnlyChoices.Visible = False
        GroupBoxDataOnlyChoices.Visible = False
        GroupBoxImagesAndDataChoices.Visible = False
    End Sub

    ''' <summary>
    ''' The data-only group box is shared by DataOnly, DataFileWithMappedImages and all the import
    ''' kinds. Each branch therefore resets that group's Enabled, Checked and label state that an
    ''' earlier choice may have changed.
    ''' </summary>
    Private Sub WizardPageStep2_PageInit(sender As Object, e As EventArgs) Handles WizardPageStep2.PageInit
        If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly Then
            GroupBoxImagesOnlyChoices.Visible = True
            GroupBoxDataOnlyChoices.Visible = False
            GroupBoxImagesAndDataChoices.Visible = False
            WizardPageStep2.DescriptionText = "Images Only"
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataOnly Then
            GroupBoxImagesOnlyChoices.Visible = False
            GroupBoxDataOnlyChoices.Visible = True
            GroupBoxImagesAndDataChoices.Visible = False
            ' These are re-enabled because going back and picking a mapped-image or import choice
            ' disables them.
            RadioButtonDataOnlyUpdateIndexingOnExisting.Enabled = True
            RadioButtonDataOnlyPermanentlyDelete.Enabled = True
            RadioButtonDataOnlyAnalyze.Enabled = True
            WizardPageStep2.DescriptionText = "Data Only"
            ' The import branches rename this button, so DataOnly puts the document wording back.
            RadioButtonDataOnlyCreateNew.Text = "Create New Documents"

        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataFileWithMappedImages Then
            GroupBoxImagesOnlyChoices.Visible = False
            GroupBoxDataOnlyChoices.Visible = True
            GroupBoxImagesAndDataChoices.Visible = False
            ' A data file with mapped images allows only Create New. The other data-only actions
            ' are disabled and their Checked state is cleared here.
            RadioButtonDataOnlyUpdateIndexingOnExisting.Enabled = False
            RadioButtonDataOnlyPermanentlyDelete.Enabled = False
            RadioButtonDataOnlyAnalyze.Enabled = False
            RadioButtonDataOnlyUpdateIndexingOnExisting.Checked = False
            RadioButtonDataOnlyPermanentlyDelete.Checked = False
            RadioButtonDataOnlyAnalyze.Checked = False
            WizardPageStep2.DescriptionText = "Data Only (With Image mappings)"
            RadioButtonDataOnlyCreateNew.Text = "Create New Documents"

        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndData Then
            GroupBoxImagesOnlyChoices.Visible = False
            GroupBoxDataOnlyChoices.Visible = False
            GroupBoxImagesAndDataChoices.Visible = True
            ' The data-only buttons are disabled although their group is hidden, so an earlier
            ' data-only selection is not offered again.
            RadioButtonDataOnlyUpdateIndexingOnExisting.Enabled = False
            RadioButtonDataOnlyPermanentlyDelete.Enabled = False
            RadioButtonDataOnlyAnalyze.Enabled = False
            WizardPageStep2.DescriptionText = "Data & Images"
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
            ' The import kinds reuse the data-only group, and only the create-new label and page
            ' description change for each kind.
            If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport Then
                WizardPageStep2.DescriptionText = "Instrument Import"
                RadioButtonDataOnlyCreateNew.Text = "Import New Instruments"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport Then
                WizardPageStep2.DescriptionText = "Cities Import"
                RadioButtonDataOnlyCreateNew.Text = "Import New Cities"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                WizardPageStep2.DescriptionText = "Subdivisions Import"
                RadioButtonDataOnlyCreateNew.Text = "Import New Subdivisions"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport Then
                WizardPageStep2.DescriptionText = "TRS Import"
                RadioButtonDataOnlyCreateNew.Text = "Import New TRS Records"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport Then
                WizardPageStep2.DescriptionText = "Customer Import"
                RadioButtonDataOnlyCreateNew.Text = "Import New Customers"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                WizardPageStep2.DescriptionText = "Create Receipts from Documents"
                RadioButtonDataOnlyCreateNew.Text = "Create Receipts"
            End If
            GroupBoxImagesOnlyChoices.Visible = False
            GroupBoxDataOnlyChoices.Visible = True
            GroupBoxImagesAndDataChoices.Visible = False
            ' Create New, Update and Delete are cleared, while Analyze stays enabled and keeps its
            ' Checked state, so a previous Analyze pick can still be selected when the page opens.
            RadioButtonDataOnlyCreateNew.Checked = False
            RadioButtonDataOnlyUpdateIndexingOnExisting.Enabled = False
            RadioButtonDataOnlyPermanentlyDelete.Enabled = False
            RadioButtonDataOnlyAnalyze.Enabled = True
            RadioButtonDataOnlyUpdateIndexingOnExisting.Checked = False
            RadioButtonDataOnlyPermanentlyDelete.Checked = False

        End If
    End Sub

    ''' <summary>
    ''' Checks only the radio buttons visible for the stored Step1Choice; the page is invalid only
    ''' when none of them is checked. Back is never blocked.
    ''' </summary>
    Private Sub WizardPageStep2_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPageStep2.PageValidating
        If e.Direction = Direction.Forward Then
            If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly Then
                If (RadioButtonImagesOnlyCreateNew.Checked = False) AndAlso (RadioButtonImagesOnlyAttachToExistingDocuments.Checked = False) AndAlso (RadioButtonImagesOnlyAnalyze.Checked = False) AndAlso (RadioButtonImagesOnlyDeleteExistingAndAddNew.Checked = False) Then
                    e.Valid = False
                    e.ErrorText = "Please make a selection"
                End If
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataOnly OrElse PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataFileWithMappedImages Then
                ' DataFileWithMappedImages uses the same four buttons, but its init disables and
                ' clears all except Create New, so in practice only Create New can pass.
                If (RadioButtonDataOnlyCreateNew.Checked = False) AndAlso (RadioButtonDataOnlyUpdateIndexingOnExisting.Checked = False) AndAlso (RadioButtonDataOnlyPermanentlyDelete.Checked = False) AndAlso (RadioButtonDataOnlyAnalyze.Checked = False) Then
                    e.Valid = False
                    e.ErrorText = "Please make a selection"
                End If
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndData Then
                'ImagesAndData has: CreateNew, UpdateIndexingOnExistingAndAttach, Analyze
                If (RadioButtonImagesAndDataCreateNew.Checked = False) AndAlso (RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.Checked = False) AndAlso (RadioButtonImagesAndDataAnalyze.Checked = False) Then
                    e.Valid = False
                    e.ErrorText = "Please make a selection"
                End If
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport OrElse
                    PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport OrElse
                PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport OrElse
                    PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport OrElse
                    PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport OrElse PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                ' Update and Delete are disabled and unchecked by page 2's init for these kinds,
                ' so only Create New or Analyze can satisfy the page.
                If (RadioButtonDataOnlyCreateNew.Checked = False) AndAlso (RadioButtonDataOnlyAnalyze.Checked = False) Then
                    e.Valid = False
                    e.ErrorText = "Please make a selection"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the checked button of the visible group to Step2Choice and SecondaryTitle. Each
    ''' Step1Choice branch reads only its own group's buttons.
    ''' </summary>
    Private Sub WizardPageStep2_PageCommit(sender As Object, e As EventArgs) Handles WizardPageStep2.PageCommit
        'instrument import uses the same as data only options
        If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly Then
            If RadioButtonImagesOnlyCreateNew.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
                SecondaryTitle = "Create New"
            ElseIf RadioButtonImagesOnlyAttachToExistingDocuments.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.AttachToExistingDocuments
                SecondaryTitle = "Attach Images to Existing Documents"
            ElseIf RadioButtonImagesOnlyDeleteExistingAndAddNew.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.RemoveExistingImagesAndReplaceWithNewImages
                SecondaryTitle = "Remove Existing Images & Update With Provided Images"
            ElseIf RadioButtonImagesOnlyAnalyze.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis
                SecondaryTitle = "Analyze Images"
            End If
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataOnly OrElse PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataFileWithMappedImages Then
            If RadioButtonDataOnlyCreateNew.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
                SecondaryTitle = "Create New Documents"
            ElseIf RadioButtonDataOnlyUpdateIndexingOnExisting.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting
                SecondaryTitle = "Update Indexing on Existing Documents"
            ElseIf RadioButtonDataOnlyPermanentlyDelete.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.PermanentlyDelete
                SecondaryTitle = "Permanently Delete"
            ElseIf RadioButtonDataOnlyAnalyze.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis
                SecondaryTitle = "Analyze Data"
            End If
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndData Then
            If RadioButtonImagesAndDataCreateNew.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
                SecondaryTitle = "Create New Documents"
            ElseIf RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingAndAttachImagesToExistingDocuments
                SecondaryTitle = "Update Indexing & Attach Images to Existing Documents"
            ElseIf RadioButtonImagesAndDataAnalyze.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis
                SecondaryTitle = "Analyze Data"
            End If
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
            ' For the import kinds, anything other than Create New becomes Analysis, because
            ' validation allowed only those two options.
            If RadioButtonDataOnlyCreateNew.Checked = True Then
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
            Else
                PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis
            End If
            ' The title depends only on the kind of import, so it reads the same whether Create
            ' New or Analysis was chosen.
            If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport Then
                SecondaryTitle = "Import New Instruments"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport Then
                SecondaryTitle = "Import New Cities"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                SecondaryTitle = "Import New Subdivisions"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport Then
                SecondaryTitle = "Import New TRS Records"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport Then
                SecondaryTitle = "Import New Customers"
            ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                SecondaryTitle = "Create Receipts from Documents"
            End If

        End If
    End Sub

    ''' <summary>
    ''' The dialog starts with the combo's current name. On OK, both page 1 and page 2 settings are
    ''' saved under the name typed in the dialog; on Cancel nothing is saved.
    ''' </summary>
    Private Sub ButtonSaveSharedSettingsPage1_Click(sender As Object, e As EventArgs) Handles ButtonSaveSharedSettingsPage1.Click
        Using saveForm As New SaveSettingsForm(ComboBoxSavedSharedSettings.Text)
            saveForm.IsForDataMappings = False
            saveForm.IsForSharedSettingsPage1 = True
            saveForm.IsForSharedSettingsPage2 = False
            Dim result As DialogResult = saveForm.ShowDialog()
            If result = DialogResult.OK Then
                ' Page 1 is saved before page 2, and both use the same name, so the loader can
                ' later find the two files by that one name.
                _SaveSharedSettingsPage1(saveForm.TextBoxSettingsSaveName.Text)
                _SaveSharedSettingsPage2(saveForm.TextBoxSettingsSaveName.Text)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' No dialog is shown; page 2 is saved under whatever name the shared-settings combo shows
    ''' right now.
    ''' </summary>
    Private Sub ButtonSaveSharedSettingsPage2_Click(sender As Object, e As EventArgs) Handles ButtonSaveSharedSettingsPage2.Click
        _SaveSharedSettingsPage2(ComboBoxSavedSharedSettings.Text)
    End Sub

    Private Sub ButtonSelectDataFile_Click(sender As Object, e As EventArgs) Handles ButtonSelectDataFile.Click
        ' The text box changes only on OK, so Cancel keeps the previously chosen data file.
        Dim result As DialogResult = OpenFileDialogMain.ShowDialog()
        If result = DialogResult.OK Then
            TextBoxDataFile.Text = OpenFileDialogMain.FileName
        End If
    End Sub

    Private Sub ButtonSelectImageFolder_Click(sender As Object, e As EventArgs) Handles ButtonSelectImageFolder.Click
        ' The browser opens at the current folder only when that text is a folder that exists;
        ' otherwise its start path is cleared.
        If Not String.IsNullOrWhiteSpace(TextBoxImageDirectory.Text) AndAlso Directory.Exists(TextBoxImageDirectory.Text) Then
            FolderBrowserDialogMain.SelectedPath = TextBoxImageDirectory.Text
        Else
            FolderBrowserDialogMain.SelectedPath = String.Empty
        End If
        Dim result As DialogResult = FolderBrowserDialogMain.ShowDialog()
        If result = DialogResult.OK Then
            TextBoxImageDirectory.Text = FolderBrowserDialogMain.SelectedPath
        End If
    End Sub

    Private Sub ButtonSelectLogFolder_Click(sender As Object, e As EventArgs) Handles ButtonSelectLogFolder.Click
        ' Same start-folder rule as the image folder button, applied to the output folder text
        ' box.
        If Not String.IsNullOrWhiteSpace(TextBoxOutputFileFolder.Text) AndAlso Directory.Exists(TextBoxOutputFileFolder.Text) Then
            FolderBrowserDialogMain.SelectedPath = TextBoxOutputFileFolder.Text
        Else
            FolderBrowserDialogMain.SelectedPath = String.Empty
        End If
        Dim result As DialogResult = FolderBrowserDialogMain.ShowDialog()
        If result = DialogResult.OK Then
            TextBoxOutputFileFolder.Text = FolderBrowserDialogMain.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Loads the named shared setting. Page 1 and page 2 files are matched by file prefix and by a
    ''' case-insensitive name, and the first match of each wins. Old single-file settings are tried
    ''' only when no page 1 file matched.
    ''' </summary>
    Private Sub ComboBoxSavedSharedSettings_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxSavedSharedSettings.SelectedIndexChanged
        Dim dataDirectory As String
        Dim dataFolder As DirectoryInfo
        Dim settingName As String
        Dim foundPage1 As Boolean = False
        ' A blank name or a list refill skips loading entirely, so the current field values stay.
        If Not IsLoadingSharedSettingsList AndAlso Not String.IsNullOrWhiteSpace(ComboBoxSavedSharedSettings.Text) Then
            dataDirectory = _GetDataDirectory()
            ' When the data directory is missing, nothing is loaded and the fields keep their
            ' values.
            If Directory.Exists(dataDirectory) Then
                dataFolder = New DirectoryInfo(dataDirectory)
                For Each page1File As FileInfo In dataFolder.GetFiles($"{shared_settings_page_1_prefix}*")
                    settingName = _GetSharedSettingNameFromFile(page1File.Name, shared_settings_page_1_prefix)
                    If settingName.Equals(ComboBoxSavedSharedSettings.Text, StringComparison.OrdinalIgnoreCase) Then
                        ' The old root tag SharedSettings is renamed before deserializing, so
                        ' files that still use the old root are read the same way as new ones.
                        Dim page1Xml As String = File.ReadAllText(page1File.FullName).Replace("<SharedSettings>", "<DataIntegrationWizardSharedSettings>").Replace("</SharedSettings>", "</DataIntegrationWizardSharedSettings>")
                        PersistedData.SharedSettingsPage1 = page1Xml.FromXml(Of DataIntegrationWizardSharedSettingsPage1)()
                        foundPage1 = True
                        ' The fields are filled from PersistedData only after the XML has been
                        ' deserialized into it.
                        _LoadSharedSettingsPage1FieldsFromPersistedData()
                        HaveDataOptionsChanged = True
                        Exit For
                    End If
                Next

                ' This scan runs even when no page 1 file matched; the old-format branch below can
                ' then overwrite the page 2 result.
                For Each page2File As FileInfo In dataFolder.GetFiles($"{shared_settings_page_2_prefix}*")
                    settingName = _GetSharedSettingNameFromFile(page2File.Name, shared_settings_page_2_prefix)
                    If settingName.Equals(ComboBoxSavedSharedSettings.Text, StringComparison.OrdinalIgnoreCase) Then
                        Dim page2Xml As String = File.ReadAllText(page2File.FullName).Replace("<SharedSettings>", "<DataIntegrationWizardSharedSettings>").Replace("</SharedSettings>", "</DataIntegrationWizardSharedSettings>")
                        PersistedData.SharedSettingsPage2 = page2Xml.FromXml(Of DataIntegrationWizardSharedSettingsPage2)()
                        _LoadSharedSettingsPage2FieldsFromPersistedData()
                        Exit For
                    End If
                Next

                ' The old format stored both pages in one file, so the same XML is deserialized
                ' twice, once for each page type.
                If Not foundPage1 Then
                    For Each oldFile As FileInfo In dataFolder.GetFiles($"{shared_settings_old_prefix}*")
                        settingName = _GetSharedSettingNameFromFile(oldFile.Name, shared_settings_old_prefix)
                        If settingName.Equals(ComboBoxSavedSharedSettings.Text, StringComparison.OrdinalIgnoreCase) Then
                            Dim oldXml As String = File.ReadAllText(oldFile.FullName).Replace("<SharedSettings>", "<DataIntegrationWizardSharedSettings>").Replace("</SharedSettings>", "</DataIntegrationWizardSharedSettings>")
                            ' This check ignores case, but the Replace is case-sensitive and
                            ' renames every occurrence. For example, a root
                            ' DataIntegrationWizardSharedSettings becomes
                            ' DataIntegrationWizardSharedSettingsPage1 in both the opening and the
                            ' closing tag.
                            If oldXml.ToLower().Contains("dataintegrationwizardsharedsettings") AndAlso Not oldXml.ToLower().Contains("dataintegrationwizardsharedsettingspage1") Then
                                oldXml = oldXml.Replace("DataIntegrationWizardSharedSettings", "DataIntegrationWizardSharedSettingsPage1")
                            End If
                            PersistedData.SharedSettingsPage1 = oldXml.FromXml(Of DataIntegrationWizardSharedSettingsPage1)()
                            ' After the step above, a file with no Page2 name has its Page1 names
                            ' switched to Page2, so the second deserialization targets the page 2
                            ' type.
                            If oldXml.Contains("DataIntegrationWizardSharedSettingsPage1") AndAlso Not oldXml.Contains("DataIntegrationWizardSharedSettingsPage2") Then
                                oldXml = oldXml.Replace("DataIntegrationWizardSharedSettingsPage1", "DataIntegrationWizardSharedSettingsPage2")
                            End If
                            PersistedData.SharedSettingsPage2 = oldXml.FromXml(Of DataIntegrationWizardSharedSettingsPage2)()
                            ' Both pages' fields are refreshed only after both objects have been
                            ' read from the single old file.
                            _LoadSharedSettingsPage1FieldsFromPersistedData()
                            _LoadSharedSettingsPage2FieldsFromPersistedData()
                            HaveDataOptionsChanged = True
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
    End Sub

#End Region

End Class

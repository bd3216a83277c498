' Starts and finishes the wizard's last step: the process run, the completion page's initial
' state, cancel, finish and close handling, page skipping for images-only runs, the progress text
' and the cleanup after the background worker ends. A process click marks the page busy, sets up
' `_integrationWorker` and the progress bar, then picks a path from the two persisted step
' choices. Analysis starts the worker at once with the selected database's connection string;
' every other listed pairing goes through `_CheckIfValidatedBeforeProcessing`. When the worker
' completes, its handlers are detached and the page's buttons are restored. The handlers share
' `PersistedData`, `_integrationWorker`, `WasValidated` and `IsValidating`.
Imports System.ComponentModel
Imports DataIntegrationWizard.Controls.WizardControl
Imports DataIntegrationWizard.Core
Imports DataIntegrationWizard.POCO
Imports DataIntegrationWizard.Services
Imports DevExpress.XtraWizard
Imports DocuPro.Common
Imports DocuPro.Common.Classes.Utilities
Imports DocuPro.Common.Core
Imports DocuPro.Services
Imports DocuPro.Services.Classes.AccountService
Imports DocuPro.Services.Classes.DocumentService
Imports DocuPro.Services.Classes.EntitiesService
Imports DocuPro.Services.Classes.ProductionSetService
Imports DocuProDbContext
Imports DataIntegrationWizard.Classes
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Events
Imports DataIntegrationWizard.Interfaces
Imports DataIntegrationWizard.Classes.Utilities
Imports Utilities.Classes.Core

Partial Public Class WizardHostForm

    Inherits System.Windows.Forms.Form

#Region "Completion Button Handlers"

    ''' <summary>
    ''' Handles the Click event of the ButtonCompletionProcess control.
    ''' Pulls in the parameters for user preference related to processing type selected on first page.  Additionally, checks for validation against the utility settings.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub ButtonCompletionProcess_Click(
        sender As Object,
        e As EventArgs) _
        Handles ButtonCompletionProcess.Click

        _WriteEventLog("Entering ButtonCompletionProcess_Click Event Handler", EventLogEntryType.Information)

        ' Cleared before the worker is set up, so anything that reads this flag during the run
        ' that follows sees a processing run rather than a validation run.
        IsValidating = False

        ' Only Analysis gets its own status text; every other second-step choice shows
        ' "Processing...".
        If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis Then
            LabelStatus.Text = "Analyzing..."
        Else
            LabelStatus.Text = "Processing..."
        End If

        ' Puts the page's controls into their processing state before any work starts;
        ' `IntegrationWorker_RunWorkerCompleted` later re-enables the process and validate
        ' buttons.
        _SetCompletionStepProcessingControlState(True)

        _WriteEventLog("Variable initialization complete", EventLogEntryType.Information)

        ' The worker must be initialized on every click, before the Select below calls
        ' `RunWorkerAsync`. The completion handler removes its DoWork, ProgressChanged and
        ' RunWorkerCompleted handlers, so reusing the previous worker would run with nothing
        ' attached.
        _InitializeIntegrationWorker()

        _WriteEventLog("_integrationWorker initialization complete", EventLogEntryType.Information)

        _InitializeProgressBar()

        ' For each first-step choice, Analysis starts the worker straight away and skips the
        ' validation check, while the other listed second-step choices go through
        ' `_CheckIfValidatedBeforeProcessing`. A pairing not listed under its first-step choice
        ' starts no work.
        Select Case PersistedData.Step1Choice
            Case DataIntegrationWizardStep1Choice.DataOnly
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Data Only, Create New Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting
                        _WriteEventLog("Beginning Data Only, Update Indexing on Existing Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Data Only Analysis", EventLogEntryType.Information)

                        ' The connection string becomes the worker's `e.Argument` in DoWork, so
                        ' the run uses the database selected at the moment of the click.
                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                    Case DataIntegrationWizardStep2Choice.PermanentlyDelete
                        _WriteEventLog("Beginning Data Only, Permanently Delete Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                End Select
            Case DataIntegrationWizardStep1Choice.DataFileWithMappedImages
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Data With Mapped Images, Create New Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting
                        _WriteEventLog("Beginning Data With Mapped Images, Update Indexing on Existing Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Data With Mapped Images Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                    Case DataIntegrationWizardStep2Choice.PermanentlyDelete
                        _WriteEventLog("Beginning Data With Mapped Images, Permanently Delete Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                End Select
            ' Images & Data uses `UpdateIndexingAndAttachImagesToExistingDocuments` rather than
            ' `UpdateIndexingOnExisting`, and it has no permanent-delete branch.
            Case DataIntegrationWizardStep1Choice.ImagesAndData
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Images & Data, Create New Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.UpdateIndexingAndAttachImagesToExistingDocuments
                        _WriteEventLog("Beginning Images & Data, Update Indexing on Existing Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Images & Data Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                End Select
            ' Images Only is the only first-step choice with a branch that removes existing images
            ' and replaces them.
            Case DataIntegrationWizardStep1Choice.ImagesOnly
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Images Only, Create New Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.AttachToExistingDocuments
                        _WriteEventLog("Beginning Images Only, Attach To Existing Documents", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.RemoveExistingImagesAndReplaceWithNewImages
                        _WriteEventLog("Beginning Images Only, REMOVE Existing Images & Replace with Provided Images",
                                       EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Images Only Image Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                End Select
            ' The record imports from here down (instruments, cities, subdivisions, TRS,
            ' customers) and receipt creation accept only CreateNew or Analysis.
            Case DataIntegrationWizardStep1Choice.InstrumentImport
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Instrument Import, Create New Instruments", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Instrument Import Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                End Select
            Case DataIntegrationWizardStep1Choice.CitiesImport
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Cities Import, Create New Cities", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Cities Import Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                End Select
            Case DataIntegrationWizardStep1Choice.SubdivisionsImport
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Subdivisions Import, Create New Subdivisions", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Subdivisions Import Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                End Select
            Case DataIntegrationWizardStep1Choice.TRSImport
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning TRS Import, Create New TRS Records", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning TRS Import Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                End Select
            Case DataIntegrationWizardStep1Choice.CustomerImport
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Customer Import, Create New Customers", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Customer Import Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                End Select
            Case DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments
                Select Case PersistedData.Step2Choice
                    Case DataIntegrationWizardStep2Choice.CreateNew
                        _WriteEventLog("Beginning Receipt Creation, Create New Receipts", EventLogEntryType.Information)

                        _CheckIfValidatedBeforeProcessing()
                    Case DataIntegrationWizardStep2Choice.Analysis
                        _WriteEventLog("Beginning Receipt Creation, Analysis", EventLogEntryType.Information)

                        _integrationWorker.RunWorkerAsync(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
                End Select

        End Select

    End Sub

#End Region

#Region "Page Handlers"

    ''' <summary>
    ''' Handles the PageInit event of the WizardPageCompletion control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub WizardPageCompletion_PageInit(
        sender As Object,
        e As EventArgs) Handles WizardPageCompletion.PageInit

        ' Runs each time the completion page is entered, so everything below resets the page to
        ' its state from before any run.
        LabelReviewConnectionInformation.Text = String.Format("Connected To: {0}", ConnectionText)

        ' Validate is disabled for Analysis because the Analysis path in the process handler
        ' starts the worker without any validation check.
        ButtonCompletionValidate.Enabled = If(PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis, False, True)
        ProgressBarControlFinish.EditValue = 0
        ButtonCompletionProcess.Enabled = True
        WizardControlMain.SelectedPage.AllowFinish = False
        ' Reset on each entry so a validation from an earlier visit does not count for settings
        ' the user may have changed after going back.
        WasValidated = False
        LabelStatus.Text = String.Empty
        LabelControlReviewSummary.Text = Core.Common.GetFormattedReviewText(BaseTitle, SecondaryTitle, ConnectionText, False, PersistedData, StartTime, EndTime)

        ' Sets the focus. Runs that bring in images and are not Analysis focus Validate, and
        ' Analysis focuses Process. For example, Images Only with CreateNew focuses Validate,
        ' while Data Only with CreateNew matches neither branch and keeps the default focus.
        If (PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly AndAlso (PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.AttachToExistingDocuments OrElse
            PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew OrElse PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.RemoveExistingImagesAndReplaceWithNewImages)) OrElse
           (PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndData AndAlso PersistedData.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis) Then
            ActiveControl = ButtonCompletionValidate
        ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis Then
            ActiveControl = ButtonCompletionProcess
        End If

    End Sub

    ''' <summary>
    ''' `CancelAsync` only sets `CancellationPending`, so the worker may still be busy when
    ''' `Application.Exit` raises FormClosing. The close prompt in `WizardHostForm_FormClosing` can
    ''' therefore still appear. The published event lets subscribers react to the cancellation
    ''' before the application exits.
    ''' </summary>
    Private Sub WizardControlMain_CancelClick(
        sender As Object,
        e As CancelEventArgs) Handles WizardControlMain.CancelClick

        If _integrationWorker IsNot Nothing Then
            _integrationWorker.CancelAsync()
        End If

        AppEvents.DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerCancelled)() _
            .Publish(True)

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Finish ends the application directly; no results or state are saved here.
    ''' </summary>
    Private Sub WizardControlMain_FinishClick(
        sender As Object,
        e As CancelEventArgs) Handles WizardControlMain.FinishClick

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Handles the SelectedPageChanging event of the WizardControlMain control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="WizardPageChangingEventArgs"/> instance containing the event data.</param>
    Private Sub WizardControlMain_SelectedPageChanging(
        sender As Object,
        e As WizardPageChangingEventArgs) _
        Handles WizardControlMain.SelectedPageChanging

        ' Images Only runs skip every page between shared settings page 1 and the completion page,
        ' in both directions. Forward from settings page 1 jumps to completion, and Back from
        ' completion returns to settings page 1. Other choices follow the normal page order.
        If e.PrevPage Is WizardPageSharedSettings1 AndAlso e.Direction = Direction.Forward Then
            If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly Then
                e.Page = WizardPageCompletion
            End If
        ElseIf e.PrevPage Is WizardPageCompletion AndAlso e.Direction = Direction.Backward Then
            If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly Then
                e.Page = WizardPageSharedSettings1
            End If
        End If

    End Sub

#End Region

#Region "Control Handlers"

    Private Sub WizardHostForm_FormClosing(
    sender As Object,
    e As FormClosingEventArgs) _
    Handles Me.FormClosing

        ' The null-conditional yields Nothing when no worker exists yet, and VB's `If` treats a
        ' Nothing Boolean? as False. In that case the form closes without a prompt.
        If _integrationWorker?.IsBusy Then
            Dim result As DialogResult =
                MessageBox.Show(
                    Me,
                    "There is a job currently processing, are you sure you want to exit?",
                    event_source,
                    MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Question)

            ' On OK, cancellation is requested and published, and `e.Cancel` stays False, so the
            ' close goes ahead while the worker winds down.
            If result = DialogResult.OK Then
                If _integrationWorker IsNot Nothing Then
                    _integrationWorker.CancelAsync()

                    AppEvents.DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerCancelled)() _
                        .Publish(True)
                End If
            Else
                ' Resetting `DialogResult` as well as setting `e.Cancel` keeps the form open
                ' without reporting a result to whoever showed it.
                DialogResult = DialogResult.None
                e.Cancel = True
            End If
        End If

    End Sub

    Private Sub ProgressBarControlFinish_CustomDisplayText(
        sender As Object,
        e As DevExpress.XtraEditors.Controls.CustomDisplayTextEventArgs) _
        Handles ProgressBarControlFinish.CustomDisplayText

        Dim progress = TryCast(sender, DevExpress.XtraEditors.ProgressBarControl)

        ' Builds "value of maximum (percent%)". The count comes from `e.Value`, but the percentage
        ' comes from the bar's Position. VB's `/` is floating-point division, so integer positions
        ' are not truncated. For example, Position 250 with Maximum 1000 gives "250 of 1,000
        ' (25%)". A Maximum of 0 makes the division produce NaN, so the percentage is not a
        ' number. The thousands separator follows the current culture.
        e.DisplayText =
            String.Format(
                "{0} of {1} ({2}%)",
                CInt(e.Value).ToString("n0"),
                progress.Properties.Maximum.ToString("n0"),
                Math.Round((ProgressBarControlFinish.Position / ProgressBarControlFinish.Properties.Maximum) * 100, 2))

    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Forwards the count to `ReportProgress`, which raises ProgressChanged on the thread that
    ''' started the worker, so the progress bar is updated from the UI thread. The count is passed
    ''' as the percentProgress argument as it stands.
    ''' </summary>
    Private Sub Handle_image_processed(obj As Integer)
        _integrationWorker.ReportProgress(obj)
    End Sub

#End Region

    ''' <summary>
    ''' A Nothing selection is ignored. A reachable database clears the error text and reloads the
    ''' departments and instruments. An unreachable one clears the combo selection and the
    ''' connection label, so the failed database does not stay selected.
    ''' </summary>
    Private Sub Handle_DatabaseChanged(selectedConnection As DatabaseConnectionInfo)

        If selectedConnection IsNot Nothing Then
            If CheckDbConnection(selectedConnection.ConnectionString) Then
                LabelDatabaseValidation.Text = String.Empty
                _LoadDepartments()
                _LoadInstruments()

                LabelConnection_SharedSettingsPage1.Text = String.Format("Connected To: {0}", ConnectionText)
            Else
                DatabaseSettingsControlMain.ComboBoxDatabaseSelection.SelectedIndex = -1
                LabelDatabaseValidation.Text = "Unable to connect to selected database"

                LabelConnection_SharedSettingsPage1.Text = String.Empty
            End If
        End If

    End Sub

#Region "BackgroundWorker Event Handlers"

    ''' <summary>
    ''' Runs on the UI thread once DoWork has returned.
    ''' </summary>
    Private Sub IntegrationWorker_RunWorkerCompleted(
        sender As Object,
        e As RunWorkerCompletedEventArgs)

        ' All three handlers are detached so this worker no longer calls into the form, and the
        ' next process click starts from a freshly initialized worker.
        RemoveHandler _integrationWorker.ProgressChanged, AddressOf IntegrationWorker_ProgressChanged
        RemoveHandler _integrationWorker.DoWork, AddressOf IntegrationWorker_DoWork
        RemoveHandler _integrationWorker.RunWorkerCompleted, AddressOf IntegrationWorker_RunWorkerCompleted

        ButtonCompletionProcess.Enabled = True

        ' Restores the same button rules that `WizardPageCompletion_PageInit` applies, so another
        ' run can start from this page. Finish stays off after a run.
        ButtonCompletionValidate.Enabled = If(PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis, False, True)
        WizardControlMain.SelectedPage.AllowBack = True
        WizardControlMain.SelectedPage.AllowFinish = False
        WizardControlMain.SelectedPage.AllowCancel = True

        ' A failed run is recognized when DoWork returns an exception as its Result, judged by the
        ' Result's type name containing "exception". For example, a returned
        ' `InvalidOperationException` matches, and the `DirectCast` then needs the object to
        ' derive from `Exception`. Any other Result, including Nothing, counts as success.
        If e.Result IsNot Nothing AndAlso e.Result.GetType.ToString.ToLower.Contains("exception") Then
            LabelStatus.Text = "Error!!"

            MessageBox.Show(Me, String.Format("There was an exception processing: {0}", DirectCast(e.Result, Exception).ToString))
        Else
            LabelStatus.Text = "Finished!"
        End If

    End Sub

#End Region

End Class

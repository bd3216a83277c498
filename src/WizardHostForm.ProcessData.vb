' Reads the wizard's data file line by line on the background integration worker and passes each
' line to a results object that creates, updates indexing on or deletes records in the selected
' database. Each loop reads the file twice: once to count its lines, so the last one can be
' flagged, and once to process them. Progress is reported as the 1-based line number. If the run
' is not cancelled, results are written out and the output folder is opened. Database errors are
' shown to the user without stopping the run. Any other error ends it.
Imports System.IO
Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.Controls
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports DocuPro.Data
Imports PagePresentationHelpers = DocuPro.PagePresentations.Implementations.PagePresentationHelpers
Imports DataFile = DocuPro.Data.DataFile
Imports System.Data.Entity.Core

Partial Public Class WizardHostForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

#Region " Process Data "

    Private Function _ProcessDataFile(args As DataIntegrationWizardArgs) As ProcessDataResults
        StartTime = Now
        Dim dataProcessing As New ProcessDataResults(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString, PersistedData)

        Dim currentLine As Integer = 1
        ' The count exists only so that line k can be flagged as final when k equals this total.
        Dim totalLineCount As Integer = File.ReadLines(PersistedData.SharedSettingsPage1.DataFile).Count()
        Dim onFinalLine As Boolean
        Dim lastLine As String = String.Empty

        For Each line As String In File.ReadLines(PersistedData.SharedSettingsPage1.DataFile)
            ' Held for the catch blocks, which are outside the Try where the loop variable is
            ' used.
            lastLine = line
            onFinalLine = (currentLine = totalLineCount)
            Try
                If _integrationWorker.CancellationPending Then
                    Exit For
                End If

                ' Progress is reported inside this call, so a line that throws reports no progress
                ' here. Progress comes from the retry only if the retry succeeds.
                _processDataFileLine(dataProcessing, currentLine, onFinalLine, line)
            Catch ex As SqlException
                _DisplaySqlError()
                ' A database error is shown and the same line is passed in once more. A second
                ' error from this call is shown as well and the line is skipped.
                _retryDataFileLine(dataProcessing, currentLine, onFinalLine, lastLine)

            Catch ex As EntityException
                _DisplaySqlError()
                _retryDataFileLine(dataProcessing, currentLine, onFinalLine, lastLine)

            Catch ex As Exception
                Throw ex
            Finally
                currentLine += 1
            End Try
        Next

        dataProcessing.LinesInFile = currentLine - 1
        EndTime = Now
        ' A cancelled run returns its partial results without reporting them and without opening
        ' Explorer.
        If Not _integrationWorker.CancellationPending Then
            If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                dataProcessing.ReportProcessDataResultsForCreate(args, StartTime, EndTime)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting Then
                dataProcessing.ReportProcessDataResultsForUpdate(args, StartTime, EndTime)
            End If
            Process.Start("explorer.exe", PersistedData.SharedSettingsPage1.OutputFileFolder)
        End If
        Return dataProcessing
    End Function
    Private Sub _processDataFileLine(results As ProcessDataResults, lineNumber As Integer, onFinalLine As Boolean, line As String)
        If Not PersistedData.SharedSettingsPage1.DataFileHasHeaders OrElse lineNumber > 1 Then
            If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                results.ProcessDataFileLineForCreate(line, lineNumber, onFinalLine)
            ElseIf PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting Then
                results.ProcessDataFileLineForUpdate(line, lineNumber, onFinalLine)
            End If
        End If
        ' Called after the create or update step, so it is skipped when that step throws.
        _integrationWorker.ReportProgress(lineNumber)
    End Sub

    ''' <summary>
    ''' Only database errors are caught here. Any other exception from the second attempt propagates
    ''' out of _ProcessDataFile's catch block.
    ''' </summary>
    Private Sub _retryDataFileLine(results As ProcessDataResults, lineNumber As Integer, onFinalLine As Boolean, line As String)
        Try
            _processDataFileLine(results, lineNumber, onFinalLine, line)
        Catch ex As SqlException
            _DisplaySqlError()
        Catch ex As EntityException
            _DisplaySqlError()
        End Try
    End Sub

    Private Function _ProcessDeleteFromFile(args As DataIntegrationWizardArgs) As DeleteDataResults
        StartTime = Now
        Dim deleting As New DeleteDataResults(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString, PersistedData)
        ' Validation mode is copied from the args before any line is processed.
        deleting.IsValidating = args.IsValidating

        Dim currentLine As Integer = 1
        Dim totalLineCount As Integer = File.ReadLines(PersistedData.SharedSettingsPage1.DataFile).Count()
        Dim onFinalLine As Boolean

        For Each line As String In File.ReadLines(PersistedData.SharedSettingsPage1.DataFile)
            onFinalLine = (currentLine = totalLineCount)
            Try
                If _integrationWorker.CancellationPending Then
                    Exit For
                End If

                ' Headers are handled as in _processDataFileLine.
                If Not PersistedData.SharedSettingsPage1.DataFileHasHeaders OrElse currentLine > 1 Then
                    deleting.ProcessDataFileLine(line, currentLine, onFinalLine)
                End If
                _integrationWorker.ReportProgress(currentLine)
            Catch ex As SqlException
                ' Unlike create and update, a database error here only shows the message. The line
                ' is not retried and its progress is not reported.
                _DisplaySqlError()
            Catch ex As EntityException
                _DisplaySqlError()
            Catch ex As Exception
                Throw ex
            Finally
                currentLine += 1
            End Try

        Next
        deleting.LinesInFile = currentLine - 1
        EndTime = Now
        If Not _integrationWorker.CancellationPending Then
            deleting.ReportDeleteDataResults(args, StartTime, EndTime)
            Process.Start("explorer.exe", PersistedData.SharedSettingsPage1.OutputFileFolder)
        End If
        Return deleting
    End Function

#End Region

    ''' <summary>
    ''' Databases load after the form is visible, so the error box has an owner window.
    ''' </summary>
    Private Sub WizardHostForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            DatabaseSettingsControlMain.LoadDatabases()
        Catch ex As Exception
            MessageBox.Show(Me, $"There was an exception attempting to load the databases: {vbCrLf}{vbCrLf}{ex.ToString}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' If there is a problem getting databases, then we cannot go forward.
            Application.Exit()
        End Try
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only managed components are released, and only when disposing explicitly. The base
            ' form is still disposed if this throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class

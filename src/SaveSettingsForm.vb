' Collects a name for saved settings and checks it before the dialog closes with a result. The
' caller sets the flag properties, and the OK handler uses them to pick a file-name prefix and the
' message box titles. The handler looks for the resulting XML file in a data folder found by
' probing relative paths. When the name is blank, or the user refuses to overwrite an existing
' file, it clears DialogResult so the dialog stays open.
Imports System.ComponentModel
Imports DocuPro.Common.Core.Extensions

Public Class SaveSettingsForm

#Region "Constants"

    Private Const shared_settings_old_prefix As String = "Shared_Settings_"
    Private Const shared_settings_page_1_prefix As String = "Shared_Settings_Page1_"
    Private Const shared_settings_page_2_prefix As String = "Shared_Settings_Page2_"
    Private Const field_mappings_prefix As String = "Field_Mappings_"

#End Region

#Region "Properties"

    Public Property IsForSharedSettingsPage1 As Boolean

    Public Property IsForSharedSettingsPage2 As Boolean

    Public Property IsForDataMappings As Boolean

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Prefills the text box so an earlier name can be saved again or edited.
    ''' </summary>
    Public Sub New(ByVal existingName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.TextBoxSettingsSaveName.Text = existingName

    End Sub

#End Region

#Region "Methods"

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click

        If String.IsNullOrWhiteSpace(Me.TextBoxSettingsSaveName.Text) Then
            MessageBox.Show(Me,
                            "Please enter a name for your saved settings",
                            If(Me.IsForSharedSettingsPage1 OrElse Me.IsForSharedSettingsPage2, "Save Shared Settings", "Save Field Mappings"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
        Else
            Dim nameCleaned = Me.TextBoxSettingsSaveName.Text.ReplaceInvalidWindowsCharacters(String.Empty)

            ' Page1 wins over Page2, and when neither is set the field-mappings prefix is used
            ' even if IsForDataMappings is False; e.g. Page2 set and name "MySet" gives
            ' "Shared_Settings_Page2_MySet.xml".
            Dim filename = $"{If(Me.IsForSharedSettingsPage1, shared_settings_page_1_prefix, If(Me.IsForSharedSettingsPage2, shared_settings_page_2_prefix, field_mappings_prefix))}{nameCleaned}.xml"

            Dim directoryPath = _GetDataDirectory()
            Dim fullFilePath = IO.Path.Combine(directoryPath, filename)

            If IO.File.Exists(fullFilePath) Then
                Dim result = MessageBox.Show(Me,
                                             "Name already used, do you want to overwrite your existing settings?",
                                             If(Me.IsForSharedSettingsPage1 OrElse Me.IsForSharedSettingsPage2, "Save Shared Settings", "Save Field Mappings"),
                                             MessageBoxButtons.YesNo,
                                             MessageBoxIcon.Question)

                ' Only No keeps the dialog open; Yes leaves the result unchanged so it closes.
                If result = DialogResult.No Then
                    Me.DialogResult = DialogResult.None
                End If
            End If
        End If

    End Sub

    Private Function _GetDataDirectory() As String

        ' Relative paths resolve against the working directory, trying three, two and one levels
        ' up, then falling back to "Data" without checking that it exists.
        Dim directoryPath = "../../../Data"

        If Not IO.Directory.Exists(directoryPath) Then
            directoryPath = "../../Data"

            If Not IO.Directory.Exists(directoryPath) Then
                directoryPath = "../Data"

                If Not IO.Directory.Exists(directoryPath) Then
                    directoryPath = "Data"
                End If
            End If
        End If

        Return directoryPath

    End Function

#End Region

End Class

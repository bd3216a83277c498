Imports System.Configuration
Imports System.Data.SqlClient
Imports Utilities.Classes.Core

Namespace Controls
    ''' <summary>
    ''' Lets the user choose one of the databases named in the program's config file
    ''' (connectionStrings); each change of the choice is published as DatabaseSelectionChanged.
    ''' </summary>
    Public Class DatabaseSettingsControl
        Inherits UserControl

        Public WithEvents ComboBoxDatabaseSelection As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Name"}
        Private ReadOnly LabelDatabase As New Label With {.Text = "Database:", .AutoSize = True}

        Public Property SelectedDatabase As DatabaseConnectionInfo

        Public Sub New()
            LabelDatabase.Location = New Point(3, 6)
            ComboBoxDatabaseSelection.Location = New Point(3, 22)
            ComboBoxDatabaseSelection.Width = 296
            Controls.Add(LabelDatabase)
            Controls.Add(ComboBoxDatabaseSelection)
        End Sub

        ''' <summary>
        ''' Lists the config file's SQL Server connection strings that name a database. When there is
        ''' only one, it is chosen, as the pages that disable this list (image analysis) still need one.
        ''' </summary>
        Public Sub LoadDatabases()
            ComboBoxDatabaseSelection.Items.Clear()
            For Each setting As ConnectionStringSettings In ConfigurationManager.ConnectionStrings.Cast(Of ConnectionStringSettings).Where(Function(c) c.ProviderName = "System.Data.SqlClient")
                Dim builder As New SqlConnectionStringBuilder(setting.ConnectionString)
                If Not String.IsNullOrWhiteSpace(builder.InitialCatalog) Then
                    ComboBoxDatabaseSelection.Items.Add(New DatabaseConnectionInfo With {.Name = setting.Name, .Server = builder.DataSource, .Database = builder.InitialCatalog, .ConnectionString = setting.ConnectionString})
                End If
            Next
            If ComboBoxDatabaseSelection.Items.Count = 1 Then ComboBoxDatabaseSelection.SelectedIndex = 0
        End Sub

        Private Sub ComboBoxDatabaseSelection_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxDatabaseSelection.SelectedIndexChanged
            SelectedDatabase = TryCast(ComboBoxDatabaseSelection.SelectedItem, DatabaseConnectionInfo)
            AppEvents.DocuProEventAggregator.GetEvent(Of Utilities.Events.DatabaseSelectionChanged).Publish(SelectedDatabase)
        End Sub
    End Class
End Namespace

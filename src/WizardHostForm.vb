' Holds the fields of a designer-generated partial form: a BackgroundWorker, an integer counter,
' and constant strings for prefixes and an event source.
Imports System.ComponentModel
Imports DataIntegrationWizard.Controls
Imports DataIntegrationWizard.Interfaces
Imports DataIntegrationWizard.POCO
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraWizard
Imports DocuPro
Imports DocuPro.Common


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class WizardHostForm
    Inherits System.Windows.Forms.Form

    Private _integrationWorker As BackgroundWorker
    Private _fileCounter As Integer
    Private Const shared_settings_old_prefix As String = "Shared_Settings_"
    ''' <summary>
    ''' Both page prefixes begin with the old prefix text, so a check for "Shared_Settings_" also
    ''' matches keys such as "Shared_Settings_Page1_x".
    ''' </summary>
    Private Const shared_settings_page_1_prefix As String = "Shared_Settings_Page1_"
    Private Const shared_settings_page_2_prefix As String = "Shared_Settings_Page2_"
    Private Const field_mappings_prefix As String = "Field_Mappings_"
    Private Const event_source As String = "Data Integration Wizard"

    ''' <summary>
    ''' Stays Nothing until assigned, as every Visual Basic reference field does.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

End Class

Imports System.Windows.Forms
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO

''' <summary>
''' Each test builds its own TestStore, so every test gets its own temporary folder and database
''' copy. That folder is also the wizard's working folder, so files saved by one WizardFormHarness
''' can be read by a later one on the same folder.
''' </summary>
Public Class SavedSettingsTests
    Private ReadOnly store As New TestStore()
    ''' <summary>
    ''' The harness makes this folder the current directory and creates a Data subfolder in it,
    ''' which is where the saved settings files are checked for.
    ''' </summary>
    Private ReadOnly folder As String = store.Folder

    <Fact>
    Public Sub SavedSettings_FillBothPagesAgainAfterARestart()
        ' The first form only enters values and saves them; disposing it at End Using closes it
        ' before the second form opens.
        Using wizard As New WizardFormHarness(folder)
            wizard.UseDatabase(store)
            wizard.Control(Of ComboBox)("ComboBoxInstrument").Text = "Mortgage"
            wizard.Control(Of TextBox)("TextBoxDataFile").Text = "/data/county.txt"
            wizard.Control(Of RadioButton)("RadioButtonTabDelimiter").Checked = True
            wizard.Control(Of TextBox)("TextBoxOutputFileFolder").Text = "/data/out"
            wizard.Control(Of RadioButton)("RadioButtonUseDefaultWhenInvalidInstrument").Checked = True
            ' Both pages are saved under the same name, "County", so one entry in the saved list
            ' can restore both pages.
            wizard.Invoke("_SaveSharedSettingsPage1", "County")
            wizard.Invoke("_SaveSharedSettingsPage2", "County")
        End Using
        ' The saved name becomes the end of the page 1 file name, and the file must exist once the
        ' first form is gone.
        Assert.True(File.Exists(Path.Combine(folder, "Data", "Shared_Settings_Page1_County.xml")))

        ' A second form on the same folder stands in for restarting the program, so only what was
        ' written to disk can carry the values across.
        Using wizard As New WizardFormHarness(folder)
            wizard.UseDatabase(store)
            ' Only the Text is set here, so the checks below pass only if the form reacts to that
            ' change by loading the saved pages into the controls.
            wizard.Control(Of ComboBox)("ComboBoxSavedSharedSettings").Text = "County"
            Assert.Equal("Mortgage", wizard.Control(Of ComboBox)("ComboBoxInstrument").Text)
            Assert.Equal("/data/county.txt", wizard.Control(Of TextBox)("TextBoxDataFile").Text)
            Assert.True(wizard.Control(Of RadioButton)("RadioButtonTabDelimiter").Checked)
            Assert.Equal("/data/out", wizard.Control(Of TextBox)("TextBoxOutputFileFolder").Text)
            Assert.True(wizard.Control(Of RadioButton)("RadioButtonUseDefaultWhenInvalidInstrument").Checked)
        End Using
    End Sub

    ''' <summary>Enters the field-mapping page for the data file as the wizard does.</summary>
    Private Function MappingPage(dataFile As String) As WizardFormHarness
        ' The harness is returned undisposed, so each caller owns it and wraps it in Using.
        Dim wizard As New WizardFormHarness(folder)
        wizard.UseDatabase(store)
        ' The step choices are set directly on the form's settings object, as if the first wizard
        ' pages had been completed.
        Dim settings = CType(wizard.Member("PersistedData"), DataIntegrationWizardSettings)
        settings.Step1Choice = DataIntegrationWizardStep1Choice.DataOnly
        settings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew
        wizard.Control(Of TextBox)("TextBoxDataFile").Text = dataFile
        wizard.Control(Of RadioButton)("RadioButtonCommaDelimiter").Checked = True
        wizard.Control(Of CheckBox)("CheckBoxFileHasHeaders").Checked = True
        wizard.Control(Of ComboBox)("ComboBoxInstrument").Text = "Deed"
        ' Page 1 values must be copied into the settings before the page init runs, because the
        ' init works from those settings and the data file they name.
        wizard.Invoke("_PersistSharedSettingsPage1")
        wizard.Invoke("WizardPageDataFileSettings_PageInit", Nothing, EventArgs.Empty)
        Return wizard
    End Function

    <Fact>
    Public Sub SavedFieldMapping_LoadsBackIntoTheMappingPage()
        ' There is one header and one row, so file field row 0 is the "Number" column because
        ' headers are on.
        Dim dataFile = store.WriteFile("deeds.csv", "Number,Grantor", "D1,SMITH")
        Using wizard = MappingPage(dataFile)
            Dim targets = wizard.Control(Of DevExpress.XtraGrid.GridControl)("GridControlMelriBexFields")
            Dim targetView = wizard.Control(Of DevExpress.XtraGrid.Views.Grid.GridView)("GridViewMelriBexFields")
            ' FindIndex gives the row of the DocNumber target; if that field were missing it would
            ' give -1 and no row would be focused.
            targetView.FocusedRowHandle = CType(targets.DataSource, List(Of DocuPro.Common.POCO.MelriBexField)).FindIndex(Function(f) f.Field = DataIntegrationWizardMelriBexFields.DocNumber)
            wizard.Control(Of DevExpress.XtraGrid.Views.Grid.GridView)("GridViewFileFields").FocusedRowHandle = 0
            ' The click pairs the focused file column with the focused target field, here "Number"
            ' with DocNumber.
            wizard.Invoke("ButtonMapFields_Click", Nothing, EventArgs.Empty)
            wizard.Invoke("_SaveFieldMappings", "Deeds")
        End Using

        Using wizard = MappingPage(dataFile)
            ' Choosing the saved mapping by name must put it back into the settings' mapped
            ' fields.
            wizard.Control(Of ComboBox)("ComboBoxSavedFieldMappings").Text = "Deeds"
            Dim mapped = CType(wizard.Member("PersistedData"), DataIntegrationWizardSettings).MappedFieldSettings.MappedFields
            ' Single fails if there is no mapped entry named "Number", or more than one.
            Assert.Equal(DataIntegrationWizardMelriBexFields.DocNumber, CType(mapped.Single(Function(m) m.FileFieldName = "Number").MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsPage_ATypedNewInstrumentIsAddedAndBecomesTheDefault()
        Using wizard As New WizardFormHarness(folder)
            wizard.UseDatabase(store)
            ' As typing a name that is not in the list leaves it: no item selected.
            wizard.Control(Of ComboBox)("ComboBoxInstrument").SelectedIndex = -1
            ' Setting SelectedIndex to -1 first leaves no item selected, so the form must treat
            ' "Easement" as a new name.
            wizard.Control(Of ComboBox)("ComboBoxInstrument").Text = "Easement"
            wizard.Invoke("_PersistSharedSettingsPage1")
            Dim added = New DocuPro.Services.InstrumentService(store.ConnectionString).GetInstrumentByName("Easement")
            ' Persisting must have added the instrument to the database and stored the new row's
            ' id as the page 1 instrument.
            Assert.Equal(added.InstrumentId, CType(wizard.Member("PersistedData"), DataIntegrationWizardSettings).SharedSettingsPage1.InstrumentId)
        End Using
    End Sub

End Class

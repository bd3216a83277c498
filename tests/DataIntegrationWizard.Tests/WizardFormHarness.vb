Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The real wizard form, started as the program starts it, in a working folder of its own whose
''' Data folder holds the saved settings and mappings. Its controls and private members are
''' reached by name.
''' </summary>
Public Class WizardFormHarness
    Implements IDisposable

    Private Shared ReadOnly Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory
    Public ReadOnly Property Form As DataIntegrationWizard.WizardHostForm

    Public Sub New(workFolder As String)
        Directory.CreateDirectory(Path.Combine(workFolder, "Data"))
        Environment.CurrentDirectory = workFolder
        Form = New DataIntegrationWizard.WizardHostForm()
    End Sub

    ''' <summary>Chooses the test database, then loads its lists as the form does once the connection test passes.</summary>
    Public Sub UseDatabase(store As TestStore)
        Control(Of DataIntegrationWizard.Controls.DatabaseSettingsControl)("DatabaseSettingsControlMain").SelectedDatabase = New Utilities.Classes.Core.DatabaseConnectionInfo With {.Name = "MelriBex", .Database = "MelriBex", .ConnectionString = store.ConnectionString}
        Invoke("_LoadDepartments")
        Invoke("_LoadInstruments")
    End Sub

    Public Function Control(Of T)(name As String) As T
        Return CType(GetType(DataIntegrationWizard.WizardHostForm).GetProperty(name, Flags).GetValue(Form), T)
    End Function

    Public Function Member(name As String) As Object
        Return GetType(DataIntegrationWizard.WizardHostForm).GetProperty(name, Flags).GetValue(Form)
    End Function

    Public Function Invoke(name As String, ParamArray args As Object()) As Object
        Return GetType(DataIntegrationWizard.WizardHostForm).GetMethod(name, Flags).Invoke(Form, args)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        Environment.CurrentDirectory = previousFolder
    End Sub
End Class

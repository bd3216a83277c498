''' <summary>
''' The start of the program: the wizard form.
''' </summary>
Module Program

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New WizardHostForm())
    End Sub

End Module

Namespace Args
    ''' <summary>
    ''' What a run of the wizard hands to the results classes for their report titles.
    ''' </summary>
    Public Class DataIntegrationWizardArgs
        Public Property BaseTitle As String
        Public Property SecondaryTitle As String
        Public Property ConnectionText As String
        Public Property IsValidating As Boolean
    End Class
End Namespace

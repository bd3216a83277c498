' Stand-in for ClickOnce's System.Deployment (not on Mono), written for this project: a program
' started here is never network deployed.
Namespace System.Deployment.Application

    Public NotInheritable Class ApplicationDeployment

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Throws, as ClickOnce does, when the program is not network deployed.</summary>
        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidOperationException("The application is not network deployed.")
            End Get
        End Property

        Public ReadOnly Property CurrentVersion As Version
    End Class

End Namespace

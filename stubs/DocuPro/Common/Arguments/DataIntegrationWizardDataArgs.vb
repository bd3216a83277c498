' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Arguments

    ''' <summary>Titles and connection text for the wizard's report headers.</summary>
    Public Class DataIntegrationWizardDataArgs
        Public Property BaseTitle As String
        Public Property SecondaryTitle As String
        Public Property ConnectionText As String
    End Class

End Namespace

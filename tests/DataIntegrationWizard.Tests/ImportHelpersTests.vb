Imports DataIntegrationWizard.Helpers

Public Class ImportHelpersTests

    <Fact>
    Public Sub SplitDelimitedLine_KeepsEmptyFieldsSoIndexesMatchColumns()
        Dim fields = ImportHelpers.SplitDelimitedLine("Oak Park,,T12", ","c)
        Assert.Equal(New String() {"Oak Park", "", "T12"}, fields)
        Assert.Empty(ImportHelpers.SplitDelimitedLine("", ","c))
    End Sub

End Class

Imports DataIntegrationWizard.Helpers

Public Class ImportHelpersTests

    <Fact>
    Public Sub SplitDelimitedLine_KeepsEmptyFieldsSoIndexesMatchColumns()
        ' Adjacent commas keep an empty middle field, so index 2 stays T12; an empty line yields
        ' no fields at all.
        Dim fields = ImportHelpers.SplitDelimitedLine("Oak Park,,T12", ",")
        Assert.Equal(New String() {"Oak Park", "", "T12"}, fields)
        Assert.Empty(ImportHelpers.SplitDelimitedLine("", ","))
    End Sub

    <Fact>
    Public Sub SplitDelimitedLine_ReadsTheStoredTabSettingAsATab()
        ' The tab delimiter is passed as the stored text vbTab.
        Assert.Equal(New String() {"Oak Park", "OP1"}, ImportHelpers.SplitDelimitedLine("Oak Park" & vbTab & "OP1", "vbTab"))
    End Sub

End Class

Imports Dundas.Charting.Wizard.WinControl.ToolBox
Imports Xunit

' 001: CoolBarDockDictionary keeps cool bar docks by name.
Public Class DundasWizardTests

    <Fact>
    Public Sub KeepsCoolBarDocksByName()
        Dim docks As New CoolBarDockDictionary()
        Dim top As New CoolBarDock(), bottom As New CoolBarDock()
        docks.Add("Top", top)
        ' Add refuses a key it already holds, while the indexer below overwrites it.
        Assert.Throws(Of ArgumentException)(Sub() docks.Add("Top", bottom))
        docks("Top") = bottom                       ' the indexer replaces
        docks("Left") = top                         ' ... or adds
        Assert.Same(bottom, docks("Top"))
        Assert.Equal("Left", docks.FindFirst(top))
        docks.Remove("Left")
        Assert.False(docks.Contains("Left"))
        ' A removed key reads as Nothing through the indexer rather than throwing, and FindFirst
        ' gives Nothing once no key maps to the dock.
        Assert.Null(docks("Left"))
        Assert.Null(docks.FindFirst(top))
    End Sub

End Class

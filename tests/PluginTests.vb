Imports Xunit

Public Class PluginTests
    <Fact>
    Public Sub HiddenStringsReturnTheirPlaceholder()
        Assert.Equal("[6776]", Global.Resources.ResourceLookup.GetString(6776))
    End Sub
End Class

Imports Xunit
Imports ESRI.ArcGIS.SystemUI
Imports ArcMapHost

Public Class ToolbarTests
    <Fact>
    Public Sub TheHostShowsTheDepositionToolbarAndMenu_AndOffersAggregateDeposition()
        Dim host As New Host
        ' Loads the parts found in the test output folder, so the bars and commands below come
        ' from the built assemblies.
        host.RegisterParts(AppDomain.CurrentDomain.BaseDirectory)

        ' The toolbar's items in order, with the menu first; the menu in turn holds the four Data
        ' Preparation commands.
        Dim bar As Object = host.Bars().First(Function(b) TypeOf b Is MiviBex.IXDEZODepositionTools)
        Assert.Equal({"MiviBex.MenuDeposition", "MiviBex.GenerateDepositionChart", "MiviBex.BatchDeposition", "MiviBex.DBSetup", "MiviBex.ClearDisplay", "MiviBex.Help"},
                     Host.ItemIds(bar).Select(Function(d) d.ID).ToArray())
        Dim menu As IMenuDef = host.CreateItem("MiviBex.MenuDeposition")
        Assert.Equal({"MiviBex.DataManagement", "MiviBex.PreprocessDeposition", "MiviBex.StudyAreaIntersect", "MiviBex.GroupUngroup"},
                     Host.ItemIds(menu).Select(Function(d) d.ID).ToArray())
        ' Aggregate Deposition is on neither list above, yet it is still registered under the
        ' MiviBex category.
        Assert.Contains("Aggregate Deposition", host.CommandsByCategory()("MiviBex").Select(Function(c) c.Caption))
    End Sub
End Class

Imports Xunit
Imports ESRI.ArcGIS.SystemUI
Imports ArcMapHost

Public Class ToolbarTests
    <Fact>
    Public Sub TheHostShowsTheConnectivityToolbarWithItsMenuAndItems()
        ' The host loads the parts found in the test output folder.
        Dim host As New Host
        host.RegisterParts(AppDomain.CurrentDomain.BaseDirectory)
        ' Single fails unless exactly one registered bar is LANVANEXTools.
        Dim bar As Object = host.Bars().Single(Function(b) TypeOf b Is LANVANEX.LANVANEXTools)
        ' The bar's first item is the Connectivity menu; it is created so its own items can be
        ' listed.
        Dim menu As Object = host.CreateItem(Host.ItemIds(bar)(0).ID)

        Assert.Equal("LANVANEX - Connectivity Tools", CType(bar, IToolBarDef).Caption)
        ' Bar items can be menus or commands, so each caption is read through IMenuDef or
        ' ICommand.
        Assert.Equal({"Connectivity", "Select HEP", "Create HEP", "Create HEP Bridge Type", "Help"},
                     Host.ItemIds(bar).Select(Function(d) host.CreateItem(d.ID)).Select(Function(o) If(TypeOf o Is IMenuDef, CType(o, IMenuDef).Caption, CType(o, ICommand).Caption)).ToArray())
        Assert.Equal({"Data Management Connectivity", "Hydraulic Element ID", "Snap HydroJunctions", "Connect HydroJunctions", "Drainage Area Junction Connectivity", "Edge Junction Connectivity"},
                     Host.ItemIds(menu).Select(Function(d) CType(host.CreateItem(d.ID), ICommand).Caption).ToArray())
    End Sub
End Class

Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9
Imports ArcHydroNet
Imports TestSupport

''' <summary>
''' Tests that drive the layer dialog ApForm through ArcMapSession.Answering, which runs a call and
''' handles the form it opens with the given actions.
''' </summary>
Public Class LayerDialogTests
    ''' <summary>The six dialog parameters every command passes, keyed by the framework's key strings.</summary>
    Private Shared Function Params(Optional ByVal sMap As String = "") As dCollection
        ' Values go in with dCollection.Add(value, key), each key being the resource string of a
        ' framework key, so the dialog finds them under the names it reads.
        Dim mgr As ApProgWorkMgr = ApConfig.apProgMgr
        Dim d As New dCollection
        d.Add("Test tool", mgr.GetResString(ApKeyConstants.apResTitle))
        d.Add("", mgr.GetResString(ApKeyConstants.apResHelpFileName))
        d.Add("", mgr.GetResString(ApKeyConstants.apResHelpTopic))
        d.Add(0, mgr.GetResString(ApKeyConstants.apResVerify))
        ' The map name is empty unless a test passes one; the shapefile test passes Layers.
        d.Add(sMap, mgr.GetResString(ApKeyConstants.apResMapName))
        d.Add(ApConfig.configNodeName, mgr.GetResString(ApKeyConstants.apResConfigNodeName))
        Return d
    End Function

    ''' <summary>A polygon input Catchment and a polygon output Watershed.</summary>
    Private Shared Function CatchmentToWatershed() As ApLayers
        Dim layers As New ApLayers
        layers.Add(layers.Create("Catchment", True, ApLayerType.apFeatureLayer, , , esriGeometryType.esriGeometryPolygon), "Catchment")
        layers.Add(layers.Create("Watershed", False, ApLayerType.apFeatureLayer, ApLayerCreation.apCanOverwrite, , esriGeometryType.esriGeometryPolygon), "Watershed")
        Return layers
    End Function

    <Fact>
    Public Sub Dialog_BindsTheChosenLayer_AndNamesTheOutput()
        Dim s As New ArcMapSession
        s.AddFeatureLayer("Catchment", esriGeometryType.esriGeometryPolygon)
        ' Basins is a second polygon layer the user can choose instead of Catchment; Outlets is a
        ' point layer.
        Dim basins As IFeatureLayer = s.AddFeatureLayer("Basins", esriGeometryType.esriGeometryPolygon)
        s.AddFeatureLayer("Outlets", esriGeometryType.esriGeometryPoint)
        Dim offered As List(Of String) = Nothing

        Dim result As dCollection = ArcMapSession.Answering(Of ApFWNet.ApForm, dCollection)(
            Sub(frm)
                Dim cbo As ComboBox = ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1")
                ' The combo's items are captured before the choice, to check which layers it
                ' offered.
                offered = cbo.Items.Cast(Of String).ToList()
                cbo.SelectedItem = "Basins"
                ArcMapSession.Control(Of TextBox)(frm, "txtApOutput1").Text = "Shed1"
                ArcMapSession.Control(Of Button)(frm, "btnOK").PerformClick()
            End Sub,
            Function() ApConfig.apProgMgr.GetApLayersByCollection(CatchmentToWatershed(), Params()))

        ' Sorting puts Catchment first whatever the combo's order, so the assert checks only that
        ' the two polygon layers, and not the point layer Outlets, were offered.
        Assert.Equal({"Catchment", "Basins"}, offered.OrderByDescending(Function(x) x = "Catchment").ToArray())
        ' Item 0 of the result holds the bound layers; the cancel test shows item 1 holds the
        ' error.
        Dim layers As ApLayers = CType(result.GetValue(0), ApLayers)
        ' The input tagged Catchment is bound to the chosen map layer Basins, not to the layer of
        ' its own name.
        Assert.Same(basins, layers.GetApLayerByTagName("Catchment").pLayer)
        Dim output As ApLayer = layers.GetApLayerByTagName("Watershed")
        Assert.Equal("Shed1", output.Name)
        ' With the map name empty the output still goes to Layers.gdb in the session folder.
        Assert.Equal(IO.Path.Combine(s.Folder, "Layers.gdb"), output.TargetLocation)
    End Sub

    <Fact>
    Public Sub Dialog_OutputIntoAFolderOfShapefiles_IsWrittenInTheFolderNamedAfterTheMap()
        Dim s As New ArcMapSession
        s.AddFeatureLayer("Catchment", esriGeometryType.esriGeometryPolygon)
        Dim shapes As String = IO.Path.Combine(s.Folder, "shapes")
        IO.Directory.CreateDirectory(shapes)
        ' The config's VectorLocation is set in memory to the shapes folder, which is where the
        ' dialog then places vector output.
        ApConfig.apProgMgr.pXMLMgr.GetNodeByName("FrameworkConfig/" & ApConfig.configNodeName & "/ProgParams/VectorLocation").text = shapes

        ArcMapSession.Answering(Of ApFWNet.ApForm, dCollection)(
            Sub(frm)
                ArcMapSession.Control(Of TextBox)(frm, "txtApOutput1").Text = "Shed1"
                ArcMapSession.Control(Of Button)(frm, "btnOK").PerformClick()
            End Sub,
            Function()
                Dim layers As New ApLayers
                layers.Add(layers.Create("Watershed", False, ApLayerType.apFeatureLayer, ApLayerCreation.apMustOverwrite, , esriGeometryType.esriGeometryPolygon), "Watershed")
                ' The map name Layers becomes a subfolder of VectorLocation, and the output Shed1
                ' a shapefile in it.
                Return ApConfig.apProgMgr.GetApLayersByCollection(layers, Params("Layers"))
            End Function)

        ' The output is made by the dialog in the folder named after the map, on disk.
        Assert.True(IO.File.Exists(IO.Path.Combine(shapes, "Layers", "Shed1.shp")))
    End Sub

    <Fact>
    Public Sub Dialog_InputCombo_TakesNoTypedName()
        Dim s As New ArcMapSession
        Dim catchment As IFeatureLayer = s.AddFeatureLayer("Catchment", esriGeometryType.esriGeometryPolygon)

        Dim result As dCollection = ArcMapSession.Answering(Of ApFWNet.ApForm, dCollection)(
            Sub(frm)
                ' Setting Text to a name no map layer has, as a user typing into the combo would.
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").Text = "NoSuchLayer"
                ArcMapSession.Control(Of TextBox)(frm, "txtApOutput1").Text = "Shed1"
                ArcMapSession.Control(Of Button)(frm, "btnOK").PerformClick()
            End Sub,
            Function() ApConfig.apProgMgr.GetApLayersByCollection(CatchmentToWatershed(), Params()))

        ' The combo keeps its listed layer.
        Assert.Same(catchment, CType(result.GetValue(0), ApLayers).GetApLayerByTagName("Catchment").pLayer)
    End Sub

    <Fact>
    Public Sub Dialog_Cancel_GivesError20000()
        Dim s As New ArcMapSession
        s.AddFeatureLayer("Catchment", esriGeometryType.esriGeometryPolygon)

        Dim result As dCollection = ArcMapSession.Answering(Of ApFWNet.ApForm, dCollection)(
            Sub(frm) ArcMapSession.Control(Of Button)(frm, "btnCancel").PerformClick(),
            Function() ApConfig.apProgMgr.GetApLayersByCollection(CatchmentToWatershed(), Params()))

        ' Cancel leaves item 0 empty, so a caller has to look at the error in item 1 before using
        ' the layers.
        Assert.Null(result.GetValue(0))
        Assert.Equal(20000, CType(result.GetValue(1), ApError).Number)
    End Sub

    <Fact>
    Public Sub FindLayers_BindsTheMapLayersOfTheConfiguredNode()
        Dim s As New ArcMapSession
        Dim catchment As IFeatureLayer = s.AddFeatureLayer("Catchment", esriGeometryType.esriGeometryPolygon)
        Dim line As IFeatureLayer = s.AddFeatureLayer("DrainageLine", esriGeometryType.esriGeometryPolyline)
        Dim mgr As ApProgWorkMgr = ApConfig.apProgMgr
        ' The layers are read from the MapViews/Layers/ApLayers node of the configured node, keyed
        ' by TagName.
        Dim layers As ApLayers = mgr.GetApLayers(mgr.pXMLMgr.GetNodeByName("FrameworkConfig/" & ApConfig.configNodeName & "/MapViews/Layers/ApLayers"), "TagName")
        For Each l As ApLayer In layers
            ' AllowNull lets a layer with no map match, DrainagePoint here, stay unbound instead
            ' of failing the search.
            l.AllowNull = True
        Next

        ' findLayers hands back an exception on failure, so Nothing means the search succeeded;
        ' its form is closed with OK.
        Dim err As ApplicationException = ArcMapSession.Answering(Of ApFWNet.ApForm, ApplicationException)(
            Sub(frm) ArcMapSession.Control(Of Button)(frm, "btnOK").PerformClick(),
            Function() ApConfig.findLayers(layers, "Data Management", "", 1, ""))

        Assert.Null(err)
        Assert.Same(catchment, layers.GetApLayerByTagName("Catchment").pLayer)
        Assert.Same(line, layers.GetApLayerByTagName("DrainageLine").pLayer)
        ' No DrainagePoint layer is in the map, so that entry stays unbound.
        Assert.Null(layers.GetApLayerByTagName("DrainagePoint").pLayer)
    End Sub
End Class

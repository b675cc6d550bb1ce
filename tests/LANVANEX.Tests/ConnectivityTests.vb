Imports Xunit
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>
''' Click and Choose serve the HEP element tests as well: they drive any command whose first dialog
''' picks input layers through combos named cboApInput1, cboApInput2 and so on.
''' </summary>
Public Class ConnectivityTests
    ''' <summary>Creates the command, OnCreate with the application, OnClick with the layer dialog accepted and every message answered; the texts shown.</summary>
    Friend Shared Function Click(ByVal s As ArcMapSession, ByVal cmd As ESRI.ArcGIS.SystemUI.ICommand, ByVal inputs As String(), ParamArray more As Action(Of Windows.Forms.Form)()) As String
        cmd.OnCreate(s.App)
        ' The steps run in this order: Choose for the layer dialog, then the caller's extra steps,
        ' then two OK clicks. With no extra steps the array holds three steps; the
        ' HydraulicElementID tests add one for the dialog that follows the layers.
        Dim d As New DialogDriver({Choose(inputs)}.Concat(more).Concat({DialogDriver.Click("OK"), DialogDriver.Click("OK")}).ToArray())
        d.Run(Sub() cmd.OnClick())
        ' The texts are joined with line feeds into one string, so the tests check them with
        ' Contains rather than by position.
        Return String.Join(vbLf, d.Texts)
    End Function

    ''' <summary>A step for the layer dialog: the input combos take these layers in order, then OK.</summary>
    Friend Shared Function Choose(ByVal inputs As String()) As Action(Of Windows.Forms.Form)
        Return Sub(frm)
                   ' Inputs map to combos by position plus one: inputs(0) goes to cboApInput1.
                   ' Combos past inputs.Length are left as the dialog set them, which is how the
                   ' points-only test leaves DrainageArea unchosen.
                   For i As Integer = 0 To inputs.Length - 1
                       ArcMapSession.Control(Of Windows.Forms.ComboBox)(frm, "cboApInput" & (i + 1)).SelectedItem = inputs(i)
                   Next
                   ArcMapSession.AcceptLayers(frm)
               End Sub
    End Function

    <Fact>
    Public Sub CatJunctionConnectivity_WritesOneRowPerAreaAndJunctionInside()
        Dim s As New ArcMapSession
        Dim hj As IFeatureClass = Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:int")
        Dim da As IFeatureClass = Layer(s, "DrainageArea", esriGeometryType.esriGeometryPolygon, "HYDROID:int")
        AddFeature(da, Square(0, 0, 10), "HYDROID", 100)
        AddFeature(da, Square(10, 0, 10), "HYDROID", 200)
        AddFeature(hj, Pt(5, 5), "HYDROID", 1)
        AddFeature(hj, Pt(15, 5), "HYDROID", 2)
        AddFeature(hj, Pt(12, 8), "HYDROID", 3)
        ' On the boundary of both areas: inside neither.
        AddFeature(hj, Pt(10, 5), "HYDROID", 4)

        ' Trace: junction 1 at (5,5) lies in area 100, junctions 2 at (15,5) and 3 at (12,8) lie
        ' in area 200, and junction 4 on their shared edge lies in neither, so three rows are
        ' expected.
        Dim texts As String = Click(s, New LANVANEX.CatJunctionConnectivity, {"HydroJunction", "DrainageArea"})

        Assert.Contains("3 connectivity established between Drainage Areas and HydroJunctions!", texts)
        ' Rows are compared as FEATUREID/JUNCTIONID strings in table order: area 100's one
        ' junction, then area 200's two.
        Assert.Equal({"100/1", "200/2", "200/3"}, Rows(MapTable(s, "DAJnConn"), "FEATUREID", "JUNCTIONID").ToArray())
    End Sub

    <Fact>
    Public Sub CatJunctionConnectivity_OnAMapOfPointsOnly_OffersNoDrainageArea()
        Dim s As New ArcMapSession
        AddFeature(Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:int"), Pt(5, 5), "HYDROID", 1)

        Dim texts As String = Click(s, New LANVANEX.CatJunctionConnectivity, {"HydroJunction"})

        Assert.Contains("InputLayer: DrainageArea is not set.", texts)
        ' Without a DrainageArea layer the command stops at its check and never reaches the
        ' connectivity message.
        Assert.DoesNotContain("connectivity established", texts)
    End Sub

    <Fact>
    Public Sub EdgeJunctionConnectivity_WritesTheJunctionsAtEachEdgesEnds()
        Dim s As New ArcMapSession
        Dim hj As IFeatureClass = Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:int")
        Dim he As IFeatureClass = Layer(s, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HYDROID:int")
        AddFeature(hj, Pt(0, 0), "HYDROID", 1)
        AddFeature(hj, Pt(10, 0), "HYDROID", 2)
        AddFeature(hj, Pt(10, 10), "HYDROID", 3)
        AddFeature(he, LineThrough(0, 0, 10, 0), "HYDROID", 50)
        AddFeature(he, LineThrough(10, 0, 5, 5, 10, 10), "HYDROID", 51)
        ' Its downstream end meets no junction.
        AddFeature(he, LineThrough(10, 10, 20, 20), "HYDROID", 52)

        ' Each edge end that meets a junction counts once: edge 50 finds 1 and 2, edge 51 (bent
        ' through (5,5)) finds 2 and 3, and edge 52 finds only 3 at its start, so 2 + 2 + 1 = 5.
        Dim texts As String = Click(s, New LANVANEX.EdgeJunctionConnectivity, {"HydroJunction", "HydroEdge"})

        Assert.Contains("5 connectivity established between HydroEdges and HydroJunctions!", texts)
        ' A missing junction is written as an empty TOJNID, shown as the trailing slash in
        ' "52/3/".
        Assert.Equal({"50/1/2", "51/2/3", "52/3/"}, Rows(MapTable(s, "EdgeJnConn"), "FEATUREID", "FROMJNID", "TOJNID").ToArray())
    End Sub

    ''' <summary>Two drainage areas (HYDROID 100 and 200) with the boundary 7 between them, a bridge
    ''' junction (HYDROID 1, Inlet, MAN) on it, empty HydroEdge and BoundaryDrainageLine, and an
    ''' empty DrainConn table; connections adds the DrainConn row and anything else, then Connect
    ''' HydroJunctions runs on them.</summary>
    Private Shared Function RunConnect(ByRef hj As IFeatureClass, ByRef he As IFeatureClass, ByRef dc As ITable, ByVal connections As Action(Of IFeatureClass, ITable)) As String
        ' The ByRef parameters hand the junction, edge and DrainConn tables back to the test,
        ' which reads them after the command has run.
        Dim s As New ArcMapSession
        s.AddRasterLayer("FlowDirGrid", 10, 1, Function(r, c) 1)
        Dim da As IFeatureClass = Layer(s, "DrainageArea", esriGeometryType.esriGeometryPolygon, "HYDROID:int", "JUNCTIONID:int")
        ' The two 5 x 5 areas meet along x = 5, where boundary 7 runs and junction 1 at (5,2)
        ' sits; their JUNCTIONID values 2 and 3 name junctions that only a test's connections step
        ' may add.
        AddFeature(da, Square(0, 0, 5), "HYDROID", 100, "JUNCTIONID", 2)
        AddFeature(da, Square(5, 0, 5), "HYDROID", 200, "JUNCTIONID", 3)
        Dim db As IFeatureClass = Layer(s, "DrainageBoundary", esriGeometryType.esriGeometryPolyline, "HYDROID:int")
        AddFeature(db, LineThrough(5, 0, 5, 5), "HYDROID", 7)
        hj = Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:int", "HYDRAULIC_TYPE_DESC", "JUNCTION_PLACEMENT_DESC", "CONNECTDONE:int")
        AddFeature(hj, Pt(5, 2), "HYDROID", 1, "HYDRAULIC_TYPE_DESC", "Inlet", "JUNCTION_PLACEMENT_DESC", "MAN")
        he = Layer(s, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HYDROID:int", "DRAINID:int", "FLOWDIR:int", "EDGETYPE:int", "FTYPE", "ENABLED", "ISPREFERRED:int")
        Layer(s, "BoundaryDrainageLine", esriGeometryType.esriGeometryPolyline, "DRAINID:int", "LINKID:int", "FTYPE")
        dc = s.AddTable("DrainConn", "FEATUREID:int", "FEATUREID1:int", "FEATUREID2:int", "CONNECTTYPE")
        ' connections runs before Click so its junctions and DrainConn rows exist when the command
        ' reads its inputs.
        connections(hj, dc)
        ' The seven names fill cboApInput1 to cboApInput7 in this order.
        Return Click(s, New LANVANEX.ConnectHydroJunctions, {"FlowDirGrid", "DrainageArea", "DrainageBoundary", "HydroJunction", "HydroEdge", "BoundaryDrainageLine", "DrainConn"})
    End Function

    <Fact>
    Public Sub ConnectHydroJunctions_EndsAtTheSpatialAnalystLicence()
        Dim hj As IFeatureClass = Nothing, he As IFeatureClass = Nothing, dc As ITable = Nothing
        Dim texts As String = RunConnect(hj, he, dc,
            Sub(junctions, conn)
                ' Junction 2 at (1,1) falls in area 100 and junction 3 at (9,1) in area 200,
                ' matching those areas' JUNCTIONID; the DrainConn row ties boundary 7 to both
                ' areas.
                AddFeature(junctions, Pt(1, 1), "HYDROID", 2)
                AddFeature(junctions, Pt(9, 1), "HYDROID", 3)
                ArcMapSession.AddRow(conn, "FEATUREID", 7, "FEATUREID1", 100, "FEATUREID2", 200)
            End Sub)

        Assert.Contains("The Spatial Analyst licence is not available", texts)
        ' The run stops at the cost path of the first area and its edit session is stopped without
        ' saving: no edge is written, the junction is not done, the connection rows are as they were.
        Assert.Empty(Rows(CType(he, ITable), "HYDROID"))
        ' There are three rows: the bridge junction 1 plus junctions 2 and 3, none of them marked
        ' done.
        Assert.Equal({"", "", ""}, Rows(CType(hj, ITable), "CONNECTDONE").ToArray())
        Assert.Equal({"7/100/200/"}, Rows(dc, "FEATUREID", "FEATUREID1", "FEATUREID2", "CONNECTTYPE").ToArray())
    End Sub

    <Fact>
    Public Sub ConnectHydroJunctions_ADrainConnRowWithoutItsFirstAreaMarksTheJunctionDone()
        Dim hj As IFeatureClass = Nothing, he As IFeatureClass = Nothing, dc As ITable = Nothing
        ' The DrainConn row leaves FEATUREID1 empty, so boundary 7 has no first area.
        Dim texts As String = RunConnect(hj, he, dc, Sub(junctions, conn) ArcMapSession.AddRow(conn, "FEATUREID", 7, "FEATUREID2", 200))

        ' Nothing can be connected, but the run ends and the junction is done.
        Assert.Contains("0 Bridge type HydroJunction(s)", texts)
        Assert.Empty(Rows(CType(he, ITable), "HYDROID"))
        Assert.Equal({"1"}, Rows(CType(hj, ITable), "CONNECTDONE").ToArray())
        Assert.Equal({"7//200/"}, Rows(dc, "FEATUREID", "FEATUREID1", "FEATUREID2", "CONNECTTYPE").ToArray())
    End Sub

    <Fact>
    Public Sub EdgeJunctionConnectivity_LogsASecondJunctionAtAnEnd()
        Dim s As New ArcMapSession
        Dim hj As IFeatureClass = Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:int")
        Dim he As IFeatureClass = Layer(s, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HYDROID:int")
        AddFeature(hj, Pt(0, 0), "HYDROID", 1)
        ' Junction 9 shares (0,0) with junction 1; as the second feature added it has OID 2, which
        ' is the OID the log line names.
        AddFeature(hj, Pt(0, 0), "HYDROID", 9)
        AddFeature(hj, Pt(10, 0), "HYDROID", 2)
        AddFeature(he, LineThrough(0, 0, 10, 0), "HYDROID", 50)
        ' The cutoff is one second back from now, so a log written during this run passes the
        ' last-write-time filter while older logs left in the temp folder do not.
        Dim since As Date = Date.Now.AddSeconds(-1)

        Dim texts As String = Click(s, New LANVANEX.EdgeJunctionConnectivity, {"HydroJunction", "HydroEdge"})

        ' The first junction found is kept; the log names the second, and opening it in Notepad fails here.
        Assert.Equal({"50/1/2"}, Rows(MapTable(s, "EdgeJnConn"), "FEATUREID", "FROMJNID", "TOJNID").ToArray())
        Dim logs As String() = IO.Directory.GetFiles(IO.Path.GetTempPath(), "EdgeJnConnectivity*.log").Where(Function(f) IO.File.GetLastWriteTime(f) >= since).ToArray()
        Assert.Contains(logs, Function(f) IO.File.ReadAllText(f).Contains("More than one junction found at the from point of the edge with OID = 1. OID of the Junction  = 2"))
        Assert.Contains("EdgeJunctionConnectivity: File not found.", texts)
        ' Only the logs this run matched are deleted, leaving other files in the temp folder
        ' alone.
        Array.ForEach(logs, AddressOf IO.File.Delete)
    End Sub
End Class

Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

Public Class TraceTests
    Private Const Dataset As String = "FrameworkConfig/ArcHydroTools/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='Default']"

    Private Shared Sub SetConfig(ByVal sPath As String, ByVal sValue As String)
        ArcHydroNet.ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sPath).text = sValue
    End Sub

    ''' <summary>The impact points, the network's catalog unit polygon 0101 over them, and the
    ''' network's flowline workspace nets/0101/0101.gdb: Mill Creek from (0, 200) and Fox Run from
    ''' (200, 200) meet at (100, 100), Mill Creek goes on down x = 100 through (100, 0) to (100, -100), each
    ''' line digitized downstream; with bShortOutlet, a line of length 10 goes on below the last one;
    ''' with bTributary, Fox Run from (100, 200) joins it at (0, 100).</summary>
    Private Shared Function Build(ByVal s As ArcMapSession, Optional ByVal bShortOutlet As Boolean = False, Optional ByVal bTributary As Boolean = False) As IFeatureLayer
        Dim pts As IFeatureLayer = AddLayer(s, "ImpactPoint", esriGeometryType.esriGeometryPoint, "NAME", "HYDROID:int")
        AddFeature(pts, Pt(5, 50), "NAME", "P1", "HYDROID", 7)
        AddFeature(pts, Pt(5, 150), "NAME", "P2", "HYDROID", 8)
        Dim np As IFeatureLayer = AddLayer(s, "NetworkPoly", esriGeometryType.esriGeometryPolygon, "NAME")
        AddFeature(np, Square(-500, -500, 1000), "NAME", "0101")
        Dim cu As IFeatureLayer = AddLayer(s, "CUPolygon", esriGeometryType.esriGeometryPolygon, "NAME")
        AddFeature(cu, Square(-500, -500, 1000), "NAME", "0101")

        Dim nets As String = Path.Combine(s.Folder, "nets")
        Dim data As String = Path.Combine(s.Folder, "cu")
        Directory.CreateDirectory(nets) : Directory.CreateDirectory(data)
        Dim ws As IFeatureWorkspace = CType(New FileGDBWorkspaceFactory().OpenFromFile(nets & "\0101\0101.gdb", 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New Fields
        Dim g As IFieldEdit = New Field
        Dim gd As IGeometryDefEdit = New GeometryDef
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        g.Name_2 = "SHAPE" : g.Type_2 = esriFieldType.esriFieldTypeGeometry : g.GeometryDef_2 = gd
        flds.AddField(g)
        Dim fc As IFeatureClass = ws.CreateFeatureClass("NHDFlowline", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "SHAPE", "")
        ArcMapSession.AddFields(fc, "REACHCODE", "GNIS_NAME", "COMID:int")
        Features.AddFeature(fc, LineThrough(0, 300, 0, 200), "REACHCODE", "01010001000001", "GNIS_NAME", "", "COMID", 101)
        Features.AddFeature(fc, LineThrough(0, 200, 0, 100), "REACHCODE", "01010001000002", "GNIS_NAME", "Mill Creek", "COMID", 102)
        Features.AddFeature(fc, LineThrough(0, 100, 0, 0), "REACHCODE", "01010001000003", "GNIS_NAME", "Mill Creek", "COMID", 103)
        Features.AddFeature(fc, LineThrough(0, 0, 0, -100), "REACHCODE", "01010001000004", "GNIS_NAME", "Mill Creek", "COMID", 104)
        If bShortOutlet Then Features.AddFeature(fc, LineThrough(0, -100, 0, -110), "REACHCODE", "01010001000005", "GNIS_NAME", "Mill Creek", "COMID", 105)
        If bTributary Then Features.AddFeature(fc, LineThrough(100, 200, 0, 100), "REACHCODE", "01010001000005", "GNIS_NAME", "Fox Run", "COMID", 105)
        CType(ws, MemWorkspace).CreateGeometricNetwork("HYDRO_NET", {fc})

        SetConfig(Dataset & "/ApFunction[@TagName='GlobalPointDelineation']/DataPath", data)
        SetConfig(Dataset & "/ApFunction[@TagName='NHDTrace']/ApLayers[@TagName='HYDRO_NET']/DataPath", nets)
        SetConfig("FrameworkConfig/ArcHydroTools/ApFunctions/ApFunction[@TagName='GlobalPointDelineation']/GlobalDataPath", data)
        Return pts
    End Function

    Private Shared Function Layer(ByVal s As ArcMapSession, ByVal name As String) As ITable
        Return CType(ArcHydroNet.ApConfig.apProgMgr.pUtils.GetpLayerByName(s.Map, name), IFeatureLayer).FeatureClass
    End Function

    Private Shared Function Table(ByVal s As ArcMapSession, ByVal name As String) As ITable
        Dim tc As ITableCollection = CType(s.Map, ITableCollection)
        For i As Integer = 0 To tc.TableCount - 1
            If CType(tc.Table(i), IDataset).Name = name Then Return tc.Table(i)
        Next
        Return Nothing
    End Function

    ''' <summary>Each feature's vertices, "x,y x,y ...".</summary>
    Private Shared Function Vertices(ByVal t As ITable) As List(Of String)
        Dim l As New List(Of String)
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow
        While r IsNot Nothing
            Dim pc As IPointCollection = CType(CType(r, IFeature).Shape, IPointCollection)
            l.Add(String.Join(" ", Enumerable.Range(0, pc.PointCount).Select(Function(k) pc.Point(k).X & "," & pc.Point(k).Y)))
            r = c.NextRow
        End While
        Return l
    End Function

    ''' <summary>Each row's values of the fields, joined by "|".</summary>
    Private Shared Function Rows(ByVal t As ITable, ParamArray fields As String()) As List(Of String)
        Dim cols As List(Of Object)() = fields.Select(Function(f) Values(t, f)).ToArray()
        Return Enumerable.Range(0, cols(0).Count).Select(Function(k) String.Join("|", cols.Select(Function(c) c(k).ToString()))).ToList()
    End Function

    ''' <summary>Generate Impact Trace: the layer dialog (points, network and unit polygons), then
    ''' "process all?" and the trace's messages answered OK.</summary>
    Private Shared Function RunGenerate(ByVal s As ArcMapSession, Optional ByVal sOutput As String = "ImpactTrace") As DialogDriver
        Dim cmd As New ImpactAnalysis.GenerateImpactTrace
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "ImpactPoint"
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "NetworkPoly"
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput3").SelectedItem = "CUPolygon"
                ArcMapSession.Control(Of TextBox)(frm, "txtApOutput1").Text = sOutput
                DialogDriver.Click("OK")(frm)
            End Sub, DialogDriver.Click("OK"), DialogDriver.Click("OK"), DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())
        Return driver
    End Function

    ''' <summary>Impact Trace: the layer dialog (network and unit polygons), then a left click at the
    ''' point, its messages answered OK; beforeClick runs between the two.</summary>
    Private Shared Function RunImpactTrace(ByVal s As ArcMapSession, ByVal pt As IPoint, Optional ByVal beforeClick As Action = Nothing) As DialogDriver
        Dim tool As New ImpactAnalysis.ImpactTrace
        tool.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "NetworkPoly"
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "CUPolygon"
                DialogDriver.Click("OK")(frm)
            End Sub)
        driver.Run(Sub() tool.OnClick())
        If beforeClick IsNot Nothing Then beforeClick()
        Dim dt As ESRI.ArcGIS.Display.IDisplayTransformation = CType(s.Map, IActiveView).ScreenDisplay.DisplayTransformation
        Dim env As New Envelope
        env.PutCoords(-200, -100, 200, 300)
        dt.VisibleBounds = env
        dt.DeviceFrame = New ESRI.ArcGIS.esriSystem.tagRECT With {.left = 0, .top = 0, .right = 400, .bottom = 400}
        Dim x, y As Integer
        dt.FromMapPoint(pt, x, y)
        Dim driver2 As New DialogDriver(DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        driver2.Run(Sub()
                        tool.OnMouseDown(1, 0, x, y)
                        tool.OnMouseUp(1, 0, x, y)
                    End Sub)
        Return driver2
    End Function

    <Fact>
    Public Sub GenerateImpactTrace_TracesEachPointUpTheNetwork()
        Dim s As New ArcMapSession
        Build(s)

        Dim driver As DialogDriver = RunGenerate(s)

        ' Each point's trace starts on its flowline and goes up the network (the code asks the
        ' solver for upstream), against the digitized direction: the first line from the point
        ' to its end, then each line above it; the line below is not reached. The second point
        ' is traced as the first was.
        Assert.Equal(3, driver.Texts.Count)
        Assert.Equal("Generate Impact Trace: Generate Impact Trace successfully completed", driver.Texts(2))
        Assert.Equal({"0,50 0,0 0,200 0,100 0,300 0,200", "0,150 0,100 0,300 0,200"}, Vertices(Layer(s, "ImpactTrace")))
        Assert.Equal({"7", "8"}, Rows(Layer(s, "ImpactTrace"), "IMPACTID"))
        ' TracePath: the distance to the network, then one row per run of lines with one name.
        Assert.Equal({"0|Mill Creek|0|0", "1|Mill Creek|150|150", "2|Unnamed stream|100|250",
                      "0|Mill Creek|0|0", "1|Mill Creek|50|50", "2|Unnamed stream|100|150"},
                     Rows(Table(s, "TracePath"), "SEQUENCEID", "GNIS_NAME", "DISTANCE", "CUMDIST"))
        Assert.Equal({"0|", "1|103", "2|102", "3|101", "0|", "1|102", "2|101"}, Rows(Table(s, "TracePathDetails"), "SEQUENCEID", "COMID"))
    End Sub

    <Fact>
    Public Sub GenerateImpactTrace_AgainAppendsToTheMapsTraceLayerInTheOutputLocation()
        Dim s As New ArcMapSession
        Build(s)
        ' The output location, as written in the configuration, ends with the path separator.
        SetConfig("FrameworkConfig/ArcHydroTools/ProgParams/VectorLocation", Path.Combine(s.Folder, "out.gdb") & Path.DirectorySeparatorChar)
        RunGenerate(s)

        ' ImpactTrace is now a map layer in the output location: the second run takes it as its
        ' output and writes the point's trace into it again.
        Dim driver As DialogDriver = RunGenerate(s)

        Assert.Contains("Generate Impact Trace: Generate Impact Trace successfully completed", driver.Texts)
        Assert.Equal({7, 8}, Values(Layer(s, "ImpactTrace"), "IMPACTID").Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub GenerateImpactTrace_Again_DeletesThePathRowsOfTheOldTrace()
        Dim s As New ArcMapSession
        Build(s)
        SetConfig("FrameworkConfig/ArcHydroTools/ProgParams/VectorLocation", Path.Combine(s.Folder, "out.gdb") & Path.DirectorySeparatorChar)
        RunGenerate(s)
        ' An earlier trace of P1 with its HydroID 50, and its path rows (FEATUREID 50).
        Features.AddFeature(CType(Layer(s, "ImpactTrace"), IFeatureClass), LineThrough(0, 50, 0, 0), "HYDROID", 50, "IMPACTID", 7)
        ArcMapSession.AddRow(Table(s, "TracePath"), "FEATUREID", 50, "SEQUENCEID", 0, "GNIS_NAME", "Mill Creek")
        ArcMapSession.AddRow(Table(s, "TracePathDetails"), "FEATUREID", 50, "SEQUENCEID", 0, "COMID", 103)

        RunGenerate(s)

        ' The rerun replaces P1's traces, and the path rows of the old trace go with it.
        Assert.Equal({7, 8}, Values(Layer(s, "ImpactTrace"), "IMPACTID").Select(Function(v) CInt(v)))
        Assert.DoesNotContain(50, Values(Table(s, "TracePath"), "FEATUREID").Where(Function(v) Not IsDBNull(v)).Select(Function(v) CInt(v)))
        Assert.DoesNotContain(50, Values(Table(s, "TracePathDetails"), "FEATUREID").Where(Function(v) Not IsDBNull(v)).Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub GenerateImpactTrace_AgainFailingBelowAConfluence_KeepsTheOldTrace()
        Dim s As New ArcMapSession
        ' Fox Run joins Mill Creek at (0, 100), above P1's line.
        Dim pts As IFeatureLayer = Build(s, bTributary:=True)
        SetConfig("FrameworkConfig/ArcHydroTools/ProgParams/VectorLocation", Path.Combine(s.Folder, "out.gdb") & Path.DirectorySeparatorChar)
        SelectWhere(pts, "HYDROID = 8")
        RunGenerate(s)
        ' P1's earlier trace.
        Features.AddFeature(CType(Layer(s, "ImpactTrace"), IFeatureClass), LineThrough(0, 50, 0, 0), "IMPACTID", 7)

        SelectWhere(pts, "HYDROID = 7")
        Dim driver As DialogDriver = RunGenerate(s)

        ' Below the confluence the new trace fails; its edits are abandoned, and P1 keeps its
        ' earlier trace.
        Assert.Contains(driver.Texts, Function(t) t.Contains("System.IndexOutOfRangeException"))
        Assert.Equal({7, 8}, Values(Layer(s, "ImpactTrace"), "IMPACTID").Select(Function(v) CInt(v)).OrderBy(Function(v) v))
    End Sub

    <Fact>
    Public Sub GenerateImpactTrace_AwayFromTheNetwork_EndsAtTheSpatialAnalystLicence()
        Dim s As New ArcMapSession
        Dim pts As IFeatureLayer = Build(s)
        AddFeature(pts, Pt(300, 300), "NAME", "P3", "HYDROID", 9)
        Dim fdr As String = Path.Combine(s.Folder, "cu", "0101")
        Directory.CreateDirectory(fdr)
        File.WriteAllText(Path.Combine(fdr, "Fdr.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "1 1" & vbLf & "1 1" & vbLf)

        Dim driver As DialogDriver = RunGenerate(s)

        ' P1 and P2 lie on the network: they are traced. No network line lies near P3: the path
        ' to the network is sought down the flow directions of its unit, which needs the Spatial
        ' Analyst licence; the job reports it and goes on.
        Assert.Equal(4, driver.Texts.Count)
        Assert.StartsWith("Generate Impact Trace: System.Runtime.InteropServices.COMException", driver.Texts(2))
        Assert.Contains("The Spatial Analyst licence is not available", driver.Texts(2))
        Assert.Equal({7, 8, 9}, Values(Layer(s, "ImpactTrace"), "IMPACTID").Select(Function(v) CInt(v)))
        Assert.Equal("Generate Impact Trace: Generate Impact Trace successfully completed", driver.Texts(3))
    End Sub

    <Fact>
    Public Sub GenerateImpactTrace_BesideAShortLineInsideTheSearchCircle_StartsOnThatLine()
        Dim s As New ArcMapSession
        Dim pts As IFeatureLayer = Build(s, bShortOutlet:=True)
        AddFeature(pts, Pt(3, -105), "NAME", "P4", "HYDROID", 10)
        SelectWhere(pts, "NAME = 'P4'")

        Dim driver As DialogDriver = RunGenerate(s)

        ' The point lies 3 from the last line, which lies wholly inside the search circle, and
        ' about 6 from the line above it: its trace starts on the last line.
        Assert.Contains("Generate Impact Trace: Generate Impact Trace successfully completed", driver.Texts)
        Assert.Equal({"0|", "1|105", "2|104", "3|103", "4|102", "5|101"}, Rows(Table(s, "TracePathDetails"), "SEQUENCEID", "COMID"))
    End Sub

    <Fact>
    Public Sub ImpactTrace_TracesFromTheClickedPoint()
        Dim s As New ArcMapSession
        Build(s)
        Dim driver2 As DialogDriver = RunImpactTrace(s, Pt(5, 150))

        ' The click lies by the second line from the top: its trace goes from there up the network.
        Assert.Equal({"Impact Trace: Impact Trace successfully completed"}, driver2.Texts)
        Assert.Equal({"0,150 0,100 0,300 0,200"}, Vertices(Layer(s, "ImpactTrace")))
        Assert.Equal({"0|Mill Creek|0|0", "1|Mill Creek|50|50", "2|Unnamed stream|100|150"},
                     Rows(Table(s, "TracePath"), "SEQUENCEID", "GNIS_NAME", "DISTANCE", "CUMDIST"))
    End Sub

    <Fact>
    Public Sub ImpactTrace_AppendsThePathOfTheNextCatalogUnit()
        Dim s As New ArcMapSession
        Build(s)
        ' The unit's trace layer holds the traced lines (HydroID 900), and CUTracePath that
        ' trace's path row; its fields lie in another order than TracePath's.
        Dim cut As IFeatureLayer = AddLayer(s, "CUImpactTrace", esriGeometryType.esriGeometryPolyline, "HYDROID:int", "COMID:int")
        For comid As Integer = 101 To 104
            AddFeature(cut, LineThrough(0, 0, 0, 1), "HYDROID", 900, "COMID", comid)
        Next
        ArcMapSession.AddRow(s.AddTable("CUTracePath", "GNIS_NAME", "DISTANCE:double", "CUMDIST:double", "FEATUREID:int", "SEQUENCEID:int"),
                             "GNIS_NAME", "Big River", "DISTANCE", 1000.0, "CUMDIST", 1000.0, "FEATUREID", 900, "SEQUENCEID", 1)
        Dim driver As DialogDriver = RunImpactTrace(s, Pt(5, 150))

        ' The unit's path row follows the point's own rows, its CUMDIST added to theirs.
        Assert.Equal({"Impact Trace: Impact Trace successfully completed"}, driver.Texts)
        Assert.Equal({"0|Mill Creek|0|0", "1|Mill Creek|50|50", "2|Unnamed stream|100|150", "3|Big River|1000|1150"},
                     Rows(Table(s, "TracePath"), "SEQUENCEID", "GNIS_NAME", "DISTANCE", "CUMDIST"))
    End Sub

    <Fact>
    Public Sub ImpactTrace_WhileTheUserEdits_LeavesTheUsersEditSession()
        Dim s As New ArcMapSession
        Dim pts As IFeatureLayer = Build(s)
        Dim ed As ESRI.ArcGIS.Editor.IEditor = ArcHydroNet.ApConfig.Editor
        Dim iName As Integer = pts.FeatureClass.FindField("NAME")

        ' With the tool active, the user starts editing the points and changes a name.
        Dim driver As DialogDriver = RunImpactTrace(s, Pt(5, 150),
            Sub()
                ed.StartEditing(CType(s.Workspace, IWorkspace))
                ed.StartOperation()
                Dim p As IFeature = pts.FeatureClass.GetFeature(1)
                p.Value(iName) = "P1 moved"
                p.Store()
            End Sub)

        ' The trace can't start its own session and reports the error; the user's session and
        ' unsaved edit stay.
        Assert.Contains(driver.Texts, Function(t) t.Contains("An edit session is already open."))
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, ed.EditState)
        Assert.Equal("P1 moved", pts.FeatureClass.GetFeature(1).Value(iName))
    End Sub

    <Fact>
    Public Sub GetTracePolylines_TwoLinesThroughThePoint_EachKeepsItsOwnPart()
        Dim s As New ArcMapSession
        Dim lines As IFeatureLayer = AddLayer(s, "Lines", esriGeometryType.esriGeometryPolyline)
        AddFeature(lines, LineThrough(0, 100, 0, 0))
        AddFeature(lines, LineThrough(-50, 50, 50, 50))

        Dim ht As Hashtable = ImpactAnalysis.ApConfigImpact.GetTracePolylines(Pt(0, 50), lines.FeatureClass, New List(Of Long) From {1, 2})

        ' Both lines pass through the point: each is stored as its own part from the point on.
        Dim parts As IEnumerable(Of String) = {1L, 2L}.Select(Function(k) CType(ht(k), IPointCollection)).Select(Function(pc) String.Join(" ", Enumerable.Range(0, pc.PointCount).Select(Function(j) pc.Point(j).X & "," & pc.Point(j).Y)))
        Assert.Equal({"0,50 0,0", "0,50 50,50"}, parts)
    End Sub
End Class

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
    ''' network's flowline workspace nets/0101/0101.gdb with one line along y = 0.</summary>
    Private Shared Function Build(ByVal s As ArcMapSession) As IFeatureLayer
        Dim pts As IFeatureLayer = AddLayer(s, "ImpactPoint", esriGeometryType.esriGeometryPoint, "NAME", "HYDROID:int")
        AddFeature(pts, Pt(5, 0.5), "NAME", "P1", "HYDROID", 7)
        Dim np As IFeatureLayer = AddLayer(s, "NetworkPoly", esriGeometryType.esriGeometryPolygon, "NAME")
        AddFeature(np, Square(-50, -50, 100), "NAME", "0101")
        Dim cu As IFeatureLayer = AddLayer(s, "CUPolygon", esriGeometryType.esriGeometryPolygon, "NAME")
        AddFeature(cu, Square(-50, -50, 100), "NAME", "0101")

        Dim nets As String = Path.Combine(s.Folder, "nets")
        Dim data As String = Path.Combine(s.Folder, "cu")
        Directory.CreateDirectory(nets) : Directory.CreateDirectory(data)
        Dim ws As IFeatureWorkspace = CType(New FileGDBWorkspaceFactory().OpenFromFile(nets & "\0101\0101.gdb", 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New Fields
        For Each f As String In {"REACHCODE", "GNIS_NAME", "COMID"}
            Dim fe As IFieldEdit = New Field
            fe.Name_2 = f
            flds.AddField(fe)
        Next
        Dim g As IFieldEdit = New Field
        Dim gd As IGeometryDefEdit = New GeometryDef
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        g.Name_2 = "SHAPE" : g.Type_2 = esriFieldType.esriFieldTypeGeometry : g.GeometryDef_2 = gd
        flds.AddField(g)
        Dim fc As IFeatureClass = ws.CreateFeatureClass("NHDFlowline", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "SHAPE", "")
        Features.AddFeature(fc, LineThrough(0, 0, 20, 0), "REACHCODE", "01010001000001", "GNIS_NAME", "Mill Creek")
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

    <Fact>
    Public Sub GenerateImpactTrace_ReportsTheEmptyTraceOfEachPoint()
        Dim s As New ArcMapSession
        Build(s)

        Dim driver As DialogDriver = RunGenerate(s)

        ' The point lies on the network line; the network's trace finds nothing, which the job
        ' reports, and the point's trace is written with its IMPACTID and no path rows.
        Assert.Contains("Generate Impact Trace: Trace does not return any feature.", driver.Texts)
        Assert.Contains("Generate Impact Trace: Generate Impact Trace successfully completed", driver.Texts)
        Assert.Equal({7}, Values(Layer(s, "ImpactTrace"), "IMPACTID").Select(Function(v) CInt(v)))
        Assert.Empty(Values(Table(s, "TracePath"), "FEATUREID"))
        Assert.Empty(Values(Table(s, "TracePathDetails"), "FEATUREID"))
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
        Assert.Equal({7}, Values(Layer(s, "ImpactTrace"), "IMPACTID").Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub GenerateImpactTrace_AwayFromTheNetwork_EndsAtTheSpatialAnalystLicence()
        Dim s As New ArcMapSession
        Dim pts As IFeatureLayer = Build(s)
        AddFeature(pts, Pt(5, 30), "NAME", "P2", "HYDROID", 8)
        Dim fdr As String = Path.Combine(s.Folder, "cu", "0101")
        Directory.CreateDirectory(fdr)
        File.WriteAllText(Path.Combine(fdr, "Fdr.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "1 1" & vbLf & "1 1" & vbLf)

        Dim driver As DialogDriver = RunGenerate(s)

        ' P1 lies on the network line: its trace finds nothing. No network line lies near P2: the
        ' path to the network is sought down the flow directions of its unit, which needs the
        ' Spatial Analyst licence; the job reports each point's own message.
        Assert.Equal(5, driver.Texts.Count)
        Assert.Equal("Generate Impact Trace: Trace does not return any feature.", driver.Texts(2))
        Assert.StartsWith("Generate Impact Trace: System.Runtime.InteropServices.COMException", driver.Texts(3))
        Assert.Contains("The Spatial Analyst licence is not available", driver.Texts(3))
        Assert.Equal({7, 8}, Values(Layer(s, "ImpactTrace"), "IMPACTID").Select(Function(v) CInt(v)))
        Assert.Contains("Generate Impact Trace: Generate Impact Trace successfully completed", driver.Texts)
    End Sub

    <Fact>
    Public Sub ImpactTrace_TracesFromTheClickedPoint()
        Dim s As New ArcMapSession
        Build(s)
        Dim tool As New ImpactAnalysis.ImpactTrace
        tool.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "NetworkPoly"
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "CUPolygon"
                DialogDriver.Click("OK")(frm)
            End Sub)
        driver.Run(Sub() tool.OnClick())
        Dim dt As ESRI.ArcGIS.Display.IDisplayTransformation = CType(s.Map, IActiveView).ScreenDisplay.DisplayTransformation
        Dim env As New Envelope
        env.PutCoords(0, -10, 20, 10)
        dt.VisibleBounds = env
        dt.DeviceFrame = New ESRI.ArcGIS.esriSystem.tagRECT With {.left = 0, .top = 0, .right = 200, .bottom = 200}
        Dim x, y As Integer
        dt.FromMapPoint(Pt(5, 0.5), x, y)
        Dim driver2 As New DialogDriver(DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        driver2.Run(Sub()
                        tool.OnMouseDown(1, 0, x, y)
                        tool.OnMouseUp(1, 0, x, y)
                    End Sub)

        ' The clicked point lies on the network line: the trace finds nothing there, and an empty
        ' trace is written.
        Assert.Equal({"Impact Trace: Trace does not return any feature.", "Impact Trace: Impact Trace successfully completed"}, driver2.Texts)
        Assert.Single(Values(Layer(s, "ImpactTrace"), "IMPACTID"))
        Assert.Empty(Values(Table(s, "TracePath"), "FEATUREID"))
    End Sub
End Class

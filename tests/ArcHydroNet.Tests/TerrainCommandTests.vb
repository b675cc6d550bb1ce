Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports TestSupport

''' <summary>The terrain and sink commands of part 002: each runs from OnClick through the layer
''' dialog into its work function, and ends where it first needs Spatial Analyst or a tool.</summary>
Public Class TerrainCommandTests
    ''' <summary>
    ''' Most of these tests end where the command first needs Spatial Analyst, so they look for this
    ''' message.
    ''' </summary>
    Private Const NoSpatialAnalyst As String = "The Spatial Analyst licence is not available"

    ''' <summary>A map with a DEM, a lake polygon and a stream line.</summary>
    Private Shared Function NewSession(Optional ByVal lakeFields As String() = Nothing) As ArcMapSession
        Dim s As New ArcMapSession
        s.AddRasterLayer("Elevation", 10, 10, Function(r, c) 100 - r - c)
        ' If no list is passed, the lakes get all four fields. A test can pass fewer fields to
        ' drop FILLELEV or ISSINK.
        Dim lakes As IFeatureLayer = s.AddFeatureLayer("Lakes", esriGeometryType.esriGeometryPolygon, If(lakeFields, {"FILLELEV", "LEVELELEV", "HYDROID", "ISSINK"}))
        ' The single lake is a square with no attribute values set.
        AddFeature(lakes.FeatureClass, Square(20, 20, 20))
        Dim streams As IFeatureLayer = s.AddFeatureLayer("Streams", esriGeometryType.esriGeometryPolyline, "HYDROID", "FROMELEV", "TOELEV")
        ' Stream 7 runs diagonally from (5,95) to (95,5), and its elevations are stored as the
        ' text values 95 and 5.
        AddFeature(streams.FeatureClass, LineThrough(5, 95, 95, 5), "FROMELEV", "95", "TOELEV", "5", "HYDROID", "7")
        Return s
    End Function

    ''' <summary>A step that fills the empty text boxes of a dialog with "1" and presses OK.</summary>
    Private Shared Sub FillAndOK(ByVal frm As Form)
        For Each tb As TextBox In DialogDriver.AllControls(frm).OfType(Of TextBox)()
            ' Only empty boxes are filled, so values the dialog already offers are left as they
            ' are.
            If tb.Text = "" Then tb.Text = "1"
        Next
        DialogDriver.Click("OK")(frm)
    End Sub

    ''' <summary>Creates the command, hands it the application and clicks it; the layer dialog takes
    ''' the first fitting layers, every later dialog is filled and confirmed. The dialogs' texts.</summary>
    Private Shared Function Click(Of T As ICommand)(ByVal s As ArcMapSession, ParamArray steps As Action(Of Form)()) As String
        Dim cmd As ICommand = Activator.CreateInstance(Of T)()
        cmd.OnCreate(s.App)
        ' Every command under test must report ArcHydroNet as its category.
        Assert.Equal("ArcHydroNet", cmd.Category)
        ' With no steps given, the layer dialog is accepted and up to three later dialogs are
        ' filled and confirmed.
        If steps.Length = 0 Then steps = {AddressOf ArcMapSession.AcceptLayers, AddressOf FillAndOK, AddressOf FillAndOK, AddressOf FillAndOK}
        Dim d As New DialogDriver(steps)
        d.Run(Sub() cmd.OnClick())
        Return String.Join(vbLf, d.Texts)
    End Function

    Private Shared Function OutputClass(ByVal s As ArcMapSession, ByVal name As String) As IFeatureClass
        ' Output classes are opened from Layers.gdb in the session folder.
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(s.Folder, "Layers.gdb"), 0), IFeatureWorkspace)
        Return ws.OpenFeatureClass(name)
    End Function

    <Fact>
    Public Sub SinkPreScreen_AsksTheAreaThreshold_AndEndsAtSpatialAnalyst()
        Dim texts As String = Click(Of ArcHydroNet.SinkPreScreen)(NewSession())
        Assert.Contains("Sink Prescreening", texts)
        Assert.Contains(NoSpatialAnalyst, texts)
    End Sub

    <Fact>
    Public Sub SinkPreScreen_EndingAtSpatialAnalyst_KeepsTheUsersOpenEditSessionAndItsEdits()
        Dim s As ArcMapSession = NewSession()
        ' The user is editing the lakes: the lake gets HydroID 5, not saved yet.
        Dim lakes As IFeatureClass = s.Workspace.OpenFeatureClass("Lakes")
        Dim editor As ESRI.ArcGIS.Editor.IEditor = ArcHydroNet.ApConfig.Editor
        editor.StartEditing(CType(lakes, IDataset).Workspace)
        Dim f As IFeature = lakes.GetFeature(1)
        ' The lake's HydroID becomes "5" inside the user's session and is never saved.
        f.Value(lakes.FindField("HYDROID")) = "5"
        f.Store()

        Dim texts As String = Click(Of ArcHydroNet.SinkPreScreen)(s)

        ' The command starts no session of its own; its failure leaves the user's session and edit.
        Assert.Contains(NoSpatialAnalyst, texts)
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, editor.EditState)
        Assert.Equal("5", CStr(lakes.GetFeature(1).Value(lakes.FindField("HYDROID"))))
        ' Stopping without saving closes the session and discards the test edit.
        editor.StopEditing(False)
    End Sub

    <Fact>
    Public Sub SinkEval_AsksForTheLinearUnit_CreatesItsOutputsWithTheirFields_AndEndsAtSpatialAnalyst()
        Dim s As ArcMapSession = NewSession()
        ' Only two steps are given: the layer dialog is accepted, and the following question is
        ' answered Yes.
        Dim texts As String = Click(Of ArcHydroNet.SinkEval)(s, AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("Yes"))
        ' The DEM's spatial reference has no z unit.
        Assert.Contains("Spatial reference does not have a z unit factor", texts)
        Assert.Contains(NoSpatialAnalyst, texts)
        Dim sinks As IFeatureClass = OutputClass(s, "SinkPoly")
        For Each f As String In {"HYDROID", "FILLDEPTH", "FILLAREA", "FILLVOLUME", "DRAINAREA"}
            ' The field name is the assertion message, so a failure names the field that is
            ' missing.
            Assert.True(sinks.FindField(f) >= 0, f)
        Next
        Assert.Equal(esriGeometryType.esriGeometryPolygon, sinks.ShapeType)
    End Sub

    <Fact>
    Public Sub DeprEval_EndsAtSpatialAnalyst()
        Dim s As ArcMapSession = NewSession()
        Assert.Contains(NoSpatialAnalyst, Click(Of ArcHydroNet.DeprEval)(s, AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("Yes")))
        ' The Depression output exists with its FILLVOLUME field even though the run stops before
        ' any raster work.
        Assert.True(OutputClass(s, "Depression").FindField("FILLVOLUME") >= 0)
    End Sub

    <Fact>
    Public Sub SinkBurn_OnAnEmptyLakeLayer_SaysSo()
        Dim s As ArcMapSession = NewSession()
        ' Layer(1) is the Lakes layer here, since Layer(0) is Streams. It is replaced by a lake
        ' layer that has no features.
        s.Map.DeleteLayer(s.Map.Layer(1))
        s.AddFeatureLayer("EmptyLakes", esriGeometryType.esriGeometryPolygon, "FILLELEV", "LEVELELEV")
        Assert.Contains("EmptyLakes is an empty feature class", Click(Of ArcHydroNet.SinkBurn)(s))
    End Sub

    <Fact>
    Public Sub SinkBurn_TakesALakeLayerWithoutFILLELEV_WritesLevelDEM_AsksTheFillField_AndEndsAtSpatialAnalyst()
        Dim chosen As String = Nothing, layerRows As String = Nothing
        ' These lakes have no FILLELEV, so the fill field has to be chosen in a later dialog.
        Dim s As ArcMapSession = NewSession({"LEVELELEV", "HYDROID"})
        Dim texts As String = Click(Of ArcHydroNet.SinkBurn)(s,
            Sub(frm)
                ' RawDEM and Lake are read (combos), LevelDEM is written (a text box).
                layerRows = String.Join(",", DialogDriver.AllControls(frm).Where(Function(c) TypeOf c Is ComboBox OrElse TypeOf c Is TextBox).Select(Function(c) c.GetType().Name & ":" & c.Text))
                ArcMapSession.AcceptLayers(frm)
            End Sub,
            Sub(frm)
                Dim cbo As ComboBox = ArcMapSession.Control(Of ComboBox)(frm, "cboFillField")
                ' The fill field combo's items are kept as a comma-separated list.
                chosen = String.Join(",", cbo.Items.Cast(Of String))
                DialogDriver.Click("OK")(frm)
            End Sub)
        Assert.Equal("ComboBox:Elevation,ComboBox:Lakes,TextBox:LevelDEM", layerRows)
        ' The raster output's folder: <map>/<map>/ beside the document.
        Assert.True(IO.Directory.Exists(IO.Path.Combine(s.Folder, "Layers", "Layers")))
        ' The last choice offered for the fill field is "None".
        Assert.Equal("None", chosen.Split(","c).Last())
        Assert.Contains("Level DEM", texts)
        Assert.Contains(NoSpatialAnalyst, texts)
    End Sub

    <Fact>
    Public Sub DerangedFlowDirection_EndsAtSpatialAnalyst()
        Assert.Contains(NoSpatialAnalyst, Click(Of ArcHydroNet.DerangedFlowDirection)(NewSession()))
    End Sub

    <Fact>
    Public Sub GenerateSinkGrid_WithoutSelection_OffersAllFeatures_AndEndsAtSpatialAnalyst()
        Dim texts As String = Click(Of ArcHydroNet.GenerateSinkGrid)(NewSession())
        Assert.Contains("There are no selected features in the layer Lakes", texts)
        Assert.Contains(NoSpatialAnalyst, texts)
    End Sub

    <Fact>
    Public Sub GenerateSinkGrid_WithASelectedLake_DoesNotAsk()
        Dim s As ArcMapSession = NewSession()
        ' A Nothing filter with a new selection selects every lake, so the command has no reason
        ' to ask about processing all features.
        CType(s.Map.Layer(1), IFeatureSelection).SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
        Dim texts As String = Click(Of ArcHydroNet.GenerateSinkGrid)(s)
        Assert.DoesNotContain("There are no selected features", texts)
        Assert.Contains(NoSpatialAnalyst, texts)
    End Sub

    <Fact>
    Public Sub GenerateSinkGrid_LakesWithoutIsSink_AreRefusedByTheDialog()
        Dim texts As String = Click(Of ArcHydroNet.GenerateSinkGrid)(NewSession({"HYDROID"}))
        ' A lake layer without ISSINK is rejected by the layer dialog, and the run never reaches
        ' Spatial Analyst.
        Assert.Contains("Field ISSINK (ISSINK) is missing in Lakes", texts)
        Assert.DoesNotContain(NoSpatialAnalyst, texts)
    End Sub

    <Fact>
    Public Sub BowlingSinks_EndsAtSpatialAnalyst()
        Dim s As ArcMapSession = NewSession()
        Assert.Contains(NoSpatialAnalyst, Click(Of ArcHydroNet.BowlingSinks)(s))
        ' The SinkPoint output with its HYDROID field is created before the run stops.
        Assert.True(OutputClass(s, "SinkPoint").FindField("HYDROID") >= 0)
    End Sub

    <Fact>
    Public Sub BowlingSinksWithLine_EndsAtSpatialAnalyst()
        Assert.Contains(NoSpatialAnalyst, Click(Of ArcHydroNet.BowlingSinksWithLine)(NewSession()))
    End Sub

    <Fact>
    Public Sub GenerateCombinedLinkGrid_EndsAtSpatialAnalyst()
        Assert.Contains(NoSpatialAnalyst, Click(Of ArcHydroNet.GenerateCombinedLinkGrid)(NewSession()))
    End Sub

    <Fact>
    Public Sub AgreeSlopeBurn_WritesEditPointsAndTheirRaster_AndEndsAtSpatialAnalyst()
        Dim s As ArcMapSession = NewSession()
        Assert.Contains(NoSpatialAnalyst, Click(Of ArcHydroNet.AgreeSlopeBurn)(s))
        Dim points As IFeatureClass = OutputClass(s, "EditPoints")
        Assert.True(points.FeatureCount(Nothing) > 0)
        ' The first edit point carries FEATUREID 7, which is the HydroID of the only stream.
        Assert.Equal(7, CInt(points.GetFeature(points.Search(Nothing, False).NextFeature().OID).Value(points.FindField("FEATUREID"))))
        ' The edit point raster in the temporary folder: the points' ELEVNEW in cells of the DEM's size.
        Dim rasters As IEnumDataset = CType(New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory().OpenFromFile(IO.Path.GetTempPath(), 0), IWorkspace).Datasets(esriDatasetType.esriDTRasterDataset)
        ' The temporary folder is searched for rasters, and the last one whose name starts with
        ' EditPt is kept.
        Dim raster As MemRaster = Nothing
        Dim d As IDataset = rasters.Next()
        While d IsNot Nothing
            If d.Name.StartsWith("EditPt") Then raster = CType(d, MemRaster)
            d = rasters.Next()
        End While
        Dim elev As New List(Of Double)
        Dim cur As IFeatureCursor = points.Search(Nothing, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            elev.Add(CDbl(f.Value(points.FindField("ELEVNEW"))))
            f = cur.NextFeature()
        End While
        ' The cell size must be 10, and the smallest raster value must equal the lowest ELEVNEW,
        ' which shows the raster holds the points' values.
        Assert.Equal(10.0, raster.CellSize)
        Assert.Equal(elev.Min(), New ESRI.ArcGIS.DataSourcesRaster.RasterStatistics(raster).Minimum)
    End Sub

    <Fact>
    Public Sub AgreeSlopeBurn_LineStartingOnNoData_GetsItsOwnStartPoint()
        Dim s As New ArcMapSession
        ' Only the cell in row 0, column 9 is NaN; every other cell follows 100 minus row minus
        ' column.
        s.AddRasterLayer("Elevation", 10, 10, Function(r, c) If(r = 0 AndAlso c = 9, Double.NaN, 100 - r - c))
        Dim streams As IFeatureLayer = s.AddFeatureLayer("Streams", esriGeometryType.esriGeometryPolyline, "HYDROID", "FROMELEV", "TOELEV")
        AddFeature(streams.FeatureClass, LineThrough(5, 95, 95, 5), "FROMELEV", "95", "TOELEV", "5", "HYDROID", "7")
        ' Stream 8 runs straight down from (95,95) to (95,25), so its first point falls on that
        ' NaN cell.
        AddFeature(streams.FeatureClass, LineThrough(95, 95, 95, 25), "FROMELEV", "90", "TOELEV", "20", "HYDROID", "8")
        Assert.Contains(NoSpatialAnalyst, Click(Of ArcHydroNet.AgreeSlopeBurn)(s))
        Dim points As IFeatureClass = OutputClass(s, "EditPoints")
        ' The second line starts on the DEM's NoData cell: its start point is still written, there.
        Dim starts As New List(Of IFeature)
        Dim cur As IFeatureCursor = points.Search(Nothing, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            Dim p As IPoint = CType(f.Shape, IPoint)
            ' Start points are matched by their exact coordinates (95,95).
            If p.X = 95 AndAlso p.Y = 95 Then starts.Add(f)
            f = cur.NextFeature()
        End While
        Assert.Equal(1, starts.Count)
        Assert.Equal(8, CInt(starts(0).Value(points.FindField("FEATUREID"))))
        ' ELEVOLD stays null because the DEM has no value under this point.
        Assert.True(IsDBNull(starts(0).Value(points.FindField("ELEVOLD"))))
    End Sub

    <Fact>
    Public Sub AgreeSlopeBurn_StreamWithoutElevations_IsRefused()
        Dim s As ArcMapSession = NewSession()
        Dim streams As IFeatureClass = CType(s.Map.Layer(0), IFeatureLayer).FeatureClass
        Dim f As IFeature = streams.GetFeature(1)
        ' A null FROMELEV on the only stream must make the command refuse before it reaches
        ' Spatial Analyst.
        f.Value(streams.FindField("FROMELEV")) = DBNull.Value
        f.Store()
        Dim texts As String = Click(Of ArcHydroNet.AgreeSlopeBurn)(s)
        Assert.Contains("Null value found for From Elevation field", texts)
        Assert.DoesNotContain(NoSpatialAnalyst, texts)
    End Sub

    <Fact>
    Public Sub FlowDirWithStreams_AsksForItsToolbox()
        Assert.Contains("Please make sure the Arc Hydro Tools toolbox has been added", Click(Of ArcHydroNet.FlowDirWithStreams)(NewSession()))
    End Sub

    <Fact>
    Public Sub CreateArcHydroGPTools_ReportsTheMissingFunctionFactory()
        Assert.Contains("No geoprocessing function factory 'archydro'", Click(Of ArcHydroNet.CreateArcHydroGPTools)(NewSession()))
    End Sub

    <Fact>
    Public Sub CreateArcHydroGPTools_LeavesTheToolboxBesideTheAssembliesAsItIs()
        Dim tbx As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArcHydro Tools.tbx")
        ' An empty file is enough for the command to treat the toolbox as already there.
        IO.File.WriteAllText(tbx, "")
        Try
            Assert.Contains(tbx & " already exist and will not be created!", Click(Of ArcHydroNet.CreateArcHydroGPTools)(NewSession()))
        Finally
            ' The file is deleted even if the assertion fails, so the missing-factory test does
            ' not find a toolbox left behind.
            IO.File.Delete(tbx)
        End Try
    End Sub

    <Fact>
    Public Sub CancelledDialog_EndsQuietly()
        ' The first dialog is cancelled straight away.
        Dim texts As String = Click(Of ArcHydroNet.SinkEval)(NewSession(), DialogDriver.Click("Cancel"))
        ' Splitting on line feeds gives a single element only when at most one text was collected,
        ' so cancelling must show no further message.
        Assert.Equal(1, texts.Split(CChar(vbLf)).Length)
    End Sub
End Class

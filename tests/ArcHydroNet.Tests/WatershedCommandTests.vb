Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>The basin length, main flow path and watershed delineation commands of part 002.</summary>
Public Class WatershedCommandTests
    Private Shared ReadOnly Fields As String() = {"NAME", "DESCRIPTION", "HYDROID:int", "GRIDID:int", "DRAINID:int", "SRCTYPE:int", "SNAPON:int", "FROM_NODE:int", "TO_NODE:int",
                                                  "NEXTDOWNID:int", "COMID:int", "GRID_CODE:int", "BATCHDONE:int", "DRAINAREA:double"}

    ''' <summary>A 10 x 10 grid of 10 m cells and one polygon, point and line layer, each with the integer fields the commands read.</summary>
    Private Shared Function Basins(ByRef polys As IFeatureClass, ByRef pts As IFeatureClass) As ArcMapSession
        Dim s As New ArcMapSession
        ' The value drops by 1 per row and by 1 per column, from 100 at cell (0, 0) to 82 at cell
        ' (9, 9), so the whole surface slopes steadily one way.
        s.AddRasterLayer("Elevation", 10, 10, Function(r, c) 100 - r - c)
        ' The polygon and point classes go back through the ByRef arguments so each test can add
        ' its own features to them.
        polys = s.AddFeatureLayer("Basins", esriGeometryType.esriGeometryPolygon, Fields).FeatureClass
        pts = s.AddFeatureLayer("Points", esriGeometryType.esriGeometryPoint, Fields).FeatureClass
        ' The line layer is not returned; tests that need it look it up by name with Lines.
        s.AddFeatureLayer("Lines", esriGeometryType.esriGeometryPolyline, Fields)
        Return s
    End Function

    ''' <summary>
    ''' Returns the class of the first layer named "Lines", or Nothing if the map has none.
    ''' </summary>
    Private Shared Function Lines(ByVal s As ArcMapSession) As IFeatureClass
        For i As Integer = 0 To s.Map.LayerCount - 1
            If s.Map.Layer(i).Name = "Lines" Then Return CType(s.Map.Layer(i), IFeatureLayer).FeatureClass
        Next
        Return Nothing
    End Function

    ''' <summary>Clicks the command, accepts the layers and answers every further question with OK.</summary>
    Private Shared Function Click(ByVal cmd As ESRI.ArcGIS.SystemUI.ICommand, ByVal s As ArcMapSession) As String
        cmd.OnCreate(s.App)
        ' The steps are given in the order the dialogs appear: the layer dialog first, then up to
        ' three message or form dialogs, each answered with OK.
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())
        ' Joining every dialog text with line feeds lets a test look for one message with
        ' Assert.Contains, wherever it came in the run.
        Return String.Join(vbLf, d.Texts)
    End Function

    <Fact>
    Public Sub BasinLength_EndsAtSpatialAnalyst()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        ' Basin 7 spans the square from (10, 10) with side 60. The inlet (SRCTYPE 1) and the
        ' outlet (SRCTYPE 0) below lie inside it, near opposite corners, and carry DRAINID 7 to
        ' tie them to the basin.
        AddFeature(polys, Square(10, 10, 60), "HYDROID", 7)
        AddFeature(pts, Pt(15, 65), "DRAINID", 7, "SRCTYPE", 1)
        AddFeature(pts, Pt(65, 15), "DRAINID", 7, "SRCTYPE", 0)
        ' The run gets through the layer choice and the basin and point checks, and stops at the
        ' licence message.
        Assert.Contains("The Spatial Analyst licence is not available", Click(New ArcHydroNet.BasinLength, s))
    End Sub

    <Fact>
    Public Sub BasinLength_OneCellBasinGetsItsRowAndABasinWithoutInletIsLeft()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        ' Basin 7 is a single 10 m square, one cell of the grid, and it has both an inlet and an
        ' outlet.
        AddFeature(polys, Square(20, 20, 10), "HYDROID", 7)
        AddFeature(pts, Pt(22, 22), "DRAINID", 7, "SRCTYPE", 1)
        AddFeature(pts, Pt(28, 28), "DRAINID", 7, "SRCTYPE", 0)
        ' Basin 9 has an outlet but no SRCTYPE 1 point, so it has no inlet.
        AddFeature(polys, Square(40, 40, 50), "HYDROID", 9)
        AddFeature(pts, Pt(45, 45), "DRAINID", 9, "SRCTYPE", 0)
        Assert.Contains("Basin Length computation successfully completed.", Click(New ArcHydroNet.BasinLength, s))
        ' The output class is read from layer 0, where the test expects the command's result layer
        ' to be.
        Dim fc As IFeatureClass = CType(s.Map.Layer(0), IFeatureLayer).FeatureClass
        Assert.Equal("BasinLength", fc.AliasName)
        ' One row only, for basin 7; basin 9 without an inlet gets no row.
        Assert.Equal(1, fc.FeatureCount(Nothing))
        Dim row As IFeature = fc.Search(Nothing, False).NextFeature
        Assert.Equal(7, CInt(row.Value(fc.FindField("DRAINID"))))
        ' A one-cell basin gets its row, but its LENGTHMI is left null.
        Assert.True(IsDBNull(row.Value(fc.FindField("LENGTHMI"))))
    End Sub

    <Fact>
    Public Sub BasinLength_BasinWithoutHydroID_StopsAndLeavesNoEditSessionOpen()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        ' The polygon gets no HYDROID value, so the command meets a drainage feature without one.
        AddFeature(polys, Square(10, 10, 60))
        ' The second run must not meet the first run's edit session still open.
        For run As Integer = 1 To 2
            ' Each run uses a new command object, so only the session and editor state carry over
            ' from the first run to the second.
            Assert.Contains("HydroID is not assigned to the drainage feature!", Click(New ArcHydroNet.BasinLength, s))
        Next
    End Sub

    <Fact>
    Public Sub BasinLengthPoints_EndsAtSpatialAnalyst()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        AddFeature(polys, Square(10, 10, 60), "HYDROID", 7)
        ' The flow path runs diagonally across basin 7 and is tied to it by DRAINID 7, which
        ' equals the basin's HYDROID.
        AddFeature(Lines(s), LineThrough(15, 65, 65, 15), "DRAINID", 7)
        Assert.Contains("The Spatial Analyst licence is not available", Click(New ArcHydroNet.BasinLengthPoints, s))
    End Sub

    <Fact>
    Public Sub BasinLengthPoints_BasinWithoutFlowPath_StopsAndLeavesNoEditSessionOpen()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        ' No line is added, so the message names DRAINID 7, the basin's HYDROID, as the path that
        ' is missing.
        AddFeature(polys, Square(10, 10, 60), "HYDROID", 7)
        ' The second run must not meet the first run's edit session still open.
        For run As Integer = 1 To 2
            Assert.Contains("There is no longest flow path feature with DRAINID = 7.", Click(New ArcHydroNet.BasinLengthPoints, s))
        Next
    End Sub

    <Fact>
    Public Sub MainChannel_EndsAtSpatialAnalyst()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        AddFeature(polys, Square(10, 10, 60), "HYDROID", 7)
        ' Only an outlet is given; the test expects the main flow path command to need no inlet
        ' before it reaches the licence check.
        AddFeature(pts, Pt(65, 15), "DRAINID", 7, "SRCTYPE", 0)
        Assert.Contains("The Spatial Analyst licence is not available", Click(New ArcHydroNet.MainChannel, s))
    End Sub

    <Fact>
    Public Sub MainChannel_LongestGeometryIsTheLongerOfTwoNearlyEqualPaths()
        Dim paths As New GeometryBag
        ' The two paths differ in length by only 0.2, so checking 120.4 to six decimals shows that
        ' the first, longer path was picked and not the second.
        CType(paths, IGeometryCollection).AddGeometry(LineThrough(0, 0, 120.4, 0))
        CType(paths, IGeometryCollection).AddGeometry(LineThrough(0, 10, 120.2, 10))
        Dim longest As IPolyline = CType(New ArcHydroNet.MainChannel().GetLongestGeometry(CType(paths, IGeometryCollection)), IPolyline)
        Assert.Equal(120.4, longest.Length, 6)
    End Sub

    <Fact>
    Public Sub MultiPointsDelineation_EndsAtTheDelineationAndClosesItsEdits()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        ' Both points have SNAPON 0. The delineation fails, and the test checks the message and
        ' that the editor is left in the not-editing state.
        AddFeature(pts, Pt(65, 15), "NAME", "Out", "DESCRIPTION", "outlet", "SRCTYPE", 0, "SNAPON", 0)
        AddFeature(pts, Pt(15, 65), "NAME", "In", "DESCRIPTION", "inlet", "SRCTYPE", 1, "SNAPON", 0)
        Assert.Contains("Watershed could not be delineated from the outlet points!", Click(New ArcHydroNet.MultiPointsDelineation, s))
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing, ArcHydroNet.ApConfig.Editor.EditState)
    End Sub

    <Fact>
    Public Sub MultiPointsDelineation_KeepsNoOutputPointsOfAFailedRun()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        AddFeature(pts, Pt(65, 15), "NAME", "Out", "DESCRIPTION", "outlet", "SRCTYPE", 0, "SNAPON", 0)
        ' The dialog texts are ignored; only what the failed run leaves in the output geodatabase
        ' is checked.
        Click(New ArcHydroNet.MultiPointsDelineation, s)
        ' The outputs are made in Layers.gdb beside the document, the input points are in data.gdb.
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(s.Folder, "Layers.gdb"), 0), IFeatureWorkspace)
        ' A failed run keeps no point in WatershedPoint.
        Assert.Equal(0, ws.OpenFeatureClass("WatershedPoint").FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub PolygonDelineation_MarksFailedPolygonsAndSkipsDoneOnes()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        ' BATCHDONE 0 marks a polygon still to do, and 1 marks one already done.
        Dim todo As IFeature = AddFeature(polys, Square(10, 10, 30), "BATCHDONE", 0)
        Dim done As IFeature = AddFeature(polys, Square(50, 50, 30), "BATCHDONE", 1)
        ' None of the 2 polygons is processed. The double space before 2 is part of the message as
        ' the test expects it.
        Assert.Contains("0 batch polygon(s) processed from  2 polygon(s)", Click(New ArcHydroNet.PolygonDelineation, s))
        Dim i As Integer = polys.FindField("BATCHDONE")
        ' The polygon that was tried and failed is marked -1.
        Assert.Equal(-1, CInt(polys.GetFeature(todo.OID).Value(i)))
        ' The polygon already done is skipped and keeps its 1.
        Assert.Equal(1, CInt(polys.GetFeature(done.OID).Value(i)))
    End Sub

    <Fact>
    Public Sub NHDPlusDelineation_MapClickMarksThePointAndEndsAtSpatialAnalyst()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        ' The catchment polygon carries COMID 5, which the flowline below shares, and GRID_CODE 1.
        AddFeature(polys, Square(10, 10, 60), "COMID", 5, "GRID_CODE", 1)
        ' The NHDFlow table is created with its FROMCOMID and TOCOMID fields but no rows.
        s.AddTable("NHDFlow", "FROMCOMID:int", "TOCOMID:int")
        ' A flowline through the map point under pixel (40, 40).
        Dim mp As IPoint = CType(s.App, ESRI.ArcGIS.ArcMapUI.IMxApplication).Display.FocusScreen.DisplayTransformation.ToMapPoint(40, 40)
        ' The flowline is 60 map units long, centred on the clicked point, with COMID 5 matching
        ' the catchment.
        AddFeature(Lines(s), LineThrough(mp.X - 30, mp.Y, mp.X + 30, mp.Y), "COMID", 5)
        Dim tool As New ArcHydroNet.NHDPlusDelineation
        tool.OnCreate(s.App)
        ' The tool is clicked first, as from a toolbar, then the map click is sent as OnMouseDown
        ' with button 1 at pixel (40, 40).
        tool.OnClick()
        ' The layer dialog and up to two messages are answered.
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        d.Run(Sub() tool.OnMouseDown(1, 0, 40, 40))
        Assert.Contains("The Spatial Analyst licence is not available", String.Join(vbLf, d.Texts))
        ' After the run the map's graphics container holds at least one element, the mark left by
        ' the click.
        Dim gc As IGraphicsContainer = CType(s.Map, IGraphicsContainer)
        gc.Reset()
        Assert.NotNull(gc.Next())
    End Sub

    <Fact>
    Public Sub NHDPlusDelineation_ClickBesideAFlowlineEndsAtSpatialAnalyst()
        Dim polys As IFeatureClass = Nothing, pts As IFeatureClass = Nothing
        Dim s As ArcMapSession = Basins(polys, pts)
        AddFeature(polys, Square(10, 10, 60), "COMID", 5, "GRID_CODE", 1)
        s.AddTable("NHDFlow", "FROMCOMID:int", "TOCOMID:int")
        ' A flowline 4 map units (less than the 10 m cell) beside the map point under pixel (40, 40).
        Dim mp As IPoint = CType(s.App, ESRI.ArcGIS.ArcMapUI.IMxApplication).Display.FocusScreen.DisplayTransformation.ToMapPoint(40, 40)
        ' The flowline lies 4 units off the clicked point, so the click has to be matched to a
        ' line that does not pass through it.
        AddFeature(Lines(s), LineThrough(mp.X - 30, mp.Y + 4, mp.X + 30, mp.Y + 4), "COMID", 5)
        Dim tool As New ArcHydroNet.NHDPlusDelineation
        tool.OnCreate(s.App)
        tool.OnClick()
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        d.Run(Sub() tool.OnMouseDown(1, 0, 40, 40))
        Assert.Contains("The Spatial Analyst licence is not available", String.Join(vbLf, d.Texts))
    End Sub
End Class

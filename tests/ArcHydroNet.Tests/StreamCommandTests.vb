Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>The stream commands of part 002.</summary>
Public Class StreamCommandTests
    ''' <summary>Streams 1→2, 2→3 and 4→3 (FROM_NODE → TO_NODE), each a straight line.</summary>
    Private Shared Function Streams(ByVal s As ArcMapSession) As IFeatureLayer
        Dim layer As IFeatureLayer = s.AddFeatureLayer("Streams", esriGeometryType.esriGeometryPolyline, "HYDROID:int", "NEXTDOWNID:int", "FROM_NODE:int", "TO_NODE:int")
        ' Each array holds the from node, the to node, then x1, y1 and x2, y2. The third line runs
        ' up from (100,0) and meets the second at (100,100).
        For Each l As Double() In {New Double() {1, 2, 0, 100, 50, 100}, New Double() {2, 3, 50, 100, 100, 100}, New Double() {4, 3, 100, 0, 100, 100}}
            ' Only the node numbers are set here; HYDROID and NEXTDOWNID stay empty.
            AddFeature(layer.FeatureClass, LineThrough(l(2), l(3), l(4), l(5)), "FROM_NODE", CInt(l(0)), "TO_NODE", CInt(l(1)))
        Next
        Return layer
    End Function

    <Fact>
    Public Sub DrainageLineSloping3D_WritesTheElevations()
        Dim s As New ArcMapSession
        Dim layer As IFeatureLayer = Streams(s)
        Dim cmd As New ArcHydroNet.DrainageLineSloping3D
        cmd.OnCreate(s.App)
        ' The layer dialog takes the first fitting layers, and the following dialogs are closed
        ' with OK.
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())
        Dim fc As IFeatureClass = layer.FeatureClass
        Dim vals As New List(Of String)
        For oid As Integer = 1 To 3
            Dim f As IFeature = fc.GetFeature(oid)
            ' FROMELEV and TOELEV are joined with "/" for each of the three lines, in object ID
            ' order.
            vals.Add(f.Value(fc.FindField("FROMELEV")) & "/" & f.Value(fc.FindField("TOELEV")))
        Next
        Assert.Contains("Assign stream slope operation successfully completed.", String.Join(vbLf, d.Texts))
        ' Each line drops by the drop elevation from its upstream end; the junction node 3 gets one elevation.
        Assert.Equal({"10000/9990", "9990/9980", "10000/9990"}, vals.ToArray())
    End Sub

    <Fact>
    Public Sub DrainageLineSloping3D_KeepsTheUsersOpenEditSessionAndItsEdits()
        Dim s As New ArcMapSession
        Dim fc As IFeatureClass = Streams(s).FeatureClass
        ' The user is editing the streams: the first line gets HydroID 11, not saved yet.
        Dim editor As ESRI.ArcGIS.Editor.IEditor = ArcHydroNet.ApConfig.Editor
        editor.StartEditing(CType(fc, IDataset).Workspace)
        Dim f As IFeature = fc.GetFeature(1)
        ' A HydroID of 11 is stored inside the open session and never saved. It must still be
        ' there after the command.
        f.Value(fc.FindField("HYDROID")) = 11
        f.Store()
        Dim cmd As New ArcHydroNet.DrainageLineSloping3D
        cmd.OnCreate(s.App)
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())

        ' Assign Stream Slope can't open its own session; the user's session and edit stay.
        Assert.Contains("An edit session is already open.", String.Join(vbLf, d.Texts))
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, editor.EditState)
        Assert.Equal(11, CInt(fc.GetFeature(1).Value(fc.FindField("HYDROID"))))
        ' Stopping without saving drops the test edit and closes the session.
        editor.StopEditing(False)
    End Sub
    <Fact>
    Public Sub HydroRiverFromDigitizedRiver_MakesDrainageLinesWithHydroIDsAndNodes()
        Dim s As New ArcMapSession
        Streams(s)
        ' The flow direction raster holds the value 1 in every cell.
        s.AddRasterLayer("Fdr", 10, 10, Function(r, c) 1)
        Dim cmd As New ArcHydroNet.HydroRiverFromDigitizedRiver
        cmd.OnCreate(s.App)
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())
        ' The joined dialog texts are passed as the failure message, so a failing run shows what
        ' the command reported.
        Assert.True(String.Join(vbLf, d.Texts).Contains("Drainage Line from Stream: 3 drainage line(s) created in DrainageLine."), String.Join(vbLf, d.Texts))
        ' The drainage lines are read from the map's first layer, which is where the command's new
        ' output ends up here.
        Dim fc As IFeatureClass = CType(s.Map.Layer(0), IFeatureLayer).FeatureClass
        Dim vals As New List(Of String)
        For oid As Integer = 1 To 3
            Dim f As IFeature = fc.GetFeature(oid)
            vals.Add(String.Join("/", {"HYDROID", "GRIDID", "FROM_NODE", "TO_NODE"}.Select(Function(n) CStr(f.Value(fc.FindField(n))))))
        Next
        ' Consecutive HydroIDs; the junction at (100,100) is one node, sorted by length the ends get 1-4.
        Assert.Equal({"1/1/1/2", "2/2/2/3", "3/3/4/3"}, vals.ToArray())
    End Sub
    ''' <summary>A DEM, catchments and drainage lines with the fields the watershed commands read.</summary>
    Private Shared Function Watershed() As ArcMapSession
        Dim s As New ArcMapSession
        ' The DEM falls by one for each row and each column, so cells hold 100 minus row minus
        ' column.
        s.AddRasterLayer("Elevation", 10, 10, Function(r, c) 100 - r - c)
        s.AddFeatureLayer("Catchments", esriGeometryType.esriGeometryPolygon, "HYDROID", "GRIDID", "DRAINID", "DRAINAREA")
        s.AddFeatureLayer("Lines", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "NEXTDOWNID")
        Return s
    End Function

    Private Shared Function Click(Of T As ESRI.ArcGIS.SystemUI.ICommand)(ByVal s As ArcMapSession) As String
        ' The type parameter must have a parameterless constructor; the command then gets the
        ' application through OnCreate before it is clicked.
        Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = Activator.CreateInstance(Of T)()
        cmd.OnCreate(s.App)
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())
        Return String.Join(vbLf, d.Texts)
    End Function

    <Fact>
    Public Sub StreamLinkHydroRiver_EndsAtSpatialAnalyst()
        Assert.Contains("The Spatial Analyst licence is not available", Click(Of ArcHydroNet.StreamLinkHydroRiver)(Watershed()))
    End Sub

    ''' <summary>A feature class in a geodatabase folder as a user writes it (README: Geodatabases): shapes as WKT, no SHAPE_Area.</summary>
    Private Shared Sub WriteFeatureClass(ByVal sGdb As String, ByVal sName As String, ByVal sGeometry As String, ByVal fields As String(), ParamArray rows As Object()())
        Dim dt As New System.Data.DataTable(sName)
        ' The column's GeometryType extended property records the shape type, and the SHAPE values
        ' are WKT strings.
        dt.Columns.Add("SHAPE").ExtendedProperties("GeometryType") = sGeometry
        For Each sField As String In fields
            ' Every attribute column is typed Integer.
            dt.Columns.Add(sField, GetType(Integer))
        Next
        For Each r As Object() In rows
            ' Each row array lists its values in column order: the WKT shape first, then the
            ' fields in the order given.
            dt.Rows.Add(r)
        Next
        Dim ds As New System.Data.DataSet
        ds.Tables.Add(dt)
        ' WriteSchema keeps the column types and the GeometryType property in the file, so the
        ' class can be read back with them.
        ds.WriteXml(IO.Path.Combine(sGdb, sName & ".xml"), System.Data.XmlWriteMode.WriteSchema)
    End Sub

    <Fact>
    Public Sub PopulateDrainAreaforDL_AddsTheAdjointAreaAndCopiesItToTheLines()
        Dim s As New ArcMapSession
        Dim sGdb As String = IO.Path.Combine(s.Folder, "own.gdb")
        IO.Directory.CreateDirectory(sGdb)
        WriteFeatureClass(sGdb, "Catchment", "esriGeometryPolygon", {"HYDROID", "GRIDID"}, {"POLYGON ((0 0, 0 10, 10 10, 10 0, 0 0))", 1, 11}, {"POLYGON ((10 0, 10 20, 30 20, 30 0, 10 0))", 2, 12})
        WriteFeatureClass(sGdb, "AdjointCatchment", "esriGeometryPolygon", {"GRIDID"}, {"POLYGON ((0 20, 0 50, 30 50, 30 20, 0 20))", 12})
        WriteFeatureClass(sGdb, "DrainageLine", "esriGeometryPolyline", {"HYDROID", "DRAINID"}, {"LINESTRING (1 0, 1 5)", 21, 1}, {"LINESTRING (2 0, 2 5)", 22, 2}, {"LINESTRING (3 0, 3 5)", 23, 3})
        ' The folder of XML files is opened as a file geodatabase, and its three classes become
        ' layers of the map.
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(sGdb, 0), IFeatureWorkspace)
        For Each sName As String In {"Catchment", "AdjointCatchment", "DrainageLine"}
            s.Map.AddLayer(New FeatureLayer With {.Name = sName, .FeatureClass = ws.OpenFeatureClass(sName)})
        Next
        Assert.Contains("Populate DrainArea for Drainage Line successfully completed.", Click(Of ArcHydroNet.PopulateDrainAreaforDL)(s))
        ' The assertions read the classes that ReadBack returns for the folder, not the layers in
        ' the map.
        Dim disk As IFeatureWorkspace = ArcMapSession.ReadBack(sGdb, "disk.gdb")
        ' Each lookup opens the class twice, once to find the DRAINAREA field and once to read the
        ' feature.
        Dim DrainArea As Func(Of String, Integer, Object) = Function(sClass, oid) disk.OpenFeatureClass(sClass).GetFeature(oid).Value(disk.OpenFeatureClass(sClass).FindField("DRAINAREA"))
        ' Its own area, plus the adjoint catchment's where one has its GRIDID; a line takes its catchment's.
        Assert.Equal({100.0, 1300.0}, {DrainArea("Catchment", 1), DrainArea("Catchment", 2)})
        Assert.Equal({100.0, 1300.0, DBNull.Value}, {DrainArea("DrainageLine", 1), DrainArea("DrainageLine", 2), DrainArea("DrainageLine", 3)})
    End Sub

    <Fact>
    Public Sub GetClosestFeature_HandsBackTheDistanceOfTheClosestLine()
        Dim s As New ArcMapSession
        Dim fc As IFeatureClass = s.AddFeatureLayer("Edges", esriGeometryType.esriGeometryPolyline).FeatureClass
        AddFeature(fc, LineThrough(0, 1, 10, 1))
        AddFeature(fc, LineThrough(0, 3, 10, 3))
        Dim dAway As Double
        ' From (5,0), the line at y = 1 is 1 away and the line at y = 3 is 3 away. Both lie within
        ' the search distance of 5, so feature 1 and a distance of 1 are handed back.
        Dim f As IFeature = ArcHydroNet.ApConfig.GetClosestFeature(Pt(5, 0), fc, 5, dAway)
        Assert.Equal("1/1", f.OID & "/" & dAway)
    End Sub
End Class

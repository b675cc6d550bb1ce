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
        For Each l As Double() In {New Double() {1, 2, 0, 100, 50, 100}, New Double() {2, 3, 50, 100, 100, 100}, New Double() {4, 3, 100, 0, 100, 100}}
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
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())
        Dim fc As IFeatureClass = layer.FeatureClass
        Dim vals As New List(Of String)
        For oid As Integer = 1 To 3
            Dim f As IFeature = fc.GetFeature(oid)
            vals.Add(f.Value(fc.FindField("FROMELEV")) & "/" & f.Value(fc.FindField("TOELEV")))
        Next
        Assert.Contains("Assign stream slope operation successfully completed.", String.Join(vbLf, d.Texts))
        ' Each line drops by the drop elevation from its upstream end; the junction node 3 gets one elevation.
        Assert.Equal({"10000/9990", "9990/9980", "10000/9990"}, vals.ToArray())
    End Sub
    <Fact>
    Public Sub HydroRiverFromDigitizedRiver_MakesDrainageLinesWithHydroIDsAndNodes()
        Dim s As New ArcMapSession
        Streams(s)
        s.AddRasterLayer("Fdr", 10, 10, Function(r, c) 1)
        Dim cmd As New ArcHydroNet.HydroRiverFromDigitizedRiver
        cmd.OnCreate(s.App)
        Dim d As New DialogDriver(AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())
        Assert.True(String.Join(vbLf, d.Texts).Contains("Drainage Line from Stream: 3 drainage line(s) created in DrainageLine."), String.Join(vbLf, d.Texts))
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
        s.AddRasterLayer("Elevation", 10, 10, Function(r, c) 100 - r - c)
        s.AddFeatureLayer("Catchments", esriGeometryType.esriGeometryPolygon, "HYDROID", "GRIDID", "DRAINID", "DRAINAREA")
        s.AddFeatureLayer("Lines", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "NEXTDOWNID")
        Return s
    End Function

    Private Shared Function Click(Of T As ESRI.ArcGIS.SystemUI.ICommand)(ByVal s As ArcMapSession) As String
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

    <Fact>
    Public Sub PopulateDrainAreaforDL_AddsTheAdjointAreaAndCopiesItToTheLines()
        Dim s As New ArcMapSession
        Dim catchments As IFeatureClass = s.AddFeatureLayer("Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:int", "GRIDID:int", "DRAINAREA:double").FeatureClass
        Dim adjoint As IFeatureClass = s.AddFeatureLayer("AdjointCatchment", esriGeometryType.esriGeometryPolygon, "GRIDID:int").FeatureClass
        Dim lines As IFeatureClass = s.AddFeatureLayer("DrainageLine", esriGeometryType.esriGeometryPolyline, "HYDROID:int", "DRAINID:int").FeatureClass
        AddFeature(catchments, Square(0, 0, 10), "HYDROID", 1, "GRIDID", 11)
        AddFeature(catchments, Square(10, 0, 20), "HYDROID", 2, "GRIDID", 12)
        AddFeature(adjoint, Square(0, 20, 30), "GRIDID", 12)
        For Each id As Integer In {1, 2, 3}
            AddFeature(lines, LineThrough(id, 0, id, 5), "HYDROID", 20 + id, "DRAINID", id)
        Next
        Assert.Contains("Populate DrainArea for Drainage Line successfully completed.", Click(Of ArcHydroNet.PopulateDrainAreaforDL)(s))
        Dim DrainArea As Func(Of IFeatureClass, Integer, Object) = Function(fc, oid) fc.GetFeature(oid).Value(fc.FindField("DRAINAREA"))
        ' Its own area, plus the adjoint catchment's where one has its GRIDID; a line takes its catchment's.
        Assert.Equal({100.0, 1300.0}, {DrainArea(catchments, 1), DrainArea(catchments, 2)})
        Assert.Equal({100.0, 1300.0, DBNull.Value}, {DrainArea(lines, 1), DrainArea(lines, 2), DrainArea(lines, 3)})
    End Sub
End Class

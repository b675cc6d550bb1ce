Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

Public Class SinkSelectionTests
    ''' <summary>A polygon layer Sinks with one square per fill depth, the other fill values 100.</summary>
    Private Shared Function Sinks(ByVal s As ArcMapSession, ParamArray depths As Double()) As IFeatureLayer
        ' ISSINK is not among these fields. IsSink reads it only after the command has run.
        Dim layer As IFeatureLayer = s.AddFeatureLayer("Sinks", esriGeometryType.esriGeometryPolygon, "FILLDEPTH:double", "FILLAREA:double", "FILLVOLUME:double", "DRAINAREA:double")
        For i As Integer = 0 To depths.Length - 1
            ' Feature i is a unit square at x = i. Area, volume and drainage area are all 100, so
            ' only FILLDEPTH can decide the result.
            AddFeature(layer.FeatureClass, Square(i, 0, 1), "FILLDEPTH", depths(i), "FILLAREA", 100, "FILLVOLUME", 100, "DRAINAREA", 100)
        Next
        Return layer
    End Function

    Private Shared Function IsSink(ByVal layer As IFeatureLayer) As List(Of Object)
        Dim fc As IFeatureClass = layer.FeatureClass
        Dim result As New List(Of Object)
        Dim c As IFeatureCursor = fc.Search(Nothing, False)
        Dim f As IFeature = c.NextFeature
        While f IsNot Nothing
            ' The raw value is returned, so a row the command never marked shows up as DBNull, and
            ' the tests convert with CShort.
            result.Add(f.Value(fc.FindField("ISSINK")))
            f = c.NextFeature
        End While
        Return result
    End Function

    ''' <summary>The layer dialog as it comes (OK), "process all features?" answered OK, then the sink
    ''' thresholds: only a depth above depth is a sink.</summary>
    Private Shared Function Run(ByVal s As ArcMapSession, ByVal depth As String, ByVal overwrite As Boolean) As DialogDriver
        Dim cmd As New ArcHydroNet.SinkSelection
        cmd.OnCreate(s.App)
        ' The four steps answer, in order, the layer dialog, the question about processing all
        ' features, the threshold dialog and the final message.
        Dim driver As New DialogDriver(
            DialogDriver.Click("OK"),
            DialogDriver.Click("OK"),
            Sub(frm)
                ' The area, volume and drainage area criteria are switched off, so depth is the
                ' only test applied.
                For Each chk As String In {"chkArea", "chkVolume", "chkDrainageArea"}
                    ArcMapSession.Control(Of CheckBox)(frm, chk).Checked = False
                Next
                ArcMapSession.Control(Of CheckBox)(frm, "chkOverwrite").Checked = overwrite
                ArcMapSession.Control(Of TextBox)(frm, "txtDepth").Text = depth
                DialogDriver.Click("OK")(frm)
            End Sub,
            DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())
        Return driver
    End Function

    <Fact>
    Public Sub SinkSelection_MarksTheSinksDeeperThanTheThreshold()
        Dim s As New ArcMapSession
        Dim layer As IFeatureLayer = Sinks(s, 1, 5, 10)
        ' A point layer too: the dialog offers DerangedPoly the polygons only.
        s.AddFeatureLayer("Wells", esriGeometryType.esriGeometryPoint)

        ' With a threshold of 3, depths 1, 5 and 10 give 0, 1 and 1.
        Dim driver As DialogDriver = Run(s, "3", False)

        Assert.Contains(driver.Texts, Function(t) t.Contains("Sink Selection operation successfully completed!"))
        Assert.Equal({0S, 1S, 1S}, IsSink(layer).Select(Function(v) CShort(v)).ToArray())
    End Sub

    <Fact>
    Public Sub SinkSelection_ASinkWithoutDepthAfterADeepOneIsNoSink()
        Dim s As New ArcMapSession
        Dim layer As IFeatureLayer = Sinks(s, 5)
        ' This second square has no FILLDEPTH at all. It must come out 0 and not inherit the 1 of
        ' the deep feature before it.
        AddFeature(layer.FeatureClass, Square(1, 0, 1), "FILLAREA", 100, "FILLVOLUME", 100, "DRAINAREA", 100)

        Run(s, "3", False)
        Assert.Equal({1S, 0S}, IsSink(layer).Select(Function(v) CShort(v)).ToArray())
    End Sub

    <Fact>
    Public Sub SinkSelection_KeepsMarkedSinks_UnlessOverwriting()
        Dim s As New ArcMapSession
        Dim layer As IFeatureLayer = Sinks(s, 1, 5, 10)
        ' The first run with a threshold of 3 marks the depths 5 and 10.
        Run(s, "3", False)

        ' Without overwrite, raising the threshold to 7 leaves the earlier 1 on depth 5 in place.
        Run(s, "7", False)
        Assert.Equal({0S, 1S, 1S}, IsSink(layer).Select(Function(v) CShort(v)).ToArray())
        ' With overwrite, every feature is judged again: 1 and 5 are at most 7, so only depth 10
        ' stays a sink.
        Run(s, "7", True)
        Assert.Equal({0S, 0S, 1S}, IsSink(layer).Select(Function(v) CShort(v)).ToArray())
    End Sub

    <Fact>
    Public Sub SinkSelection_KeepsTheUsersOpenEditSessionAndItsEdits()
        Dim s As New ArcMapSession
        Dim layer As IFeatureLayer = Sinks(s, 1, 5, 10)
        Dim fc As IFeatureClass = layer.FeatureClass
        ' The user is editing the sinks: the first one's depth becomes 20, not saved yet.
        Dim editor As ESRI.ArcGIS.Editor.IEditor = ArcHydroNet.ApConfig.Editor
        ' The edit session is started on the layer's workspace before the command runs, just as a
        ' user would have it open.
        editor.StartEditing(CType(fc, IDataset).Workspace)
        Dim f As IFeature = fc.GetFeature(1)
        f.Value(fc.FindField("FILLDEPTH")) = 20
        f.Store()

        Dim driver As DialogDriver = Run(s, "3", False)

        ' The command can't open its own session; the user's session and edit stay.
        Assert.Contains(driver.Texts, Function(t) t.Contains("An edit session is already open."))
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, editor.EditState)
        Assert.Equal(20.0, CDbl(fc.GetFeature(1).Value(fc.FindField("FILLDEPTH"))))
        ' Stopping without saving discards the test edit, so no session stays open after the test.
        editor.StopEditing(False)
    End Sub
End Class

Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

Public Class DelineationTests
    ''' <summary>
    ''' The Default dataset node of the ImpactAnalysis configuration, shared by Run for its data
    ''' path and by the test for the stored project manager.
    ''' </summary>
    Private Const Dataset As String = "FrameworkConfig/ArcHydroTools/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='Default']"

    ''' <summary>The catalog unit 0101 with its grids and catchments in cu/0101, the configuration
    ''' pointed at it; the tool chosen and the layer dialog answered; then a click at (5, 0.5) with
    ''' the answers to the steps that follow it. Returns the click's dialogs.</summary>
    Private Shared Function Run(ByVal s As ArcMapSession, ParamArray steps As Action(Of Form)()) As DialogDriver
        Dim cu As IFeatureLayer = AddLayer(s, "CUPolygon", esriGeometryType.esriGeometryPolygon, "NAME")
        ' The catalog unit 0101 is a square from (-50, -50) with side 100, so it covers the
        ' clicked point (5, 0.5).
        AddFeature(cu, Square(-50, -50, 100), "NAME", "0101")
        Dim data As String = Path.Combine(s.Folder, "cu")
        Directory.CreateDirectory(Path.Combine(data, "0101"))
        For Each g As String In {"Fdr", "Str", "DEM"}
            ' Each grid is 2 x 2 cells of 50 m from (-50, -50), covering the same 100-unit square
            ' as the unit, with every cell 1.
            File.WriteAllText(Path.Combine(data, "0101", g & ".asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner -50" & vbLf & "yllcorner -50" & vbLf & "cellsize 50" & vbLf & "1 1" & vbLf & "1 1" & vbLf)
        Next
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(data & "\0101\0101.gdb", 0), IFeatureWorkspace)
        For Each c As String In {"Catchment", "AdjointCatchment"}
            ' A map layer is made only to lend its fields. The geodatabase class is created with
            ' them and given the unit's square, and the layer is then removed, so the catchments
            ' are found only through the data path.
            Dim lyr As IFeatureLayer = AddLayer(s, c, esriGeometryType.esriGeometryPolygon, "HYDROID:int")
            Dim fc As IFeatureClass = ws.CreateFeatureClass(c, lyr.FeatureClass.Fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "SHAPE", "")
            Features.AddFeature(fc, Square(-50, -50, 100))
            s.Map.DeleteLayer(lyr)
        Next
        ' The dataset's data path and the global data path both point at the cu folder, where the
        ' unit's folder 0101 lives.
        ArcHydroNet.ApConfig.apProgMgr.pXMLMgr.GetNodeByName(Dataset & "/ApFunction[@TagName='GlobalPointDelineation']/DataPath").text = data
        ArcHydroNet.ApConfig.apProgMgr.pXMLMgr.GetNodeByName("FrameworkConfig/ArcHydroTools/ApFunctions/ApFunction[@TagName='GlobalPointDelineation']/GlobalDataPath").text = data
        Dim tool As New ImpactAnalysis.ImpactDelineation
        tool.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                ' The tool's own OnClick asks for the catalog unit layer before any map click.
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "CUPolygon"
                DialogDriver.Click("OK")(frm)
            End Sub)
        driver.Run(Sub() tool.OnClick())
        Dim dt As ESRI.ArcGIS.Display.IDisplayTransformation = CType(s.Map, IActiveView).ScreenDisplay.DisplayTransformation
        Dim env As New Envelope
        ' The view shows x 0 to 20 and y -10 to 10 on 200 x 200 pixels, so 10 pixels per map unit.
        ' The point (5, 0.5) then lands near pixel (50, 95), since 95 = (10 - 0.5) x 10 from the
        ' top.
        env.PutCoords(0, -10, 20, 10)
        dt.VisibleBounds = env
        dt.DeviceFrame = New ESRI.ArcGIS.esriSystem.tagRECT With {.left = 0, .top = 0, .right = 200, .bottom = 200}
        Dim x, y As Integer
        dt.FromMapPoint(Pt(5, 0.5), x, y)
        Dim driver2 As New DialogDriver(steps)
        driver2.Run(Sub()
                        ' Down and up at the same pixel make one click on the map.
                        tool.OnMouseDown(1, 0, x, y)
                        tool.OnMouseUp(1, 0, x, y)
                    End Sub)
        Return driver2
    End Function

    Private Shared Function Points(ByVal s As ArcMapSession) As ITable
        ' The ImpactPoint layer is found by name in the session's map, and its class is read as a
        ' table.
        Return CType(ArcHydroNet.ApConfig.apProgMgr.pUtils.GetpLayerByName(s.Map, "ImpactPoint"), IFeatureLayer).FeatureClass
    End Function

    <Fact>
    Public Sub ImpactDelineation_EndsWhereTheWatershedNeedsTheSpatialAnalystLicence()
        Dim s As New ArcMapSession

        Dim driver As DialogDriver = Run(s,
            Sub(frm)
                Dim f As ImpactAnalysis.frmImpactDelineation = CType(frm, ImpactAnalysis.frmImpactDelineation)
                f.txtName.Text = "Spill" : f.txtDescription.Text = "at the bridge" : f.txtPM.Text = "Ann"
                DialogDriver.Click("OK")(frm)
            End Sub, DialogDriver.Click("OK"))

        ' The grids and catchments of the point's unit are found and the point snapped; the
        ' watershed grid needs Spatial Analyst, so the delineation returns no shape and says so.
        Assert.Equal({"Impact Delineation: ", "Impact Delineation: Delineation Error: The delineation did not return any shape."}, driver.Texts)
        ' The failed delineation keeps no impact point.
        Assert.Empty(Values(Points(s), "NAME"))
        ' The project manager entered is kept in the configuration for the next delineation.
        Assert.Equal("Ann", ArcHydroNet.ApConfig.apProgMgr.pXMLMgr.GetNodeByName(Dataset & "/ApFunction[@TagName='GlobalPointDelineation']/ProjectMgr").text)
    End Sub

    <Fact>
    Public Sub ImpactDelineation_CancelledInItsForm_DelineatesNothing()
        Dim s As New ArcMapSession

        ' Cancelling the form ends the click with no further dialogs.
        Dim driver As DialogDriver = Run(s, DialogDriver.Click("Cancel"))

        ' Only the tool's first, empty-titled text appears; no error follows the cancel.
        Assert.Equal({"Impact Delineation: "}, driver.Texts)
        Assert.Empty(Values(Points(s), "NAME"))
    End Sub
End Class

Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>
''' Runs the point and watershed parameter commands through their dialogs and checks the values
''' written into each feature's fields. It also covers what is skipped when a field's operator is
''' missing, when only some parameters are chosen, and when the form is cancelled.
''' </summary>
Public Class ParameterTests
    ''' <summary>Two impact points, one inside the catalog unit 0101, one outside any unit.</summary>
    Private Shared Function Build(ByVal s As ArcMapSession) As IFeatureLayer
        ' POINTX, POINTY and CUNAME are text fields, so computed numbers come back as formatted
        ' strings.
        Dim pts As IFeatureLayer = AddLayer(s, "ImpactPoint", esriGeometryType.esriGeometryPoint, "NAME", "POINTX", "POINTY", "CUNAME")
        AddFeature(pts, Pt(2.5, 3.25), "NAME", "P1")
        ' P2 at (40, 1) lies outside the 0..10 square of unit 0101, so its CUNAME stays blank.
        AddFeature(pts, Pt(40, 1), "NAME", "P2")
        Dim cu As IFeatureLayer = AddLayer(s, "CUPolygon", esriGeometryType.esriGeometryPolygon, "NAME")
        AddFeature(cu, Square(0, 0, 10), "NAME", "0101")
        Return pts
    End Function

    Private Shared Sub BindPoints(ByVal frm As Form)
        ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "ImpactPoint"
        ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "CUPolygon"
        DialogDriver.Click("OK")(frm)
    End Sub

    Private Shared Function Strings(ByVal t As ITable, ByVal field As String) As String()
        ' Unset fields read back as DBNull or Nothing. Both map to an empty string, so assertions
        ' can compare plain string arrays.
        Return Values(t, field).Select(Function(v) If(IsDBNull(v) OrElse v Is Nothing, "", CStr(v))).ToArray()
    End Function

    <Fact>
    Public Sub ComputePointParameter_WritesEachPointsParameters()
        Dim s As New ArcMapSession
        Dim pts As IFeatureLayer = Build(s)
        Dim cmd As New ImpactAnalysis.ComputePointParameter
        cmd.OnCreate(s.App)
        ' Steps in order: the layer dialog, then two OK answers for the dialogs that follow it.
        Dim driver As New DialogDriver(AddressOf BindPoints, DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        Assert.Contains("Characterize Impact Point: Characterize Impact Point successfully completed!", driver.Texts)
        ' X and Y formatted as the configuration says; the unit's NAME where the point lies in one.
        Assert.Equal({"2.50", "40.00"}, Strings(pts.FeatureClass, "POINTX"))
        Assert.Equal({"3.25", "1.00"}, Strings(pts.FeatureClass, "POINTY"))
        Assert.Equal({"0101", ""}, Strings(pts.FeatureClass, "CUNAME"))
    End Sub

    <Fact>
    Public Sub ComputePointParameter_FieldWithoutOperator_IsLeftOutAndTheOthersComputed()
        Dim s As New ArcMapSession
        Dim pts As IFeatureLayer = Build(s)
        ' The configuration node for POINTX is found by XPath and edited in place before the
        ' command is created.
        Dim x As MSXML2.IXMLDOMElement = ArcHydroNet.ApConfig.apProgMgr.pXMLMgr.GetNodeByName("FrameworkConfig/ArcHydroTools/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset/ApFunction[@TagName='PointParams']/ApFields/ApField[@TagName='POINTX']")
        ' With the method set to X, POINTX is dropped with a message naming its undefined custom
        ' operation, while POINTY and CUNAME are still computed.
        x.setAttribute("AdditionalParams", "COMPMETHOD=X")
        Dim cmd As New ImpactAnalysis.ComputePointParameter
        cmd.OnCreate(s.App)
        ' An extra leading OK answers a dialog that comes before the layer dialog.
        Dim driver As New DialogDriver(DialogDriver.Click("OK"), AddressOf BindPoints, DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        Assert.Contains(driver.Texts, Function(t) t.Contains("Custom operation CUSTOPNAME not defined in the XML for the parameter POINTX. This parameter will not be computed."))
        Assert.Equal({"", ""}, Strings(pts.FeatureClass, "POINTX"))
        Assert.Equal({"3.25", "1.00"}, Strings(pts.FeatureClass, "POINTY"))
        Assert.Equal({"0101", ""}, Strings(pts.FeatureClass, "CUNAME"))
    End Sub

    <Fact>
    Public Sub AHComputePointParameter_ComputesTheParametersChosenInItsForm()
        Dim s As New ArcMapSession
        Dim pts As IFeatureLayer = Build(s)
        ' Only P1 is selected, so P2 keeps empty fields after the run.
        SelectWhere(pts, "NAME = 'P1'")
        Dim cmd As New ImpactAnalysis.AHComputePointParameter
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                Dim l As CheckedListBox = DialogDriver.AllControls(frm).OfType(Of CheckedListBox)().Single()
                Assert.Equal({"POINTX", "POINTY", "CUNAME"}, l.Items.Cast(Of String)())
                ' Items 0 and 2 are POINTX and CUNAME. POINTY stays unchecked, so it stays empty
                ' even for P1.
                l.SetItemChecked(0, True) : l.SetItemChecked(2, True)
                DialogDriver.Click("OK")(frm)
            End Sub, AddressOf BindPoints, DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        Assert.Equal({"2.50", ""}, Strings(pts.FeatureClass, "POINTX"))
        Assert.Equal({"", ""}, Strings(pts.FeatureClass, "POINTY"))
        Assert.Equal({"0101", ""}, Strings(pts.FeatureClass, "CUNAME"))
    End Sub

    <Fact>
    Public Sub AHComputePointParameter_CancelledInItsForm_WritesNothing()
        Dim s As New ArcMapSession
        Dim pts As IFeatureLayer = Build(s)
        Dim cmd As New ImpactAnalysis.AHComputePointParameter
        cmd.OnCreate(s.App)
        ' A single Cancel on the first form, with no layer dialog after it.
        Dim driver As New DialogDriver(DialogDriver.Click("Cancel"))
        driver.Run(Sub() cmd.OnClick())

        ' The one recorded text is the command's title followed by an empty message.
        Assert.Equal({"Compute Point Parameters: "}, driver.Texts)
        Assert.Equal({"", ""}, Strings(pts.FeatureClass, "POINTX"))
    End Sub

    <Fact>
    Public Sub ComputeWshdParameter_WritesTheWatershedsAreaAndPerimeter()
        Dim s As New ArcMapSession
        ' AREA and PERIMETER are double fields, and no points layer is needed for this command.
        Dim w As IFeatureLayer = AddLayer(s, "ImpactWatershed", esriGeometryType.esriGeometryPolygon, "NAME", "AREA:double", "PERIMETER:double")
        AddFeature(w, Square(0, 0, 10), "NAME", "Creek")
        AddFeature(w, Square(20, 0, 3), "NAME", "River")
        Dim cmd As New ImpactAnalysis.ComputeWshdParameter
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "ImpactWatershed"
                DialogDriver.Click("OK")(frm)
            End Sub, DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        Assert.Contains("Characterize Impact Watershed: Characterize Impact Watershed successfully completed!", driver.Texts)
        ' Square(0, 0, 10) gives an area of 10 x 10 = 100 and a perimeter of 4 x 10 = 40.
        ' Square(20, 0, 3) gives 3 x 3 = 9 and 4 x 3 = 12.
        Assert.Equal({100.0, 9.0}, Values(w.FeatureClass, "AREA").Select(Function(v) CDbl(v)))
        Assert.Equal({40.0, 12.0}, Values(w.FeatureClass, "PERIMETER").Select(Function(v) CDbl(v)))
    End Sub
End Class

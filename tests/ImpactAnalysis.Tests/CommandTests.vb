Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

Public Class CommandTests
    <Fact>
    Public Sub DataManagement_BindsTheControlLayersToTheMapLayers()
        Dim s As New ArcMapSession
        AddLayer(s, "Impact points", esriGeometryType.esriGeometryPoint, "NAME")
        AddLayer(s, "Sheds", esriGeometryType.esriGeometryPolygon, "NAME")
        Dim cmd As New ImpactAnalysis.DataManagement
        cmd.OnCreate(s.App)
        Dim labels As New List(Of String)
        ' One step handles the whole form: it records the label texts first, then picks a map
        ' layer for the first two combo boxes and clicks OK. The third layer is left as it is.
        Dim driver As New DialogDriver(
            Sub(frm)
                labels.AddRange(DialogDriver.AllControls(frm).OfType(Of Label)().Select(Function(l) l.Text))
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "Impact points"
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "Sheds"
                DialogDriver.Click("OK")(frm)
            End Sub)
        driver.Run(Sub() cmd.OnClick())

        ' The three control layers are asked for; the two chosen are written back to the configuration.
        Assert.Equal({"ImpactPoint", "ImpactWatershed", "ImpactTrace"}, labels)
        ' The path stops just before a layer's TagName so that each assertion can append the tag
        ' and close the quote and bracket.
        Dim sPath As String = "FrameworkConfig/ArcHydroTools/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset/ApFunction[@TagName='DataMgtImpactAnalysis']/ApLayers/ApLayer[@TagName='"
        Dim xml = ArcHydroNet.ApConfig.apProgMgr.pXMLMgr
        ' Each chosen layer's name is stored as the Alias of its control layer node.
        Assert.Equal("Impact points", xml.GetAttributeValue(xml.GetNodeByName(sPath & "ImpactPoint']"), "Alias"))
        Assert.Equal("Sheds", xml.GetAttributeValue(xml.GetNodeByName(sPath & "ImpactWatershed']"), "Alias"))
    End Sub

    <Fact>
    Public Sub Help_OpensItsHelpFile()
        Dim s As New ArcMapSession
        Dim cmd As New ImpactAnalysis.Help
        cmd.OnCreate(s.App)
        ' A single OK answers the one message the command shows.
        Dim driver As New DialogDriver(DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())
        ' The help file is not shipped: the command asks for it and says it is missing.
        Assert.Equal(1, driver.Texts.Count)
        Assert.StartsWith("Help: The help file was not found: ", driver.Texts(0))
        Assert.EndsWith("ArcHydroTools.chm", driver.Texts(0))
    End Sub
End Class

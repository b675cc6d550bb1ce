Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>
''' Runs the report commands on a selected watershed and checks the text report they write into the
''' configured report folder. The checks cover the title, the watershed's fields, its points as a
''' table, and a picture file.
''' </summary>
Public Class ReportTests
    ''' <summary>Two watersheds, impact points in them; the report folder set in the configuration.</summary>
    Private Shared Function Build(ByVal s As ArcMapSession) As IFeatureLayer
        Dim w As IFeatureLayer = AddLayer(s, "ImpactWatershed", esriGeometryType.esriGeometryPolygon, "NAME", "DESCRIPTION", "HYDROID:int")
        Dim p As IFeatureLayer = AddLayer(s, "ImpactPoint", esriGeometryType.esriGeometryPoint, "NAME", "WSHDID:int")
        AddFeature(w, Square(0, 0, 10), "NAME", "Creek", "DESCRIPTION", "upper creek", "HYDROID", 1)
        AddFeature(w, Square(10, 0, 10), "NAME", "River", "DESCRIPTION", "lower river", "HYDROID", 2)
        AddFeature(p, Pt(5, 5), "NAME", "P1", "WSHDID", 1)
        AddFeature(p, Pt(15, 5), "NAME", "P3", "WSHDID", 2)
        Directory.CreateDirectory(Path.Combine(s.Folder, "reports"))
        ' The report folder is set in the configuration and created empty, so tests look for
        ' report files only there and can tell when none was written.
        ArcHydroNet.ApConfig.apProgMgr.pXMLMgr.GetNodeByName("FrameworkConfig/ArcHydroTools/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset/ApFunction[@TagName='GenerateReport']/ApReports/ApReport/ReportDir").text = Path.Combine(s.Folder, "reports")
        Return w
    End Function

    ''' <summary>
    ''' Two steps: the layer dialog bound to ImpactWatershed and ImpactPoint, then OK on the closing
    ''' message.
    ''' </summary>
    Private Shared Function Run(ByVal s As ArcMapSession) As DialogDriver
        Dim cmd As New ImpactAnalysis.GenerateReport
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(
            AddressOf BindWatershedAndPoints, DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())
        Return driver
    End Function

    <Fact>
    Public Sub GenerateReport_WritesTheReportOfTheSelectedWatershed()
        Dim s As New ArcMapSession
        SelectWhere(Build(s), "HYDROID = 2")

        Dim driver As DialogDriver = Run(s)

        Assert.Contains("Generate Impact Report: Generate Report successfully completed!", driver.Texts)
        ' The report file name starts with the watershed's NAME, River here, and exactly one file
        ' must match.
        Dim report As String = File.ReadAllText(Directory.GetFiles(Path.Combine(s.Folder, "reports"), "River_*.txt").Single())
        ' The title, the report fields of the watershed, and its impact points as a table.
        Assert.StartsWith("Impact Analysis Report" & vbCrLf, report)
        Assert.Contains("Name" & vbTab & "River" & vbCrLf & "Description" & vbTab & "lower river" & vbCrLf & "HydroID" & vbTab & "2" & vbCrLf, report)
        ' The points table has a header row of the point layer's fields, then one tab-separated
        ' row per point in the watershed. P3 was the second point added, so its OBJECTID is 2.
        Assert.Contains("ImpactPoint" & vbCrLf & "OBJECTID" & vbTab & "NAME" & vbTab & "WSHDID" & vbCrLf & "2" & vbTab & "P3" & vbTab & "2" & vbCrLf, report)
        Assert.DoesNotContain("P1", report)
        ' The map of the report layer, exported and resized into an image file.
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(report, "\[Picture: (.*\.bmp)\]")
        Assert.True(m.Success, report)
        Assert.True(New FileInfo(m.Groups(1).Value).Length > 0)
    End Sub

    <Fact>
    Public Sub GenerateReport_WithoutExactlyOneSelectedWatershed_AsksForOne()
        Dim s As New ArcMapSession
        SelectWhere(Build(s), "HYDROID > 0")

        Dim driver As DialogDriver = Run(s)

        Assert.Contains(driver.Texts, Function(t) t.Contains("You must select only one and only one feature to process from ImpactWatershed."))
        ' No report is written when the selection holds two watersheds.
        Assert.Empty(Directory.GetFiles(Path.Combine(s.Folder, "reports")))
    End Sub

    <Fact>
    Public Sub AHGenerateReport_WritesTheChosenReport()
        Dim s As New ArcMapSession
        SelectWhere(Build(s), "HYDROID = 1")
        ' Build sets the report folder only under ProgParams. This sets the same folder under the
        ' ApFunctions node as well, so this command's report lands where the test looks.
        ArcHydroNet.ApConfig.apProgMgr.pXMLMgr.GetNodeByName("FrameworkConfig/ArcHydroTools/ApFunctions/ApFunction[@TagName='GenerateReport']/ApReports/ApReport/ReportDir").text = Path.Combine(s.Folder, "reports")
        Dim cmd As New ImpactAnalysis.AHGenerateReport
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                ' The chooser's default report type is Watershed.
                Assert.Equal("Watershed", CType(frm, ImpactAnalysis.frmSelectReport).cboReportType.SelectedItem)
                DialogDriver.Click("OK")(frm)
            End Sub,
            AddressOf BindWatershedAndPoints, DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        Assert.Contains("Generate Report: Generate Report successfully completed!", driver.Texts)
        Dim report As String = File.ReadAllText(Directory.GetFiles(Path.Combine(s.Folder, "reports"), "Creek_*.txt").Single())
        ' The report's Bookmarks fields and the watershed's impact points.
        Assert.Contains("Name" & vbTab & "Creek" & vbCrLf & "Description" & vbTab & "upper creek" & vbCrLf & "HydroID" & vbTab & "1" & vbCrLf, report)
        ' P1's row holds OBJECTID 1, NAME P1 and WSHDID 1.
        Assert.Contains("1" & vbTab & "P1" & vbTab & "1" & vbCrLf, report)
    End Sub
End Class

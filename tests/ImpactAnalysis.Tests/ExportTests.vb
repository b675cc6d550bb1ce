Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>
''' Drives the export commands end to end through their dialogs against a session built in memory,
''' then checks what lands on disk: which watershed, points, traces and notes are written, in which
''' format, and that nothing is written when the selection is wrong or the form is cancelled.
''' </summary>
Public Class ExportTests
    ''' <summary>Two watersheds, each with its impact points (WSHDID = the watershed's HYDROID).</summary>
    Private Shared Sub Build(ByVal s As ArcMapSession)
        Dim w As IFeatureLayer = AddLayer(s, "ImpactWatershed", esriGeometryType.esriGeometryPolygon, "NAME", "HYDROID:int")
        Dim p As IFeatureLayer = AddLayer(s, "ImpactPoint", esriGeometryType.esriGeometryPoint, "NAME", "WSHDID:int", "DESCRIPTION", "HYDROID:int")
        Dim t As IFeatureLayer = AddLayer(s, "ImpactTrace", esriGeometryType.esriGeometryPolyline, "IMPACTID:int")
        Dim notes As ITable = s.AddTable("PointNotes", "POINTID:int", "NOTE")
        AddFeature(w, Square(0, 0, 10), "NAME", "Creek", "HYDROID", 1)
        AddFeature(w, Square(10, 0, 10), "NAME", "River", "HYDROID", 2)
        ' P1 and P2 fall in Creek (WSHDID 1) and P3 in River. Exporting Creek should therefore
        ' take P1, P2, P1's trace (IMPACTID 11) and P2's note (POINTID 12), and leave P3's note
        ' (POINTID 13) behind.
        AddFeature(p, Pt(5, 5), "NAME", "P1", "WSHDID", 1, "DESCRIPTION", "spill at the bridge", "HYDROID", 11)
        AddFeature(p, Pt(6, 6), "NAME", "P2", "WSHDID", 1, "DESCRIPTION", "culvert", "HYDROID", 12)
        AddFeature(p, Pt(15, 5), "NAME", "P3", "WSHDID", 2, "DESCRIPTION", "outfall", "HYDROID", 13)
        AddFeature(t, LineThrough(5, 5, 5, -5), "IMPACTID", 11)
        ArcMapSession.AddRow(notes, "POINTID", 12, "NOTE", "seen from the road")
        ArcMapSession.AddRow(notes, "POINTID", 13, "NOTE", "sampled")
    End Sub

    ''' <summary>
    ''' Runs ExportData with three dialog steps in order. The first binds the layer dialog to
    ''' ImpactWatershed and ImpactPoint, the second fills the export form with the folder and the
    ''' format index, and the third answers OK on the closing message. The driver is returned so its
    ''' recorded message texts can be checked.
    ''' </summary>
    Private Shared Function Run(ByVal s As ArcMapSession, ByVal outDir As String, ByVal outputType As Integer) As DialogDriver
        Dim cmd As New ImpactAnalysis.ExportData
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(
            AddressOf BindWatershedAndPoints,
            Sub(frm)
                Dim f As ImpactAnalysis.frmExportData = CType(frm, ImpactAnalysis.frmExportData)
                f.txtOutputPath.Text = outDir
                ' Index 0 gives shapefiles and index 1 a personal database, as the first two tests
                ' show.
                f.cboExportType.SelectedIndex = outputType
                DialogDriver.Click("OK")(frm)
            End Sub,
            DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())
        Return driver
    End Function

    ''' <summary>
    ''' Builds the layers, selects the watersheds matching the where clause and makes an empty
    ''' output folder, all before any command runs. The folder starts empty so that tests can prove
    ''' nothing was written.
    ''' </summary>
    Private Shared Function Selected(ByVal s As ArcMapSession, ByVal where As String) As String
        Build(s)
        SelectWhere(CType(ArcHydroNet.ApConfig.apProgMgr.pUtils.GetpLayerByName(s.Map, "ImpactWatershed"), IFeatureLayer), where)
        Dim outDir As String = Path.Combine(s.Folder, "out")
        Directory.CreateDirectory(outDir)
        Return outDir
    End Function

    <Fact>
    Public Sub ExportData_CopiesTheSelectedWatershedAndItsPointsToShapefiles()
        Dim s As New ArcMapSession
        Dim outDir As String = Selected(s, "HYDROID = 1")

        Dim driver As DialogDriver = Run(s, outDir, 0)
        Assert.Contains("Export Analysis Data: Export Analysis Data successfully completed!", driver.Texts)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(outDir, 0), IFeatureWorkspace)
        ' Each shapefile name starts with the watershed's NAME and ends with the source layer's
        ' name, with some text between them. So files are found by a wildcard, and exactly one
        ' must match.
        Dim sheds As String() = Directory.GetFiles(outDir, "Creek_*_ImpactWatershed.shp")
        Assert.Single(sheds)
        ' A shapefile workspace names each class by its file name without extension, so the
        ' wildcard match is stripped of its extension before opening.
        Assert.Equal({"Creek"}, Values(CType(ws.OpenFeatureClass(Path.GetFileNameWithoutExtension(sheds(0))), ITable), "NAME"))
        Dim pts As ITable = CType(ws.OpenFeatureClass(Path.GetFileNameWithoutExtension(Directory.GetFiles(outDir, "Creek_*_ImpactPoint.shp")(0))), ITable)
        Assert.Equal({"P1", "P2"}, Values(pts, "NAME"))
        ' DESCRIPTION is cut to the ten characters of a shapefile field name, and keeps its values.
        Assert.Equal({"spill at the bridge", "culvert"}, Values(pts, "DESCRIPTIO"))
        ' The points' traces and notes, related through the points' HYDROID.
        Dim traces As ITable = CType(ws.OpenFeatureClass(Path.GetFileNameWithoutExtension(Directory.GetFiles(outDir, "Creek_*_ImpactTrace.shp")(0))), ITable)
        ' CInt makes the comparison independent of the numeric type the shapefile field is read
        ' back as.
        Assert.Equal({11}, Values(traces, "IMPACTID").Select(Function(v) CInt(v)))
        ' The notes have no shape, so they are written as a lone .dbf file and opened as a table
        ' rather than a feature class.
        Dim notes As ITable = ws.OpenTable(Path.GetFileNameWithoutExtension(Directory.GetFiles(outDir, "Creek_*_PointNotes.dbf")(0)))
        ' Only P2's note is exported, because P3's note (POINTID 13) belongs to a point in River.
        Assert.Equal({"seen from the road"}, Values(notes, "NOTE"))
    End Sub

    <Fact>
    Public Sub ExportData_ToADatabase_CopiesIntoANewMdbNamedByTheWatershed()
        Dim s As New ArcMapSession
        Dim outDir As String = Selected(s, "HYDROID = 2")

        ' Format index 1 with River selected, whose only point is P3.
        Dim driver As DialogDriver = Run(s, outDir, 1)
        Assert.Contains("Export Analysis Data: Export Analysis Data successfully completed!", driver.Texts)
        ' No shapefiles at all: the database format replaces them rather than adding to them.
        Assert.Empty(Directory.GetFiles(outDir, "*.shp"))
        ' The database is a folder on disk; read back from there, it holds the rows.
        Dim ws As IFeatureWorkspace = ArcMapSession.ReadBack(Directory.GetDirectories(outDir, "River_*.mdb").Single(), "copy.mdb")
        ' Inside the database, classes keep their layer names and full field names, so DESCRIPTION
        ' is not cut to ten characters here.
        Assert.Equal({"P3"}, Values(CType(ws.OpenFeatureClass("ImpactPoint"), ITable), "NAME"))
        Assert.Equal({"outfall"}, Values(CType(ws.OpenFeatureClass("ImpactPoint"), ITable), "DESCRIPTION"))
    End Sub

    <Fact>
    Public Sub ExportData_WithoutOneSelectedWatershed_AsksForOneAndWritesNothing()
        Dim s As New ArcMapSession
        ' Both watersheds match, so the selection holds two features rather than one.
        Dim outDir As String = Selected(s, "HYDROID > 0")

        Dim driver As DialogDriver = Run(s, outDir, 0)

        Assert.Contains(driver.Texts, Function(t) t.Contains("You must select one and only one feature to process from ImpactWatershed."))
        ' The folder stays empty, so the check stops the command before any file or folder is
        ' created.
        Assert.Empty(Directory.GetFileSystemEntries(outDir))
    End Sub

    <Fact>
    Public Sub ExportData_CancelledInItsForm_WritesNothing()
        Dim s As New ArcMapSession
        Dim outDir As String = Selected(s, "HYDROID = 1")
        Dim cmd As New ImpactAnalysis.ExportData
        cmd.OnCreate(s.App)
        ' Only two steps: the layer dialog, then Cancel on the export form.
        Dim driver As New DialogDriver(
            AddressOf BindWatershedAndPoints,
            Sub(frm)
                CType(frm, ImpactAnalysis.frmExportData).txtOutputPath.Text = outDir
                DialogDriver.Click("Cancel")(frm)
            End Sub)
        driver.Run(Sub() cmd.OnClick())

        ' The count stays at two, so no further message, such as the success text, follows the
        ' cancel.
        Assert.Equal(2, driver.Texts.Count)
        Assert.Empty(Directory.GetFileSystemEntries(outDir))
    End Sub

    <Fact>
    Public Sub AHExportData_ExportsThroughTheChosenExport()
        Dim s As New ArcMapSession
        Dim outDir As String = Selected(s, "HYDROID = 1")
        Dim cmd As New ImpactAnalysis.AHExportData
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                ' AHExportData first shows a chooser whose default type is Watershed. Accepting it
                ' leads into the same layer dialog and export form as ExportData.
                Assert.Equal("Watershed", CType(frm, ImpactAnalysis.frmSelectDataExport).cboExportType.SelectedItem)
                DialogDriver.Click("OK")(frm)
            End Sub,
            AddressOf BindWatershedAndPoints,
            Sub(frm)
                ' The export type is left at its default, which gives shapefiles here.
                CType(frm, ImpactAnalysis.frmExportData).txtOutputPath.Text = outDir
                DialogDriver.Click("OK")(frm)
            End Sub,
            DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        ' This command's message title and text differ from those of ExportData.
        Assert.Contains("Export Data: Export Data successfully completed!", driver.Texts)
        Assert.Single(Directory.GetFiles(outDir, "Creek_*_ImpactWatershed.shp"))
        Assert.Single(Directory.GetFiles(outDir, "Creek_*_ImpactPoint.shp"))
    End Sub

    <Fact>
    Public Sub CopyRow2Table_TableRowIntoAFeatureClass_CopiesItsValues()
        Dim s As New ArcMapSession
        Dim notes As ITable = s.AddTable("Notes", "NOTE")
        ArcMapSession.AddRow(notes, "NOTE", "sampled")
        Dim target As IFeatureLayer = AddLayer(s, "NotePoints", esriGeometryType.esriGeometryPoint, "NOTE")

        ' The driver gets no steps because no dialog is expected, and the empty Texts confirms
        ' none was shown.
        Dim driver As New DialogDriver()
        ' GetRow(1) is the first row added to the notes table. The target has a shape field, but
        ' the source row has none.
        Dim ok As Boolean = driver.Run(Function() ImpactAnalysis.ApConfigImpact.CopyRow2Table(CType(target.FeatureClass, ITable), notes.GetRow(1)))

        ' The row has no shape; the new feature gets its values.
        Assert.True(ok)
        Assert.Empty(driver.Texts)
        Assert.Equal({"sampled"}, Values(CType(target.FeatureClass, ITable), "NOTE"))
    End Sub
End Class

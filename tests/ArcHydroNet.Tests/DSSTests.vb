Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

Public Class DSSTests
    ''' <summary>Two gauges with flow values every hour in TSTABLE, the flow type in TSTYPEINFO; the catalog is the export's output.</summary>
    Private Shared Function NewSession() As ArcMapSession
        ' Each test builds its own session, so the catalog and layers start fresh every time.
        Dim s As New ArcMapSession
        Dim gauges As IFeatureLayer = s.AddFeatureLayer("Gauges", esriGeometryType.esriGeometryPoint, "NAME", "HYDROID")
        For i As Integer = 1 To 2
            ' The gauges get NAME G1 and G2 and HYDROID 101 and 102, stored as text. The time
            ' series rows join to them through FEATUREID.
            AddFeature(gauges.FeatureClass, Pt(i * 10, 5), "NAME", "G" & i, "HYDROID", CStr(100 + i))
        Next
        ' A suffix after the colon sets the field type. Names without one, like those in
        ' TSTypeInfo, get the session's default type.
        Dim ts As ITable = s.AddTable("TimeSeries", "FEATUREID:int", "TSTYPEID:int", "TSDATETIME:date", "TSVALUE:double")
        For i As Integer = 1 To 2
            For h As Integer = 0 To 3
                ' Each gauge gets four hourly rows of type 3, with values 0, 1.5, 3 and 4.5, which
                ' makes eight rows in all. The import test counts these rows afterwards.
                ArcMapSession.AddRow(ts, "FEATUREID", 100 + i, "TSTYPEID", 3, "TSDATETIME", New Date(2010, 3, 5, 10 + h, 0, 0), "TSVALUE", h * 1.5)
            Next
        Next
        Dim info As ITable = s.AddTable("TSTypeInfo", "VARIABLE", "TSTYPEID:int", "UNITS", "ISREGULAR", "TSINTERVAL", "DATATYPE", "ORIGIN")
        ' The single type row supplies the parts the catalog shows: VARIABLE becomes the C part,
        ' TSINTERVAL the E part, ORIGIN the F part and UNITS goes to SUNITS.
        ArcMapSession.AddRow(info, "VARIABLE", "FLOW", "TSTYPEID", 3, "UNITS", "CFS", "ISREGULAR", "PER-AVER", "TSINTERVAL", "1HOUR", "DATATYPE", "INST-VAL", "ORIGIN", "OBS")
        Return s
    End Function

    ''' <summary>The layer dialog with the gauges and the two input tables chosen by their tag, then OK.</summary>
    Private Shared Sub ChooseTables(ByVal frm As Form)
        Dim picks As New Dictionary(Of String, String) From {{"TSLAYER", "Gauges"}, {"TSTABLE", "TimeSeries"}, {"TSTYPEINFO", "TSTypeInfo"}}
        For Each c As ComboBox In DialogDriver.AllControls(frm).OfType(Of ComboBox)()
            ' The ten characters before a combo's suffix are skipped, and the remaining suffix
            ' finds the matching lblApInput label, whose text is the input's tag. If no such label
            ' exists, indexing (0) throws.
            Dim tag As String = frm.Controls.Find("lblApInput" & c.Name.Substring(10), True)(0).Text
            ' A combo changes only when its tag is one of the three picks and the layer or table
            ' is offered. Every other combo keeps the dialog's own choice.
            If picks.ContainsKey(tag) AndAlso c.Items.Contains(picks(tag)) Then c.SelectedItem = picks(tag)
        Next
        DialogDriver.Click("OK")(frm)
    End Sub

    Private Shared Function Rows(ByVal t As ITable) As List(Of IRow)
        Dim result As New List(Of IRow)
        ' A Nothing filter returns every row in table order.
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow
        While r IsNot Nothing
            result.Add(r)
            r = c.NextRow
        End While
        Return result
    End Function

    <Fact>
    Public Sub Export_WritesTheCatalogRows_AndReportsTheMissingDSSLibrary()
        Dim s As ArcMapSession = NewSession()
        Dim dssPath As String = IO.Path.Combine(s.Folder, "basin.dss")
        Dim cmd As New ArcHydroNet.DSSExport
        cmd.OnCreate(s.App)
        ' The three steps answer, in order, the layer dialog, the DSS file dialog and the closing
        ' message.
        Dim d As New DialogDriver(AddressOf ChooseTables,
            Sub(frm)
                ArcMapSession.Control(Of TextBox)(frm, "txtDSSFile").Text = dssPath
                DialogDriver.Click("OK")(frm)
            End Sub,
            DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())

        Dim texts As String = String.Join(vbLf, d.Texts)
        ' The run must stop at the missing DSS library: no success message is shown and the .dss
        ' file is never created.
        Assert.Contains("heclib50.dll", texts)
        Assert.DoesNotContain("successfully completed", texts)
        Assert.False(IO.File.Exists(dssPath))
        ' The catalog is the dialog's output table, made in the map's geodatabase beside the document.
        Dim catalog As ITable = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(s.Folder, "Layers.gdb"), 0), IFeatureWorkspace).OpenTable("DSSTSCATALOG")
        ' Each catalog row becomes one string of its nine fields joined with "|", in table order.
        Dim got As List(Of String) = Rows(catalog).Select(Function(r) String.Join("|", {"FEATUREID", "A_PART", "B_PART", "C_PART", "D_PART", "E_PART", "F_PART", "SUNITS", "DSSFILE"}.Select(Function(f) CStr(r.Value(catalog.FindField(f)))))).ToList()
        ' The D part is built the same way the export forms it, in the current culture's month
        ' abbreviation and upper case, so the expected string follows the machine's culture.
        Dim dPart As String = New Date(2010, 3, 5).ToString("ddMMMyyyy").ToUpper
        ' The A part is the DSS file name without its extension, and the B part is the gauge's
        ' NAME. DSSFILE holds only the file name, not the folder.
        Assert.Equal({"101|basin|G1|FLOW|" & dPart & "|1HOUR|OBS|CFS|basin.dss", "102|basin|G2|FLOW|" & dPart & "|1HOUR|OBS|CFS|basin.dss"}, got.ToArray())
    End Sub

    <Fact>
    Public Sub Export_AFeatureWithoutName_GetsAnEmptyBPart()
        Dim s As ArcMapSession = NewSession()
        ' This feature has HYDROID 103 but no NAME, and the time series table has no rows for it.
        AddFeature(s.Workspace.OpenFeatureClass("Gauges"), Pt(30, 5), "HYDROID", "103")
        Dim cmd As New ArcHydroNet.DSSExport
        cmd.OnCreate(s.App)
        Dim d As New DialogDriver(AddressOf ChooseTables,
            Sub(frm)
                ArcMapSession.Control(Of TextBox)(frm, "txtDSSFile").Text = IO.Path.Combine(s.Folder, "basin.dss")
                DialogDriver.Click("OK")(frm)
            End Sub,
            DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())

        Dim catalog As ITable = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(s.Folder, "Layers.gdb"), 0), IFeatureWorkspace).OpenTable("DSSTSCATALOG")
        Dim row As IRow = Rows(catalog).Single(Function(r) CStr(r.Value(catalog.FindField("FEATUREID"))) = "103")
        Dim dPart As String = New Date(2010, 3, 5).ToString("ddMMMyyyy").ToUpper
        ' The pathname joins the parts as /A/B/C/D/E/F/ with A in upper case. The missing name
        ' leaves B empty, which gives the double slash.
        Assert.Equal("/BASIN//FLOW/" & dPart & "/1HOUR/OBS/", CStr(row.Value(catalog.FindField("PATHNAME"))))
    End Sub

    <Fact>
    Public Sub Import_ReadsTheTypes_AndReportsTheMissingDSSLibrary()
        Dim s As ArcMapSession = NewSession()
        Dim dssPath As String = IO.Path.Combine(s.Folder, "basin.dss")
        ' An empty file is written so that the import finds an existing DSS file before it reaches
        ' the library.
        IO.File.WriteAllText(dssPath, "")
        Dim types As String = Nothing
        Dim cmd As New ArcHydroNet.DSSImport
        cmd.OnCreate(s.App)
        Dim d As New DialogDriver(AddressOf ChooseTables,
            Sub(frm)
                ' The type combo lists each type as its TSTYPEID, a colon and its VARIABLE, here
                ' only "3: FLOW".
                types = String.Join(",", ArcMapSession.Control(Of ComboBox)(frm, "cboTSType").Items.Cast(Of String))
                ArcMapSession.Control(Of TextBox)(frm, "txtDSSFile").Text = dssPath
                DialogDriver.Click("OK")(frm)
            End Sub,
            DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())

        Assert.Equal("3: FLOW", types)
        Assert.Contains("heclib50.dll", String.Join(vbLf, d.Texts))
        ' The TimeSeries table still has the eight rows NewSession wrote, so the failed import
        ' added nothing.
        Assert.Equal(8, s.Workspace.OpenTable("TimeSeries").RowCount(Nothing))
    End Sub

    ''' <summary>modDSS.AddDSSTime (the module is the part's own, Friend) on a DSS date and time.</summary>
    Private Shared Function AddDSSTime(ByVal sDate As String, ByVal sTime As String, ByVal n As Integer, ByVal sInterval As String) As String
        ' The arguments sit in an array because Invoke copies the method's ByRef results back into
        ' it. args(0) and args(1) then hold the new date and time.
        Dim args As Object() = {sDate, sTime, n, sInterval}
        ' The module is Friend, so it is reached by reflection through an assembly type that is
        ' Public.
        GetType(ArcHydroNet.ApConfig).Assembly.GetType("ArcHydroNet.modDSS").GetMethod("AddDSSTime").Invoke(Nothing, args)
        Return CStr(args(0)) & " " & CStr(args(1))
    End Function

    <Fact>
    Public Sub AddDSSTime_StepsByTheInterval()
        ' Two 8-hour steps add 16 hours to 0800, which crosses midnight into the next day at 0000.
        ' Three 1DAY steps keep 0800 and move the date by three days.
        Assert.Equal("16NOV1970 0000", AddDSSTime("15NOV1970", "0800", 2, "8HOUR"))
        Assert.Equal("18NOV1970 0800", AddDSSTime("15NOV1970", "0800", 3, "1DAY"))
        ' 7HOUR is not an accepted interval, so both the date and the time come back empty and
        ' only the joining space is left.
        Assert.Equal(" ", AddDSSTime("15NOV1970", "0800", 1, "7HOUR"))
    End Sub

    <Fact>
    Public Sub AddDSSTime_StepsByMonthsKeepingTheDay()
        ' Fourteen monthly steps from November land on January two years later, and the day of the
        ' month and the time stay unchanged.
        Assert.Equal("15JAN1972 0800", AddDSSTime("15NOV1970", "0800", 14, "1MONTH"))
    End Sub
End Class

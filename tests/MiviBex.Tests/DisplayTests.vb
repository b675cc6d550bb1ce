Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports TestSupport

''' <summary>Display Deposition and Batch Deposition on study area 1, which holds 80% of cell 1 and 40% of cell 2.</summary>
Public Class DisplayTests
    ''' <summary>
    ''' Resets the database and sets up StudyArea_INT to match the geometry: area 1, from (0,1) to
    ''' (15,9), covers 80 of cell 1's 100 units (0.8) and 40 of cell 2's (0.4), and area 2 covers 25
    ''' of cell 4's (0.25); the study area layer is returned through area.
    ''' </summary>
    Private Shared Function Session(ByRef area As IFeatureLayer) As ArcMapSession
        ResetDatabase()
        Execute("CREATE TABLE StudyArea_INT (CELL_ID integer, AREA_ID integer, AREAFRACTION double precision);" &
                "INSERT INTO StudyArea_INT VALUES (1, 1, 0.8), (2, 1, 0.4), (4, 2, 0.25)")
        Dim s As New ArcMapSession
        AddModelGrid(s)
        area = AddStudyArea(s, {0, 1, 15, 9}, {15, 15, 20, 20})
        Return s
    End Function

    ''' <summary>The rows of a table of the map as "value|value".</summary>
    Private Shared Function TableRows(ByVal s As ArcMapSession, ByVal name As String, ParamArray fields As String()) As List(Of String)
        Dim tables As IStandaloneTableCollection = CType(s.Map, IStandaloneTableCollection)
        ' Finds the standalone table by its name; First throws if the run did not add it to the
        ' map.
        Dim t As ITable = Enumerable.Range(0, tables.StandaloneTableCount).Select(Function(i) tables.StandaloneTable(i)).First(Function(x) x.Name = name).Table
        Dim result As New List(Of String)
        ' Reads every row in the table's own order, which the asserts on GraphValues depend on.
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow
        While r IsNot Nothing
            ' Invariant culture keeps decimals written as "9.6", whatever the machine's locale.
            result.Add(String.Join("|", fields.Select(Function(f) Convert.ToString(r.Value(t.FindField(f)), Globalization.CultureInfo.InvariantCulture))))
            r = c.NextRow
        End While
        Return result
    End Function

    ''' <summary>
    ''' Answers the first dialog of both commands: StudyArea as the areas and ModelGrid as the grid.
    ''' </summary>
    Private Shared Function ChooseLayers() As Action(Of Form)
        Return Sub(frm)
                   ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "StudyArea"
                   ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "ModelGrid"
                   DialogDriver.Click("OK")(frm)
               End Sub
    End Function

    ''' <summary>Runs Display Deposition on study area 1: all contributors, the boundary, the chart, and the map
    ''' in that many classes when mapClasses is given; then the legend of the chart shown.</summary>
    Private Shared Function Display(ByVal s As ArcMapSession, ByVal boundary As String, ByVal groups As String(), Optional ByVal mapClasses As String = Nothing) As String()
        Dim cmd As New MiviBex.GenerateDepositionChart
        cmd.OnCreate(s.App)
        ' The driver gets one answer per dialog, in order: the layer choice, then the options
        ' form.
        Dim driver As New DialogDriver(ChooseLayers(),
            Sub(frm)
                ArcMapSession.Control(Of RadioButton)(frm, "radContributors").Checked = True
                Dim lbg As ListBox = ArcMapSession.Control(Of ListBox)(frm, "lbGroupsSources")
                For Each g As String In groups
                    ' Groups are picked by their display text, as created in GroupName.
                    lbg.SetSelected(lbg.Items.IndexOf(g), True)
                Next
                Dim lb As ListBox = ArcMapSession.Control(Of ListBox)(frm, "lbContributors")
                ' Every contributor is selected, so the chart covers all named sources.
                For i As Integer = 0 To lb.Items.Count - 1
                    lb.SetSelected(i, True)
                Next
                ArcMapSession.Control(Of ComboBox)(frm, "cboBndSource").SelectedItem = boundary
                ArcMapSession.Control(Of CheckBox)(frm, "chkChart").Checked = True
                ' The map is only requested when a class count is given; that count goes into
                ' cboClasses as text.
                ArcMapSession.Control(Of CheckBox)(frm, "chkMap").Checked = mapClasses IsNot Nothing
                If mapClasses IsNot Nothing Then ArcMapSession.Control(Of ComboBox)(frm, "cboClasses").Text = mapClasses
                DialogDriver.Click("OK")(frm)
            End Sub)
        driver.Run(Sub() cmd.OnClick())
        ' Takes the chart form opened last and closes it after reading, so a later run in the same
        ' test finds its own chart.
        Dim chart As MiviBex.frmTeeChartPro3 = Application.OpenForms.OfType(Of MiviBex.frmTeeChartPro3)().Last()
        ' Legend items of the first series come as "name=value" strings.
        Dim legend As String() = DialogDriver.AllControls(chart).OfType(Of Steema.TeeChart.TChart)().First().Series(0).LegendItems
        chart.Close()
        Return legend
    End Function

    <Fact>
    Public Sub DisplayDeposition_ChartsTheSourcesAndTheBoundaryOfTheSelectedArea()
        Dim area As IFeatureLayer = Nothing
        Dim s As ArcMapSession = Session(area)
        SelectFeatures(area, 1)
        ' A source without a name is left out of the lists.
        Execute("ALTER TABLE SourceCrossRef ALTER COLUMN SOURCE_NAME DROP NOT NULL; INSERT INTO SourceCrossRef VALUES (5, NULL, 'SOURCE')")

        Dim legend As String() = Display(s, "Global background", {})

        ' Each source's deposition is its cells' deposition times the cells' area fractions: 40 x 0.8 + 30 x 0.4 = 44.
        Assert.Equal({"Plant A=44", "Plant B=28", "Incinerator C=16", "Global background=9.6", "Smelter D=6"}, legend)
        ' GraphValues lists the sources first and the boundary last, unlike the legend's order.
        Assert.Equal({"Plant A|44", "Plant B|28", "Incinerator C|16", "Smelter D|6", "Global background|9.6"}, TableRows(s, "GraphValues", "SOURCE_NAME", "CELL_VALUE"))
        ' The map's total per km2 of each cell (144 km2): cell 1 holds 32 + 16 + 8 + 4 + 6.4.
        Assert.Equal({"1|0.461", "2|0.258"}, Rows("SELECT Cell_ID, Total_Value FROM DepositionMap ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub DisplayDeposition_ShadesTheModelGridByItsTotalDeposition()
        Dim area As IFeatureLayer = Nothing
        Dim s As ArcMapSession = Session(area)
        SelectFeatures(area, 1)

        ' "2" asks for two classes, so the renderer's two breaks are the two cell totals.
        Display(s, "Global background", {}, "2")

        ' The grid joined to DepositionMap: cells 1 and 2 hold totals, 3 and 4 none.
        Dim grid As IGeoFeatureLayer = CType(Enumerable.Range(0, s.Map.LayerCount).Select(Function(i) s.Map.Layer(i)).First(Function(l) l.Name = "ModelGrid"), IGeoFeatureLayer)
        Dim r As IClassBreaksRenderer = CType(grid.Renderer, IClassBreaksRenderer)
        Assert.Equal("Total_Value", r.Field)
        ' Breaks are rounded to 3 places to match the DepositionMap totals shown above.
        Assert.Equal({0.258, 0.461}, Enumerable.Range(0, r.BreakCount).Select(Function(i) Math.Round(r.Break(i), 3)))
    End Sub

    <Fact>
    Public Sub DisplayDeposition_ShadesTheModelGridWhenACellHasNoDeposition()
        Dim area As IFeatureLayer = Nothing
        Dim s As ArcMapSession = Session(area)
        ' Zeroing cell 2's model values before the run gives that cell a total of 0.
        Execute("UPDATE ModelResult SET CELL_VALUE = 0 WHERE CELL_ID = 2")
        SelectFeatures(area, 1)

        Display(s, "Global background", {}, "2")

        ' Cell 2's total is 0, the smallest of the map.
        Dim grid As IGeoFeatureLayer = CType(Enumerable.Range(0, s.Map.LayerCount).Select(Function(i) s.Map.Layer(i)).First(Function(l) l.Name = "ModelGrid"), IGeoFeatureLayer)
        Dim r As IClassBreaksRenderer = CType(grid.Renderer, IClassBreaksRenderer)
        ' A zero total still becomes the lowest break instead of being dropped.
        Assert.Equal({0, 0.461}, Enumerable.Range(0, r.BreakCount).Select(Function(i) Math.Round(r.Break(i), 3)))
    End Sub

    <Fact>
    Public Sub DisplayDeposition_MergesTheSourcesOfASelectedGroupIntoOneSlice()
        Dim area As IFeatureLayer = Nothing
        Dim s As ArcMapSession = Session(area)
        SelectFeatures(area, 1)
        ' Group Plants holds sources 1 and 2, so its slice is Plant A 44 + Plant B 28 = 72.
        Execute("INSERT INTO GroupName VALUES (1, 'Plants'); INSERT INTO GroupIDRef VALUES (1, 1), (1, 2)")

        ' Boundary "None" leaves both background slices out.
        Dim legend As String() = Display(s, "None", {"Plants"})
        ' A second run in the session charts and writes the same values: the first run's group row is gone.
        Dim again As String() = Display(s, "None", {"Plants"})

        Assert.Equal({"Plants=72", "Incinerator C=16", "Smelter D=6"}, legend)
        Assert.Equal(legend, again)
        ' After two runs GraphValues holds only the three rows of the last run.
        Assert.Equal({"Plants|72", "Incinerator C|16", "Smelter D|6"}, TableRows(s, "GraphValues", "SOURCE_NAME", "CELL_VALUE"))
    End Sub

    <Fact>
    Public Sub DisplayDeposition_ChartsAnAreaWithoutDepositionAsAnEmptyPieWithItsTotals()
        Dim area As IFeatureLayer = Nothing
        Dim s As ArcMapSession = Session(area)
        ' Area 2 holds a quarter of cell 4 (36 km2), where no source deposits.
        Execute("DELETE FROM ModelResult WHERE CELL_ID = 4")
        ' Area 2 touches only cell 4, whose model results were just deleted.
        SelectFeatures(area, 2)
        Dim cmd As New MiviBex.GenerateDepositionChart
        cmd.OnCreate(s.App)
        ' Drives the dialogs directly, without groups or map, because the chart's subheader is
        ' needed as well as its legend.
        Dim driver As New DialogDriver(ChooseLayers(),
            Sub(frm)
                ArcMapSession.Control(Of RadioButton)(frm, "radContributors").Checked = True
                Dim lb As ListBox = ArcMapSession.Control(Of ListBox)(frm, "lbContributors")
                For i As Integer = 0 To lb.Items.Count - 1
                    lb.SetSelected(i, True)
                Next
                ArcMapSession.Control(Of ComboBox)(frm, "cboBndSource").SelectedItem = "None"
                ArcMapSession.Control(Of CheckBox)(frm, "chkChart").Checked = True
                DialogDriver.Click("OK")(frm)
            End Sub)
        driver.Run(Sub() cmd.OnClick())

        Dim chart As MiviBex.frmTeeChartPro3 = Application.OpenForms.OfType(Of MiviBex.frmTeeChartPro3)().Last()
        Dim tChart As Steema.TeeChart.TChart = DialogDriver.AllControls(chart).OfType(Of Steema.TeeChart.TChart)().First()
        chart.Close()
        ' With nothing deposited, the pie has no slices.
        Assert.Empty(tChart.Series(0).LegendItems)
        ' The subheader still shows totals: 0 g and area 2's cell share of 36 km2.
        Assert.Equal("Total mercury = 0.0 g. Total Area  = 36.00 Sq km.", tChart.SubHeader.Text)
    End Sub

    <Fact>
    Public Sub DisplayDeposition_AsksForIntersectStudyAreaFirst_AndForASelection()
        ResetDatabase()
        Dim s As New ArcMapSession
        AddModelGrid(s)
        AddStudyArea(s, {0, 1, 15, 9})
        Dim cmd As New MiviBex.GenerateDepositionChart
        cmd.OnCreate(s.App)
        ' The first run is made before StudyArea_INT exists; the second answer clicks OK on the
        ' message this causes.
        Dim noTable As New DialogDriver(ChooseLayers(), DialogDriver.Click("OK"))
        noTable.Run(Sub() cmd.OnClick())
        ' Creating the table, still empty, lets the second run get past the first check; no
        ' features are ever selected.
        Execute("CREATE TABLE StudyArea_INT (CELL_ID integer, AREA_ID integer, AREAFRACTION double precision)")
        Dim noSelection As New DialogDriver(ChooseLayers(), DialogDriver.Click("OK"))
        noSelection.Run(Sub() cmd.OnClick())

        Assert.Contains(noTable.Texts, Function(t) t.Contains("You need to run the function Intersect Study Area first."))
        Assert.Contains(noSelection.Texts, Function(t) t.Contains("There are no selected features in layer StudyArea."))
        ' Neither run may open a chart.
        Assert.Empty(Application.OpenForms.OfType(Of MiviBex.frmTeeChartPro3)())
    End Sub

    ''' <summary>Runs Batch Deposition with the study areas' AREA_CODE as ID into folder, PNG or the result table only.</summary>
    Private Shared Function Batch(ByVal s As ArcMapSession, ByVal folder As String, ByVal tableOnly As Boolean) As List(Of String)
        ' Batch goes through three dialogs: layers (the third picks the layer giving the ID),
        ' output options, and the closing message.
        Dim cmd As New MiviBex.BatchDeposition
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(
            Sub(frm)
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "StudyArea"
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "ModelGrid"
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput3").SelectedItem = "StudyArea"
                DialogDriver.Click("OK")(frm)
            End Sub,
            Sub(frm)
                ArcMapSession.Control(Of TextBox)(frm, "txtOutputPath").Text = folder
                ArcMapSession.Control(Of ComboBox)(frm, "cboFileType").Text = "PNG"
                ArcMapSession.Control(Of ComboBox)(frm, "cboIDField").Text = "AREA_CODE"
                ArcMapSession.Control(Of CheckBox)(frm, "checkResultTableOnly").Checked = tableOnly
                DialogDriver.Click("OK")(frm)
            End Sub,
            DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())
        ' The texts seen in the dialogs include the closing summary.
        Return driver.Texts
    End Function

    <Fact>
    Public Sub BatchDeposition_WritesTheRowsPieChartAndMapOfEachStudyAreaUnderItsID()
        ResetDatabase()
        Execute("CREATE TABLE StudyArea_INT (CELL_ID integer, AREA_ID integer, AREAFRACTION double precision);" &
                "INSERT INTO StudyArea_INT VALUES (1, 1, 0.8), (2, 1, 0.4), (4, 2, 0.25);" &
                "INSERT INTO GroupName VALUES (1, 'Plants'); INSERT INTO GroupIDRef VALUES (1, 1), (1, 2)")
        Dim s As New ArcMapSession
        AddModelGrid(s)
        ' The study areas carry AREA_CODE, which the batch uses as ID in file names and rows.
        Dim area As IFeatureLayer = s.AddFeatureLayer("StudyArea", ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, "AREA_CODE:int")
        AddFeature(area.FeatureClass, Square(0, 1, 15, 9), "AREA_CODE", 11)
        AddFeature(area.FeatureClass, Square(15, 15, 20, 20), "AREA_CODE", 22)
        ' Area 33 lies outside the 20 x 20 grid, so it has no cells and yields no rows or files.
        AddFeature(area.FeatureClass, Square(30, 30, 40, 40), "AREA_CODE", 33)
        ' Each run gets its own folder, so the files of each can be checked apart.
        Dim tableOnly As String = IO.Directory.CreateDirectory(IO.Path.Combine(s.Folder, "table")).FullName
        Dim maps As String = IO.Directory.CreateDirectory(IO.Path.Combine(s.Folder, "maps")).FullName

        ' The table-only run comes first; the later run must replace its rows.
        Batch(s, tableOnly, True)
        Dim texts As List(Of String) = Batch(s, maps, False)

        ' 10 rows means five slices for each of areas 11 and 22; 4 files means a map and a pie for
        ' each.
        Assert.Contains(texts, Function(t) t.Contains("Batch Deposition wrote 10 rows for 3 study area features into BatchGraphValues and 4 files into " & maps & ".") AndAlso
                            t.Contains("Study area 33 has no cells of the model grid"))
        ' Table-only output writes nothing to its folder.
        Assert.Empty(IO.Directory.GetFiles(tableOnly))
        ' Ordinal sorting keeps the expected order independent of culture.
        Assert.Equal({"11_Map.png", "11_PieChart.png", "22_Map.png", "22_PieChart.png"}, IO.Directory.GetFiles(maps).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Using pie As Drawing.Image = Drawing.Image.FromFile(IO.Path.Combine(maps, "11_PieChart.png"))
            ' The pie chart is exported at 400 x 300 pixels.
            Assert.Equal(New Drawing.Size(400, 300), pie.Size)
        End Using
        ' The group's sources are one row, the boundaries the two ends of the background range; the second run
        ' replaced the rows of the first.
        Assert.Equal({"11|Plants|72", "11|Incinerator C|16", "11|Smelter D|6", "11|Regional background|4", "11|Global background|9.6",
                      "22|Incinerator C|10", "22|Plants|7.5", "22|Smelter D|5", "22|Regional background|0.5", "22|Global background|2"},
                     TableRows(s, "BatchGraphValues", "AREA_ID", "SOURCE_NAME", "CELL_VALUE"))
    End Sub

    <Fact>
    Public Sub ChartExport_WritesTheFormatPickedInTheSaveDialog()
        ' A fresh folder under temp keeps this output apart from other runs.
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim types As New List(Of String)
        ' The chart form is shown without data; only its Export button is used.
        Dim chart As New MiviBex.frmTeeChartVB6
        chart.Show()
        ' Save As: the type PDF, the name chart.
        Dim driver As New DialogDriver(
            Sub(frm)
                ' Matching the exact ComboBox type leaves out derived combo boxes, leaving the
                ' save dialog's name and type boxes.
                Dim boxes As ComboBox() = DialogDriver.AllControls(frm).OfType(Of ComboBox)().Where(Function(c) c.GetType() Is GetType(ComboBox)).ToArray()
                ' The file type box is the one whose current text starts with "Images".
                Dim typeBox As ComboBox = boxes.First(Function(c) c.Text.StartsWith("Images"))
                types.AddRange(typeBox.Items.Cast(Of Object)().Select(Function(x) x.ToString()))
                typeBox.SelectedIndex = typeBox.FindStringExact("Images (*.pdf)")
                ' The name is given without an extension; the expected chart.pdf shows the
                ' extension is taken from the chosen type.
                boxes.First(Function(c) c IsNot typeBox).Text = IO.Path.Combine(folder, "chart")
                DialogDriver.Click("Save")(frm)
            End Sub)
        ' Clicking Export opens the save dialog, which the driver answers.
        driver.Run(Sub() DialogDriver.Click("Export")(chart))
        chart.Close()

        ' The type list must offer no TIFF entry.
        Assert.DoesNotContain(types, Function(t) t.Contains("tiff"))
        ' On failure, the message lists the files that were written.
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "chart.pdf")), String.Join(", ", IO.Directory.GetFiles(folder)))
        ' Removes the temporary folder and the exported file.
        IO.Directory.Delete(folder, True)
    End Sub
End Class

Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports TestSupport

''' <summary>The jobs of the Data Preparation menu, each from its command as the host joins it.</summary>
Public Class PreparationTests
    <Fact>
    Public Sub PreprocessDeposition_WritesTheTotalOfTheSourcesAndTheirFractionsPerCell()
        ' Each test starts from a reset database, so totals or tables left by another test cannot
        ' leak into the rows asserted below.
        ResetDatabase()
        Dim s As New ArcMapSession
        Dim cmd As New MiviBex.PreprocessDeposition
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(DialogDriver.Click("OK"))
        ' The driver answers the one message the command shows by clicking OK and keeps its text
        ' in driver.Texts for the asserts.
        driver.Run(Sub() cmd.OnClick())

        Assert.Contains(driver.Texts, Function(t) t.Contains("Preprocess Deposition operation successfully completed."))
        ' Boundary sources (100, 101) are left out: cell 1 has 40 + 20 + 10 + 5.
        Assert.Equal({"1|75", "2|85", "3|90", "4|90"}, Rows("SELECT CELL_ID, TOTAL_VALUE FROM TotalDeposition ORDER BY CELL_ID"))
        ' Each fraction is the source's share of the cell total, to three places: 40/75 = 0.533,
        ' 20/75 = 0.267, 10/75 = 0.133, 5/75 = 0.067, which sum to 1.
        Assert.Equal({"1|0.533", "2|0.267", "3|0.133", "4|0.067"}, Rows("SELECT SOURCE_ID, FRACTION FROM DepositionFraction WHERE CELL_ID = 1 ORDER BY SOURCE_ID"))
    End Sub

    <Fact>
    Public Sub PreprocessDeposition_StopsWithTheErrorWhenTheBoundaryQueryFails()
        ResetDatabase()
        ' Dropping the cross-reference table makes the boundary query fail. The error text carries
        ' the table name in lower case, as PostgreSQL reports unquoted names.
        Execute("DROP TABLE SourceCrossRef")
        Dim s As New ArcMapSession
        Dim cmd As New MiviBex.PreprocessDeposition
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        ' No totals over the boundary sources, and no success message.
        Assert.Contains(driver.Texts, Function(t) t.Contains("sourcecrossref"))
        Assert.DoesNotContain(driver.Texts, Function(t) t.Contains("successfully completed"))
        ' information_schema holds unquoted names in lower case, so an empty result means the
        ' TotalDeposition table was never created.
        Assert.Empty(Rows("SELECT 1 FROM information_schema.tables WHERE table_name = 'totaldeposition'"))
    End Sub

    <Fact>
    Public Sub StudyAreaIntersect_WritesTheAreaFractionOfEachCellInEachStudyArea()
        ResetDatabase()
        Dim s As New ArcMapSession
        AddModelGrid(s)
        ' Area 1 covers 80% of cell 1 and 40% of cell 2; area 2 a quarter of cell 4.
        AddStudyArea(s, {0, 1, 15, 9}, {15, 15, 20, 20})
        Dim cmd As New MiviBex.StudyAreaIntersect
        cmd.OnCreate(s.App)
        ' The driver takes one action per dialog, in the order the dialogs open. First the layer
        ' form gets its two inputs and OK, then OK is clicked on each of the two messages that
        ' follow.
        Dim driver As New DialogDriver(
            Sub(frm)
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "StudyArea"
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "ModelGrid"
                DialogDriver.Click("OK")(frm)
            End Sub,
            DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        Assert.Contains(driver.Texts, Function(t) t.Contains("Intersect Study Area operation successfully completed."))
        ' Each row is cell, area and the share of the cell's area inside that area, as in the
        ' comment above: 0.8, 0.4 and 0.25.
        Assert.Equal({"1|1|0.8", "2|1|0.4", "4|2|0.25"}, Rows("SELECT CELL_ID, AREA_ID, AREAFRACTION FROM StudyArea_INT ORDER BY AREA_ID, CELL_ID"))
    End Sub

    <Fact>
    Public Sub StudyAreaIntersect_WritesTheFractionsWhereTheDecimalSeparatorIsAComma()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE a fraction such as 0.8 formats as 0,8. Rerunning the test with the same
        ' expected rows checks that the written fractions do not depend on the thread culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            StudyAreaIntersect_WritesTheAreaFractionOfEachCellInEachStudyArea()
        Finally
            ' This is restored in Finally, so a failing assert cannot leave later tests on this
            ' thread formatting numbers the German way.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class

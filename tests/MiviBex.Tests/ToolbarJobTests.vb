Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports TestSupport
Imports ArcHydroNet

''' <summary>The other jobs of the toolbar and the menu, each from its command as the host joins it.</summary>
Public Class ToolbarJobTests
    ''' <summary>
    ''' Reads a parameter of the MiviBex function under the framework's configuration node; the
    ''' tests use it to see what a command stored.
    ''' </summary>
    Private Shared Function Param(ByVal name As String) As String
        Return ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", name)
    End Function
    ''' <summary>
    ''' Writes the same parameter; tests call it in Finally to put the test connection string back.
    ''' </summary>
    Private Shared Sub SetParam(ByVal name As String, ByVal value As String)
        ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", name, value)
    End Sub

    <Fact>
    Public Sub SetDatabaseConnection_StoresTheStringTypedInTheDialog()
        Dim s As New ArcMapSession
        Dim cmd As New MiviBex.DBSetup
        cmd.OnCreate(s.App)
        Dim shown As String = Nothing
        Try
            Dim driver As New DialogDriver(
                Sub(frm)
                    Dim cbo As ComboBox = ArcMapSession.Control(Of ComboBox)(frm, "cboConnString")
                    ' The combo's text is read before it is changed, to show that the dialog opens
                    ' with the stored connection string.
                    shown = cbo.Text
                    cbo.Text = "Host=db.example;Database=deposition"
                    DialogDriver.Click("OK")(frm)
                End Sub)
            driver.Run(Sub() cmd.OnClick())

            Assert.Equal(ConnectionString, shown)
            Assert.Equal("Host=db.example;Database=deposition", Param("ConnectionString"))
        Finally
            ' Puts back the connection string the other tests rely on, whether or not the asserts
            ' passed.
            SetParam("ConnectionString", ConnectionString)
        End Try
    End Sub

    <Fact>
    Public Sub SetDatabaseConnection_WithoutTheFramework_SaysWhatFailed()
        Dim s As New ArcMapSession
        Dim cmd As New MiviBex.DBSetup
        cmd.OnCreate(s.App)
        Dim mgr = ApConfig.apProgMgr
        ' With no program manager the command cannot reach its configuration. It must report a
        ' failure prefixed with its caption, which the assert below checks.
        ApConfig.apProgMgr = Nothing
        Try
            Dim driver As New DialogDriver(DialogDriver.Click("OK"))
            driver.Run(Sub() cmd.OnClick())

            Assert.Contains(driver.Texts, Function(t) t.StartsWith("Set Database Connection: Setup connection failure: "))
        Finally
            ' ApConfig.apProgMgr is shared. Restoring it lets later sessions reuse the existing
            ' manager instead of finding Nothing.
            ApConfig.apProgMgr = mgr
        End Try
    End Sub

    <Fact>
    Public Sub AWrongConnectionString_AsksForAnotherAndGoesOnWithIt()
        ResetDatabase()
        Dim s As New ArcMapSession
        ' This string points at an unreachable database, so the first connection attempt fails and
        ' the command opens the connection dialog.
        SetParam("ConnectionString", "Host=localhost;Port=1;Database=none;Username=none;Password=none")
        Try
            Dim cmd As New MiviBex.PreprocessDeposition
            cmd.OnCreate(s.App)
            ' The first dialog, the connection dialog, gets the right string; the second is the
            ' success message, answered with OK.
            Dim driver As New DialogDriver(
                Sub(frm)
                    ArcMapSession.Control(Of ComboBox)(frm, "cboConnString").Text = ConnectionString
                    DialogDriver.Click("OK")(frm)
                End Sub,
                DialogDriver.Click("OK"))
            driver.Run(Sub() cmd.OnClick())

            ' The connection dialog must come first. The run must then finish with the corrected
            ' string stored and all four cell totals written.
            Assert.StartsWith("Set Database Connection", driver.Texts(0))
            Assert.Contains(driver.Texts, Function(t) t.Contains("Preprocess Deposition operation successfully completed."))
            Assert.Equal(ConnectionString, Param("ConnectionString"))
            Assert.Equal(4, Rows("SELECT CELL_ID FROM TotalDeposition").Count)
        Finally
            SetParam("ConnectionString", ConnectionString)
        End Try
    End Sub

    <Fact>
    Public Sub GroupUngroupSources_MakesAGroupOfTheSelectedSources_AndUngroupDeletesIt()
        ResetDatabase()
        Dim s As New ArcMapSession
        Dim cmd As New MiviBex.GroupUngroup
        cmd.OnCreate(s.App)
        Dim afterGroup As List(Of String) = Nothing
        Dim driver As New DialogDriver(
            Sub(frm)
                Dim lb As ListBox = ArcMapSession.Control(Of ListBox)(frm, "lbSources")
                ' Items are found by their shown names. The two sources selected are the ones the
                ' assert expects as source IDs 1 and 3.
                lb.SetSelected(lb.Items.IndexOf("Plant A"), True)
                lb.SetSelected(lb.Items.IndexOf("Incinerator C"), True)
                ArcMapSession.Control(Of TextBox)(frm, "txtGroupName").Text = "North"
                DialogDriver.Click("Group")(frm)
                ' This is read inside the dialog, between Group and Ungroup, because Ungroup
                ' deletes these rows before the dialog closes.
                afterGroup = Rows("SELECT n.GROUP_NAME, r.SOURCE_ID FROM GroupName n JOIN GroupIDRef r ON r.GROUP_ID = n.GROUP_ID ORDER BY 2")
                Dim lbg As ListBox = ArcMapSession.Control(Of ListBox)(frm, "lbGroups")
                lbg.SetSelected(lbg.Items.IndexOf("North"), True)
                DialogDriver.Click("Ungroup")(frm)
                ' Close ends the modal dialog so that driver.Run returns.
                DialogDriver.Click("Close")(frm)
            End Sub)
        driver.Run(Sub() cmd.OnClick())

        Assert.Equal({"North|1", "North|3"}, afterGroup)
        Assert.Empty(Rows("SELECT * FROM GroupName"))
        Assert.Empty(Rows("SELECT * FROM GroupIDRef"))
    End Sub

    <Fact>
    Public Sub ClearDisplay_RemovesTheJoinOfTheModelGrid()
        Dim s As New ArcMapSession
        Dim grid As IFeatureLayer = AddModelGrid(s)
        Dim table As ITable = s.AddTable("DepositionMap", "Cell_ID:int", "Total_Value:double")
        Dim cmd As New MiviBex.ClearDisplay
        cmd.OnCreate(s.App)
        Dim cfg As New MiviBex.ApConfigIXDEZO(s.App, False, "ApN")
        ' The join Display Deposition makes (joins need memory relationship classes in the stand-in).
        cfg.JoinLayerAndTable(grid, CType(table, IObjectClass), esriRelCardinality.esriRelCardinalityOneToOne, "CELL_ID", "Cell_ID")
        Dim driver As New DialogDriver(
            Sub(frm)
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput1").SelectedItem = "ModelGrid"
                DialogDriver.Click("OK")(frm)
            End Sub)
        driver.Run(Sub() cmd.OnClick())

        ' Only the layer dialog's text is recorded; a second entry would mean a message followed
        ' OK.
        Assert.Single(driver.Texts)
        ' With the join removed, the layer's display relationship class is Nothing.
        Assert.Null(CType(grid, IDisplayRelationshipClass).RelationshipClass)
    End Sub

    <Fact>
    Public Sub DataManagement_AsksForTheLayersOfTheControlLayersNode()
        Dim s As New ArcMapSession
        AddModelGrid(s)
        Dim cmd As New MiviBex.DataManagement
        cmd.OnCreate(s.App)
        Dim labels As String() = Nothing
        Dim driver As New DialogDriver(
            Sub(frm)
                ' Labels are collected in control order before anything is chosen. They must name
                ' the layers of the control layers node in their configured order.
                labels = DialogDriver.AllControls(frm).Where(Function(c) c.Name.StartsWith("lblApInput")).Select(Function(c) c.Text).ToArray()
                ArcMapSession.Control(Of ComboBox)(frm, "cboApInput2").SelectedItem = "ModelGrid"
                DialogDriver.Click("OK")(frm)
            End Sub)
        driver.Run(Sub() cmd.OnClick())

        Assert.Equal({"StudyArea", "ModelGrid", "ExtentLayer"}, labels)
        ' The single text shows that no message followed OK.
        Assert.Single(driver.Texts)
    End Sub

    <Fact>
    Public Sub Help_OpensTheHelpFile_WhichIsNotShippedHere()
        Dim s As New ArcMapSession
        Dim cmd As New MiviBex.Help
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        ' The message must both say the file is missing and name ArcHydroTools.chm.
        Assert.Contains(driver.Texts, Function(t) t.Contains("The help file was not found") AndAlso t.Contains("ArcHydroTools.chm"))
    End Sub

    <Fact>
    Public Sub AggregateDeposition_ShowsItsCaptionAndType()
        Dim s As New ArcMapSession
        Dim cmd As New MiviBex.AggregateDeposition
        cmd.OnCreate(s.App)
        Dim driver As New DialogDriver(DialogDriver.Click("OK"))
        driver.Run(Sub() cmd.OnClick())

        ' The message shown must name both the caption and the full type name of the command.
        Assert.Contains(driver.Texts, Function(t) t.Contains("Aggregate Deposition") AndAlso t.Contains("MiviBex.AggregateDeposition"))
    End Sub
End Class

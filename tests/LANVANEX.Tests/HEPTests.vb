Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>
''' These tests drive the HEP toolbar. HEPSession builds the data, PickHEP picks a type so the list
''' makes its tool current, and ClickAt, RightClick and ClickCell stand in for the user's mouse on
''' the map, the tool's menu and the attribute forms.
''' </summary>
Public Class HEPTests
    ''' <summary>The HEP layers over a 10 x 10 DEM of value 50: a junction (HYDROCODE J1, HYDROID 7), an edge,
    ''' the HEP points with SUBELEMENT_TYPE as subtype field (1 PIPE, 2 BRIDGE PIER, 3 BRIDGE DECK), the HEP lines and the PIPE_BARREL table.</summary>
    Friend Shared Function HEPSession() As ArcMapSession
        Dim s As New ArcMapSession
        ' Every DEM cell is 50, which is why ELEMENTZ, USINVERT and DSINVERT come out as 50 in the
        ' tests below.
        s.AddRasterLayer("RawDEM", 10, 1, Function(r, c) 50)
        Dim hj As IFeatureClass = Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:int", "HYDROCODE")
        AddFeature(hj, Pt(5, 5), "HYDROID", 7, "HYDROCODE", "J1")
        Dim he As IFeatureClass = Layer(s, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HYDROID:int", "HYDROCODE")
        AddFeature(he, LineThrough(0, 0, 10, 10), "HYDROID", 8, "HYDROCODE", "E1")
        Dim hep As IFeatureClass = Layer(s, "HYDRAULIC_ELEMENT_POINT", esriGeometryType.esriGeometryPoint, "HYDROCODE", "SUBELEMENT_TYPE:int", "POINT_TYPE_DESC",
                                         "SUBELEMENT_INDEX_CNT:int", "ELEMENTZ:double", "SUBELEMENTID:int", "JUNCTIONID:int", "HYDROEDGEID:int")
        ' The subtype codes are the values SUBELEMENT_TYPE takes on new points, so expected rows
        ' show 1 for a pipe, 2 for a pier and 3 for a deck.
        Dim st As ISubtypes = CType(hep, ISubtypes)
        st.SubtypeFieldName = "SUBELEMENT_TYPE"
        st.AddSubtype(1, "PIPE")
        st.AddSubtype(2, "BRIDGE PIER")
        st.AddSubtype(3, "BRIDGE DECK")
        Layer(s, "HEP_LINE", esriGeometryType.esriGeometryPolyline, "SUBELEMENTID:int")
        s.AddTable("PIPE_BARREL", "HYDROID:int", "HYDROCODE", "SUBELEMENT_INDEX_CNT:int", "USINVERT:double", "DSINVERT:double")
        ' BRIDGE receives the rows of piers and decks, and PIPE_BARREL those of pipes.
        s.AddTable("BRIDGE", "HYDROID:int", "HYDROCODE", "SUBELEMENT_INDEX_CNT:int")
        ' The map shows (0,0)-(10,10) on 100 x 100 pixels.
        Dim dt As IDisplayTransformation = CType(s.App, IMxApplication).Display.FocusScreen.DisplayTransformation
        ' With these bounds and this frame, one map unit is 10 pixels and device y grows
        ' downwards; ClickAt and the (50, 50) of RightClick rely on this.
        Dim env As New Envelope
        env.PutCoords(0, 0, 10, 10)
        dt.VisibleBounds = env
        dt.DeviceFrame = New tagRECT With {.left = 0, .top = 0, .right = 100, .bottom = 100}
        Return s
    End Function

    ''' <summary>
    ''' Returns the feature class of the first layer with this exact name, or Nothing when no layer
    ''' has it; the cast fails if that layer is not a feature layer.
    ''' </summary>
    Friend Shared Function FeatureClass(ByVal s As ArcMapSession, ByVal name As String) As IFeatureClass
        For i As Integer = 0 To s.Map.LayerCount - 1
            If s.Map.Layer(i).Name = name Then Return CType(s.Map.Layer(i), IFeatureLayer).FeatureClass
        Next
        Return Nothing
    End Function

    Friend Shared Sub SelectFirst(ByVal s As ArcMapSession, ByVal name As String)
        For i As Integer = 0 To s.Map.LayerCount - 1
            ' Adds OID 1 to the selection of each layer so named, so the first feature added to a
            ' fresh class is the one selected; the cast needs the layer to be a FeatureLayer.
            If s.Map.Layer(i).Name = name Then CType(s.Map.Layer(i), FeatureLayer).SelectedIDs.Add(1)
        Next
    End Sub

    ''' <summary>The HEP types' drop-down that the toolbar shows (the form's Friend cboHEP).</summary>
    Friend Shared Function Combo() As ComboBox
        ' The drop-down is looked up on the shared form instance by control name, so every test
        ' reads the same control.
        Return ArcMapSession.Control(Of ComboBox)(LANVANEX.ApConfigLANVANEX.FRM_HELPLIST, "cboHEP")
    End Function

    ''' <summary>The HEP list on the toolbar, created by the host (OnCreate), with this type picked.</summary>
    Friend Shared Function PickHEP(ByVal s As ArcMapSession, ByVal sType As String) As LANVANEX.HEPList
        Dim list As New LANVANEX.HEPList
        ' OnCreate runs before the type is picked; setting SelectedItem is what swaps the
        ' application's current tool, as HEPList_ListsTheConfiguredTypesAndMakesTheirToolCurrent
        ' shows.
        list.OnCreate(s.App)
        Combo().SelectedItem = sType
        Return list
    End Function

    ''' <summary>A left click of the tool at the map point (x, y), its dialogs answered by the steps.</summary>
    Friend Shared Function ClickAt(ByVal tool As ESRI.ArcGIS.SystemUI.ITool, ByVal x As Double, ByVal y As Double, ParamArray steps As Action(Of Form)()) As DialogDriver
        Dim d As New DialogDriver(steps)
        ' Button 1 with no shift keys is a left click; the map point becomes device pixels by x *
        ' 10 and 100 - y * 10, so (2, 3) is pixel (20, 70).
        d.Run(Sub() tool.OnMouseDown(1, 0, CInt(x * 10), CInt(100 - y * 10)))
        Return d
    End Function

    ''' <summary>The tool that the HEP list makes current for this type, with the first junction selected, after
    ''' its first left click at the map point (x, y): the layers accepted and the point's form answered by pointForm (OK without one).</summary>
    Friend Shared Function FirstClick(ByVal s As ArcMapSession, ByVal sType As String, ByVal x As Double, ByVal y As Double, Optional ByVal pointForm As Action(Of Form) = Nothing) As ESRI.ArcGIS.SystemUI.ITool
        ' The junction is selected before the type is picked, so the points later carry that
        ' junction's HYDROCODE J1 and HYDROID 7.
        SelectFirst(s, "HydroJunction")
        PickHEP(s, sType)
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = CType(CType(s.App.CurrentTool, CommandItem).Command, ESRI.ArcGIS.SystemUI.ITool)
        ' OnClick activates the tool before any mouse event reaches it.
        CType(tool, ESRI.ArcGIS.SystemUI.ICommand).OnClick()
        ' The first click opens the layer dialog and then the point's form, so AcceptLayers must
        ' come before the point step.
        ClickAt(tool, x, y, AddressOf ArcMapSession.AcceptLayers, If(pointForm, DialogDriver.Click("OK")))
        Return tool
    End Function

    ''' <summary>A right click of the tool: the item of its pop-up menu with that text is clicked (with Nothing the menu is closed unchosen), then its dialogs are answered by the steps.</summary>
    Friend Shared Function RightClick(ByVal tool As ESRI.ArcGIS.SystemUI.ITool, ByVal sItem As String, ParamArray steps As Action(Of Form)()) As DialogDriver
        Dim d As New DialogDriver(steps)
        ' The menu is answered from a timer, which ticks on the UI thread while d.Run is inside
        ' OnContextMenu; it polls every 50 ms until CommandBar.Shown reports a menu.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim m As ContextMenuStrip = CommandBar.Shown
                               If m Is Nothing Then Return
                               ' The timer is stopped before acting so later ticks do not act on
                               ' the menu a second time.
                               t.Stop()
                               ' First throws if no item has the text, so a misspelt item fails
                               ' the test rather than passing silently.
                               If sItem Is Nothing Then m.Close() Else m.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = sItem).PerformClick()
                           End Sub
        t.Start()
        Try
            ' Pixel (50, 50) is map point (5, 5) under HEPSession's transform.
            d.Run(Sub() tool.OnContextMenu(50, 50))
        Finally
            ' Disposing in Finally stops the polling even when no menu was shown or the run threw.
            t.Dispose()
        End Try
        Return d
    End Function

    ''' <summary>A left click of the user on a cell (column, row) of an attribute form's grid; row -1 is the column's header.</summary>
    Friend Shared Sub ClickCell(ByVal f As Form, ByVal col As Integer, ByVal row As Integer)
        Dim g As DataGridView = ArcMapSession.Control(Of DataGridView)(f, "dgrdFeatures")
        ' CurrentCell is set first so the grid's current cell matches the clicked one, as a real
        ' click would leave it; a header click has no cell to select.
        If row >= 0 Then g.CurrentCell = g.Rows(row).Cells(col)
        Dim e As New DataGridViewCellMouseEventArgs(col, row, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        ' The protected On methods are called by reflection so the grid raises the same events a
        ' user's click raises, handlers included; the mouse point (5, 5) lies inside the cell.
        GetType(DataGridView).GetMethod(If(row < 0, "OnColumnHeaderMouseClick", "OnCellMouseClick"), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {e})
    End Sub

    <Fact>
    Public Sub HEPList_ListsTheConfiguredTypesAndMakesTheirToolCurrent()
        Dim s As ArcMapSession = HEPSession()
        PickHEP(s, "PIPE")
        ' The bridge tool clicked on the toolbar with another type hands over to CreateHEP at once.
        Dim d As New DialogDriver()
        ' Run wraps the switch so any dialog it opened would be recorded; the empty Texts shows
        ' none came up.
        d.Run(Sub() s.App.CurrentTool = New CommandItem(s.App.Command(GetType(LANVANEX.CreateHEPBridge))))
        Assert.Empty(d.Texts)
        Assert.IsType(Of LANVANEX.CreateHEP)(CType(s.App.CurrentTool, CommandItem).Command)
        Combo().SelectedItem = "BRIDGE PIER"
        Dim tool As Object = CType(s.App.CurrentTool, CommandItem).Command
        Assert.IsType(Of LANVANEX.CreateHEPBridge)(tool)
        Combo().SelectedItem = "PIPE"
        Assert.IsType(Of LANVANEX.CreateHEP)(CType(s.App.CurrentTool, CommandItem).Command)
        ' The drop-down lists the configured types in this order, including BARREL and BRIDGE
        ' OPENING, which HEPSession gives no subtype.
        Assert.Equal({"PIPE", "BARREL", "BRIDGE PIER", "BRIDGE DECK", "BRIDGE OPENING"}, Combo().Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub CreateHEP_EverySecondClickAddsALineAndASubelementRow()
        Dim s As ArcMapSession = HEPSession()
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = FirstClick(s, "PIPE", 2, 3)
        ' The second click's first OK answers the point's form and the second answers the new
        ' PIPE_BARREL row's form; only then are the line and the row written.
        ClickAt(tool, 6, 3, DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        Dim hep As IFeatureClass = FeatureClass(s, "HYDRAULIC_ELEMENT_POINT")
        Dim line As IFeatureClass = FeatureClass(s, "HEP_LINE")

        ' Both points carry the junction's code and id, the DEM elevation and the new subelement's HydroID.
        Assert.Equal({"J1/1/Upstream Invert of Culvert/1/50/1/7", "J1/1/Downstream Invert of Culvert/1/50/1/7"},
                     Rows(CType(hep, ITable), "HYDROCODE", "SUBELEMENT_TYPE", "POINT_TYPE_DESC", "SUBELEMENT_INDEX_CNT", "ELEMENTZ", "SUBELEMENTID", "JUNCTIONID").ToArray())
        ' OIDs 1 and 2 follow the click order: the upstream point at (2,3), then the downstream
        ' one at (6,3).
        Assert.Equal({"2,3", "6,3"}, {1, 2}.Select(Function(oid) CType(hep.GetFeature(oid).Shape, IPoint)).Select(Function(p) p.X & "," & p.Y).ToArray())
        ' The row's HYDROID 1 is the SUBELEMENTID both points got, and its inverts are the DEM's
        ' 50 at each point.
        Assert.Equal({"1/J1/1/50/50"}, Rows(MapTable(s, "PIPE_BARREL"), "HYDROID", "HYDROCODE", "SUBELEMENT_INDEX_CNT", "USINVERT", "DSINVERT").ToArray())
        Dim pl As IPolyline = CType(line.GetFeature(1).Shape, IPolyline)
        ' The line runs from the first click to the second and carries the same subelement id 1.
        Assert.Equal("2,3-6,3/1", pl.FromPoint.X & "," & pl.FromPoint.Y & "-" & pl.ToPoint.X & "," & pl.ToPoint.Y & "/" & Rows(CType(line, ITable), "SUBELEMENTID")(0))
    End Sub

    <Fact>
    Public Sub CreateHEP_OnAGeodatabaseReadFromDisk_IsWrittenBackWithItsLongFieldNamesSubtypesAndShapes()
        Dim s As ArcMapSession = HEPSession()
        ' From here the session works on data written to disk, so the final checks read a copy
        ' back and see only what the command saved.
        s.UseDataFromDisk()
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = FirstClick(s, "PIPE", 2, 3)
        ClickAt(tool, 6, 3, DialogDriver.Click("OK"), DialogDriver.Click("OK"))

        Dim ws As IFeatureWorkspace = ArcMapSession.ReadBack(IO.Path.Combine(s.Folder, "disk.gdb"), "after.gdb")
        Dim hep As IFeatureClass = ws.OpenFeatureClass("HYDRAULIC_ELEMENT_POINT")
        Assert.Equal({"J1/1/Upstream Invert of Culvert/1/50/1/7", "J1/1/Downstream Invert of Culvert/1/50/1/7"},
                     Rows(CType(hep, ITable), "HYDROCODE", "SUBELEMENT_TYPE", "POINT_TYPE_DESC", "SUBELEMENT_INDEX_CNT", "ELEMENTZ", "SUBELEMENTID", "JUNCTIONID").ToArray())
        ' Field types must survive the write: the index stays an integer and the elevation a
        ' double.
        Assert.Equal({esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble}, {"SUBELEMENT_INDEX_CNT", "ELEMENTZ"}.Select(Function(f) hep.Fields.Field(hep.FindField(f)).Type).ToArray())
        Assert.Equal({"2,3", "6,3"}, {1, 2}.Select(Function(oid) CType(hep.GetFeature(oid).Shape, IPoint)).Select(Function(p) p.X & "," & p.Y).ToArray())
        Dim st As ISubtypes = CType(hep, ISubtypes)
        Dim names As New List(Of String), code As Integer
        Dim e As IEnumSubtype = st.Subtypes
        ' Next returns each subtype's name and sets code through its ByRef argument; it returns
        ' Nothing after the last one, which ends the loop.
        Dim sName As String = e.Next(code)
        While sName IsNot Nothing
            names.Add(code & " " & sName)
            sName = e.Next(code)
        End While
        Assert.Equal("SUBELEMENT_TYPE", st.SubtypeFieldName)
        Assert.Equal({"1 PIPE", "2 BRIDGE PIER", "3 BRIDGE DECK"}, names.ToArray())
        Assert.Equal({"1/J1/1/50/50"}, Rows(ws.OpenTable("PIPE_BARREL"), "HYDROID", "HYDROCODE", "SUBELEMENT_INDEX_CNT", "USINVERT", "DSINVERT").ToArray())
        Dim pl As IPolyline = CType(ws.OpenFeatureClass("HEP_LINE").GetFeature(1).Shape, IPolyline)
        Assert.Equal("2,3-6,3", pl.FromPoint.X & "," & pl.FromPoint.Y & "-" & pl.ToPoint.X & "," & pl.ToPoint.Y)
    End Sub

    <Fact>
    Public Sub CreateHEP_AWeirClickAddsItsLineAndSubelementRow()
        Dim s As ArcMapSession = HEPSession()
        ' WEIR is configured as BARREL is, with a HEP line and the PIPE_BARREL table.
        Dim node As MSXML2.IXMLDOMElement = ArcHydroNet.ApConfig.apProgMgr.GetFunctionParamNode(ArcHydroNet.ApConfig.configNodeName(""), "HEPDataEntry", "HEPTypes/HEPType[@Name='BARREL']")
        ' The rename acts on the configuration already loaded in memory; nothing on disk is
        ' changed.
        node.setAttribute("Name", "WEIR")
        ' WEIR gets subtype code 4, which the new point's SUBELEMENT_TYPE shows.
        CType(FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), ISubtypes).AddSubtype(4, "WEIR")
        SelectFirst(s, "HydroJunction")
        PickHEP(s, "PIPE")
        ' WEIR is not among the drop-down's items, so it is added before being picked.
        Combo().Items.Add("WEIR")
        Combo().SelectedItem = "WEIR"
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = CType(CType(s.App.CurrentTool, CommandItem).Command, ESRI.ArcGIS.SystemUI.ITool)
        CType(tool, ESRI.ArcGIS.SystemUI.ICommand).OnClick()
        ' One click finishes a weir: the steps answer the layer dialog, the point's form and the
        ' PIPE_BARREL row's form, in that order.
        Dim d As DialogDriver = ClickAt(tool, 4, 3, AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"))

        Assert.Equal({"Create HEP: ", "Hydraulic Element Point - WEIR: ", "SubElement Table - WEIR: "}, d.Texts)
        Assert.Equal({"J1/4/Weir Crest/1/1"}, Rows(CType(FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), ITable), "HYDROCODE", "SUBELEMENT_TYPE", "POINT_TYPE_DESC", "SUBELEMENT_INDEX_CNT", "SUBELEMENTID").ToArray())
        Assert.Equal({"1/J1/1"}, Rows(MapTable(s, "PIPE_BARREL"), "HYDROID", "HYDROCODE", "SUBELEMENT_INDEX_CNT").ToArray())
        Dim pl As IPolyline = CType(FeatureClass(s, "HEP_LINE").GetFeature(1).Shape, IPolyline)
        ' Because the weir's line begins and ends at the single click, its from point and to point
        ' are both (4,3).
        Assert.Equal("4,3-4,3/1", pl.FromPoint.X & "," & pl.FromPoint.Y & "-" & pl.ToPoint.X & "," & pl.ToPoint.Y & "/" & Rows(CType(FeatureClass(s, "HEP_LINE"), ITable), "SUBELEMENTID")(0))
    End Sub

    <Fact>
    Public Sub CreateHEP_APairAfterAJunctionPointWithoutIndexEndsWithoutAnError()
        Dim s As ArcMapSession = HEPSession()
        ' An earlier point of the junction has no subelement index, so the new pair and its row get none either.
        AddFeature(FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), Pt(8, 8), "HYDROCODE", "J1")
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = FirstClick(s, "PIPE", 2, 3)
        ' This second click's steps answer only the two forms, which is why no layer dialog text
        ' is expected.
        Dim d As DialogDriver = ClickAt(tool, 6, 3, DialogDriver.Click("OK"), DialogDriver.Click("OK"))

        ' Only the two form titles are shown, so no error message came up.
        Assert.Equal({"Hydraulic Element Point - PIPE: ", "SubElement Table - PIPE: "}, d.Texts)
        ' The row's SUBELEMENT_INDEX_CNT is empty, shown as the trailing slash in "1/J1/".
        Assert.Equal({"1/J1/"}, Rows(MapTable(s, "PIPE_BARREL"), "HYDROID", "HYDROCODE", "SUBELEMENT_INDEX_CNT").ToArray())
    End Sub

    <Fact>
    Public Sub CreateHEP_APointFormSortedByAHeaderClickStillWritesEachValueToItsField()
        Dim s As ArcMapSession = HEPSession()
        ' The user clicks the header of the names' column, then OK.
        FirstClick(s, "PIPE", 2, 3, Sub(f)
                                       ' Column 0 is the names' column; its header click re-sorts
                                       ' the grid before OK is clicked.
                                       ClickCell(f, 0, -1)
                                       DialogDriver.Click("OK")(f)
                                   End Sub)

        ' Values land by field, not by grid position: JUNCTIONID still gets 7, and HYDROEDGEID
        ' stays empty as no edge is selected.
        Assert.Equal({"J1/1/Upstream Invert of Culvert/1/50/7/"}, Rows(CType(FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), ITable), "HYDROCODE", "SUBELEMENT_TYPE", "POINT_TYPE_DESC", "SUBELEMENT_INDEX_CNT", "ELEMENTZ", "JUNCTIONID", "HYDROEDGEID").ToArray())
    End Sub

    <Fact>
    Public Sub CreateHEP_ACancelledSecondPointDeletesThePendingPoints()
        Dim s As ArcMapSession = HEPSession()
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = FirstClick(s, "PIPE", 2, 3)
        ' After the first click only its point is stored.
        Assert.Equal({"Upstream Invert of Culvert/"}, Rows(CType(FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), ITable), "POINT_TYPE_DESC", "SUBELEMENTID").ToArray())
        ' No line exists until the second point is placed.
        Assert.Empty(Rows(CType(FeatureClass(s, "HEP_LINE"), ITable), "SUBELEMENTID"))

        ' The second point's form is cancelled: the pending first point is deleted too.
        ClickAt(tool, 4, 3, DialogDriver.Click("Cancel"))
        Dim hep As IFeatureClass = FeatureClass(s, "HYDRAULIC_ELEMENT_POINT")

        ' Both the cancelled point and the pending one are gone, leaving the point class empty.
        Assert.Empty(Rows(CType(hep, ITable), "POINT_TYPE_DESC"))
        Assert.Empty(Rows(CType(FeatureClass(s, "HEP_LINE"), ITable), "SUBELEMENTID"))
        ' No PIPE_BARREL row was started either.
        Assert.Empty(Rows(MapTable(s, "PIPE_BARREL"), "HYDROID"))
    End Sub
End Class

''' <summary>
''' HydraulicElementID is run through ConnectivityTests.Click with four layer inputs and one extra
''' step for the dialog that follows them.
''' </summary>
Public Class HydraulicElementIDTests
    <Fact>
    Public Sub HydraulicElementID_GivesMissingHydroIDsAndStampsTheHEPPoints()
        Dim s As ArcMapSession = HEPTests.HEPSession()
        Dim hep As IFeatureClass = HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT")
        AddFeature(hep, Pt(1, 1), "HYDROCODE", "J1", "SUBELEMENT_INDEX_CNT", 1)
        AddFeature(hep, Pt(2, 2), "HYDROCODE", "E1", "SUBELEMENT_INDEX_CNT", 1)
        ' This J1 point has index 2, which no PIPE_BARREL row has, so it is left unstamped.
        AddFeature(hep, Pt(3, 3), "HYDROCODE", "J1", "SUBELEMENT_INDEX_CNT", 2)
        Dim pb As ITable = MapTable(s, "PIPE_BARREL")
        pb.AddField(New Field With {.Name_2 = "JUNCTIONID", .Type_2 = esriFieldType.esriFieldTypeInteger})
        ' PIPE_BARREL as HEPSession builds it lacks JUNCTIONID and HYDROEDGEID, so both are added
        ' for the command to fill.
        pb.AddField(New Field With {.Name_2 = "HYDROEDGEID", .Type_2 = esriFieldType.esriFieldTypeInteger})
        ' The first subelement has no HydroID yet.
        ArcMapSession.AddRow(pb, "HYDROCODE", "J1", "SUBELEMENT_INDEX_CNT", 1)
        ArcMapSession.AddRow(pb, "HYDROID", 500, "HYDROCODE", "E1", "SUBELEMENT_INDEX_CNT", 1)

        Dim texts As String = ConnectivityTests.Click(s, New LANVANEX.HydraulicElementID, {"HYDRAULIC_ELEMENT_POINT", "HydroJunction", "HydroEdge", "PIPE_BARREL"}, DialogDriver.Click("OK"))

        ' The count is 2 because only two of the three points found a row.
        Assert.Contains("SubElement IDs assigned to 2 Hydraulic Element Point(s)!", texts)
        ' The row without a HydroID gets 1. Rows pair with points by HYDROCODE and index, then
        ' take the HYDROID of junction J1 (7) or edge E1 (8), whichever has that code.
        Assert.Equal({"1/J1/7/", "500/E1//8"}, Rows(pb, "HYDROID", "HYDROCODE", "JUNCTIONID", "HYDROEDGEID").ToArray())
        ' Each point takes its row's HydroID and its junction or edge id; the index-2 point keeps
        ' all three fields empty.
        Assert.Equal({"1/7/", "500//8", "//"}, Rows(CType(hep, ITable), "SUBELEMENTID", "JUNCTIONID", "HYDROEDGEID").ToArray())
    End Sub

    <Fact>
    Public Sub HydraulicElementID_AJunctionWithoutHydroIDLinksNothingAndTheRunGoesOn()
        Dim s As ArcMapSession = HEPTests.HEPSession()
        ' J2 is added without a HYDROID, so it has a code but no id to pass on.
        AddFeature(HEPTests.FeatureClass(s, "HydroJunction"), Pt(8, 8), "HYDROCODE", "J2")
        Dim hep As IFeatureClass = HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT")
        AddFeature(hep, Pt(1, 1), "HYDROCODE", "J1", "SUBELEMENT_INDEX_CNT", 1)
        AddFeature(hep, Pt(8, 8), "HYDROCODE", "J2", "SUBELEMENT_INDEX_CNT", 1)
        Dim pb As ITable = MapTable(s, "PIPE_BARREL")
        pb.AddField(New Field With {.Name_2 = "JUNCTIONID", .Type_2 = esriFieldType.esriFieldTypeInteger})
        pb.AddField(New Field With {.Name_2 = "HYDROEDGEID", .Type_2 = esriFieldType.esriFieldTypeInteger})
        ArcMapSession.AddRow(pb, "HYDROID", 500, "HYDROCODE", "J1", "SUBELEMENT_INDEX_CNT", 1)
        ArcMapSession.AddRow(pb, "HYDROID", 501, "HYDROCODE", "J2", "SUBELEMENT_INDEX_CNT", 1)

        Dim texts As String = ConnectivityTests.Click(s, New LANVANEX.HydraulicElementID, {"HYDRAULIC_ELEMENT_POINT", "HydroJunction", "HydroEdge", "PIPE_BARREL"}, DialogDriver.Click("OK"))

        ' The junction J2 has no HydroID: its subelement gets no junction, its point still its subelement ID.
        Assert.Contains("SubElement IDs assigned to 2 Hydraulic Element Point(s)!", texts)
        Assert.Equal({"500/J1/7/", "501/J2//"}, Rows(pb, "HYDROID", "HYDROCODE", "JUNCTIONID", "HYDROEDGEID").ToArray())
        ' The J2 point still gets its row's 501 even though the junction link is empty.
        Assert.Equal({"500/7/", "501//"}, Rows(CType(hep, ITable), "SUBELEMENTID", "JUNCTIONID", "HYDROEDGEID").ToArray())
    End Sub

    <Fact>
    Public Sub HydraulicElementID_CancelledTableChoiceChangesNothing()
        Dim s As ArcMapSession = HEPTests.HEPSession()
        Dim hep As IFeatureClass = HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT")
        AddFeature(hep, Pt(1, 1), "HYDROCODE", "J1", "SUBELEMENT_INDEX_CNT", 1)
        Dim pb As ITable = MapTable(s, "PIPE_BARREL")
        pb.AddField(New Field With {.Name_2 = "JUNCTIONID", .Type_2 = esriFieldType.esriFieldTypeInteger})
        pb.AddField(New Field With {.Name_2 = "HYDROEDGEID", .Type_2 = esriFieldType.esriFieldTypeInteger})
        ArcMapSession.AddRow(pb, "HYDROCODE", "J1", "SUBELEMENT_INDEX_CNT", 1)

        ' Cancel at the table choice ends the run before anything is written.
        ConnectivityTests.Click(s, New LANVANEX.HydraulicElementID, {"HYDRAULIC_ELEMENT_POINT", "HydroJunction", "HydroEdge", "PIPE_BARREL"}, DialogDriver.Click("Cancel"))

        Assert.Equal({"/J1//"}, Rows(pb, "HYDROID", "HYDROCODE", "JUNCTIONID", "HYDROEDGEID").ToArray())
        ' Neither the row's missing HydroID nor any point field was filled.
        Assert.Equal({"//"}, Rows(CType(hep, ITable), "SUBELEMENTID", "JUNCTIONID", "HYDROEDGEID").ToArray())
    End Sub
End Class

''' <summary>
''' The bridge tool finishes a pier at one click but holds deck points until Finish or Cancel is
''' chosen from its right-click menu; BOOL_BRIDGE_FINISH and BOOL_BRIDGE_CANCEL are checked to be
''' False again after each run.
''' </summary>
Public Class BridgeTests
    <Fact>
    Public Sub CreateHEPBridge_APierClickStoresThePointAndItsBridgeRow()
        Dim s As ArcMapSession = HEPTests.HEPSession()
        HEPTests.SelectFirst(s, "HydroJunction")
        HEPTests.PickHEP(s, "BRIDGE PIER")
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = CType(CType(s.App.CurrentTool, CommandItem).Command, ESRI.ArcGIS.SystemUI.ITool)
        CType(tool, ESRI.ArcGIS.SystemUI.ICommand).OnClick()
        ' After AcceptLayers, three OK steps answer the dialogs the pier click opens, in turn.
        HEPTests.ClickAt(tool, 4, 4, AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"), DialogDriver.Click("OK"))
        Dim hep As IFeatureClass = HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT")

        ' A pier is finished at once: its point gets the junction's code and id, the subtype code and the new bridge row's HydroID.
        Assert.Equal({"J1/2/1/50/1/7"}, Rows(CType(hep, ITable), "HYDROCODE", "SUBELEMENT_TYPE", "SUBELEMENT_INDEX_CNT", "ELEMENTZ", "SUBELEMENTID", "JUNCTIONID").ToArray())
        Assert.Equal({"1/J1/1"}, Rows(MapTable(s, "BRIDGE"), "HYDROID", "HYDROCODE", "SUBELEMENT_INDEX_CNT").ToArray())
        ' BOOL_BRIDGE_FINISH is shared state; it must be False again after the pier is stored.
        Assert.False(LANVANEX.ApConfigLANVANEX.BOOL_BRIDGE_FINISH)
    End Sub

    <Fact>
    Public Sub CreateHEPBridge_ADomainRowOfTheDeckPointFormOffersItsOwnDomain()
        Dim s As ArcMapSession = HEPTests.HEPSession()
        ArcMapSession.AddFields(HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), "MATERIAL")
        ' The deck's point types and the materials are coded value domains of the geodatabase.
        Dim dom As New DataTable("GDB_Domains")
        dom.Columns.Add("DomainName") : dom.Columns.Add("Code") : dom.Columns.Add("Name")
        dom.Rows.Add("dPOINTTYPE_BRIDGEDECK", "1", "Deck Low Chord")
        dom.Rows.Add("dMATERIAL", "C", "Concrete")
        ' The domain table is written into data.gdb before UseDataFromDisk, so it is part of the
        ' data the session reads.
        dom.WriteXml(IO.Path.Combine(s.Folder, "data.gdb", "GDB_Domains.xml"), XmlWriteMode.WriteSchema)
        s.UseDataFromDisk()
        ' The point form gets a MATERIAL row whose values come from its domain.
        Dim sConfig As String = IO.Path.Combine(s.Folder, "ArcHydroTools.xml")
        ' A copy of the configuration gets a MATERIAL field after HYDROEDGEID whose values come
        ' from dMATERIAL; LoadXml then replaces the loaded configuration with it.
        IO.File.WriteAllText(sConfig, IO.File.ReadAllText(ArcHydroNet.ApConfig.appPath & "ArcHydroTools.xml").Replace(
            "<ApField TagName=""HYDROEDGEID"" Name=""HYDROEDGEID"" AdditionalParams=""Source=Selection;Field=HYDROID;ReadOnly=True"" />",
            "<ApField TagName=""HYDROEDGEID"" Name=""HYDROEDGEID"" AdditionalParams=""Source=Selection;Field=HYDROID;ReadOnly=True"" /><ApField TagName=""MATERIAL"" Name=""MATERIAL"" DomainName=""dMATERIAL"" AdditionalParams=""Source=Domain;Field=MATERIAL;ReadOnly=False"" />"))
        ArcHydroNet.ApConfig.apProgMgr.LoadXml(sConfig)

        ' In the point's form the user clicks the MATERIAL row (the eighth), then OK.
        HEPTests.FirstClick(s, "BRIDGE DECK", 2, 3, Sub(f)
                                                       ' Column 1 of row 7 is the MATERIAL value cell;
                                                       ' clicking it offers the domain's entries, and the
                                                       ' stored value is the name Concrete, not the code C.
                                                       HEPTests.ClickCell(f, 1, 7)
                                                       DialogDriver.Click("OK")(f)
                                                   End Sub)

        Assert.Equal({"Concrete"}, Rows(CType(HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), ITable), "MATERIAL").ToArray())
    End Sub

    ''' <summary>The Create HEP Bridge Type tool with BRIDGE DECK picked, after left clicks at the map points (x1, y1, x2, y2, ...).</summary>
    Private Shared Function DeckClicks(ByVal s As ArcMapSession, ParamArray xy As Double()) As ESRI.ArcGIS.SystemUI.ITool
        ' The first pair goes through FirstClick; each later pair is one ClickAt whose single OK
        ' answers that point's form. xy needs an even count, or xy(i + 1) runs past the end.
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = HEPTests.FirstClick(s, "BRIDGE DECK", xy(0), xy(1))
        For i As Integer = 2 To xy.Length - 1 Step 2
            HEPTests.ClickAt(tool, xy(i), xy(i + 1), DialogDriver.Click("OK"))
        Next
        Return tool
    End Function

    <Fact>
    Public Sub CreateHEPBridge_ADeckFinishedFromItsMenuStoresItsBridgeRowAndStampsThePoints()
        Dim s As ArcMapSession = HEPTests.HEPSession()
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = DeckClicks(s, 2, 3, 6, 3)
        Dim hep As ITable = CType(HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), ITable)
        ' Until Finish the points wait with no subelement and no bridge row.
        Assert.Equal({"J1/3/1//7", "J1/3/1//7"}, Rows(hep, "HYDROCODE", "SUBELEMENT_TYPE", "SUBELEMENT_INDEX_CNT", "SUBELEMENTID", "JUNCTIONID").ToArray())
        Assert.Empty(Rows(MapTable(s, "BRIDGE"), "HYDROID"))

        ' The right click's steps run after the menu item is chosen, so the single OK answers the
        ' form Finish opens.
        Dim d As DialogDriver = HEPTests.RightClick(tool, "Finish", DialogDriver.Click("OK"))

        ' Finish opens the bridge row's form; the row gets a new HydroID, the junction's code and the deck's index, and both points its HydroID.
        Assert.Equal({"SubElement Table - BRIDGE DECK: "}, d.Texts)
        Assert.Equal({"1/J1/1"}, Rows(MapTable(s, "BRIDGE"), "HYDROID", "HYDROCODE", "SUBELEMENT_INDEX_CNT").ToArray())
        Assert.Equal({"J1/3/1/50/1/7", "J1/3/1/50/1/7"}, Rows(hep, "HYDROCODE", "SUBELEMENT_TYPE", "SUBELEMENT_INDEX_CNT", "ELEMENTZ", "SUBELEMENTID", "JUNCTIONID").ToArray())
        ' The points keep the positions of the two clicks, with OIDs 1 and 2 in click order.
        Assert.Equal({"2,3", "6,3"}, {1, 2}.Select(Function(oid) CType(CType(hep, IFeatureClass).GetFeature(oid).Shape, IPoint)).Select(Function(p) p.X & "," & p.Y).ToArray())
        Assert.False(LANVANEX.ApConfigLANVANEX.BOOL_BRIDGE_FINISH)
    End Sub

    <Fact>
    Public Sub CreateHEPBridge_CancelFromItsMenuDeletesThePendingPointsOnlyWhenConfirmed()
        Dim s As ArcMapSession = HEPTests.HEPSession()
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = DeckClicks(s, 2, 3, 6, 3)
        Dim hep As ITable = CType(HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), ITable)

        ' Answering No keeps the points.
        Dim d As DialogDriver = HEPTests.RightClick(tool, "Cancel", DialogDriver.Click("No"))
        ' The question's text is the only one shown for Cancel.
        Assert.Equal({"LANVANEX: Digitized HEPs will be deleted. Do you want to continue?"}, d.Texts)
        Assert.Equal(2, Rows(hep, "HYDROCODE").Count)

        ' A second Cancel answered Yes deletes both points; no BRIDGE row was ever made.
        HEPTests.RightClick(tool, "Cancel", DialogDriver.Click("Yes"))
        Assert.Empty(Rows(hep, "HYDROCODE"))
        Assert.Empty(Rows(MapTable(s, "BRIDGE"), "HYDROID"))
        ' The cancel flag is shared state and must be False again once the deletion is done.
        Assert.False(LANVANEX.ApConfigLANVANEX.BOOL_BRIDGE_CANCEL)
    End Sub

    <Fact>
    Public Sub CreateHEPBridge_ACancelledBridgeFormAfterFinishDropsTheRowAndThePoints()
        Dim s As ArcMapSession = HEPTests.HEPSession()
        Dim tool As ESRI.ArcGIS.SystemUI.ITool = DeckClicks(s, 2, 3, 6, 3)

        ' Finish opens the BRIDGE row's form, and this step cancels it.
        HEPTests.RightClick(tool, "Finish", DialogDriver.Click("Cancel"))

        Assert.Empty(Rows(MapTable(s, "BRIDGE"), "HYDROID"))
        ' Cancelling that form drops the pending deck points as well as the row.
        Assert.Empty(Rows(CType(HEPTests.FeatureClass(s, "HYDRAULIC_ELEMENT_POINT"), ITable), "HYDROCODE"))
        Assert.False(LANVANEX.ApConfigLANVANEX.BOOL_BRIDGE_FINISH)

        ' A later right click whose menu is closed with nothing chosen makes no bridge row.
        HEPTests.RightClick(tool, Nothing, DialogDriver.Click("OK"))
        Assert.Empty(Rows(MapTable(s, "BRIDGE"), "HYDROID"))
    End Sub
End Class

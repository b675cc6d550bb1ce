Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ArcMapHost
Imports TestSupport

''' <summary>The host's window hands the map's mouse events to the application's current tool and
''' is usable again after each call into a tool; its Select Features tool selects by click and box.</summary>
Public Class DispatchTests
    ''' <summary>The host's window over a 10 x 10 DEM of value 50, the junction J1 (HYDROID 7,
    ''' selected), the HEP points (subtypes 2 BRIDGE PIER, 3 BRIDGE DECK) and the BRIDGE table.</summary>
    Private Shared Function HEPWindow(ByRef points As ITable, ByRef bridges As ITable) As MainForm
        Dim s As New ArcMapSession
        ' The DEM has the same value, 50, everywhere, so any point placed on it gets an ELEMENTZ
        ' of 50.
        s.AddRasterLayer("RawDEM", 10, 1, Function(r, c) 50)
        Dim hj As IFeatureLayer = s.AddFeatureLayer("HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:int", "HYDROCODE")
        AddFeature(hj.FeatureClass, Pt(5, 5), "HYDROID", 7, "HYDROCODE", "J1")
        ' J1 is selected by its object ID, 1, the first feature added to the new class.
        CType(hj, FeatureLayer).SelectedIDs.Add(1)
        Dim hep As ISubtypes = CType(s.AddFeatureLayer("HYDRAULIC_ELEMENT_POINT", esriGeometryType.esriGeometryPoint, "HYDROCODE", "SUBELEMENT_TYPE:int",
                                                       "POINT_TYPE_DESC", "SUBELEMENT_INDEX_CNT:int", "ELEMENTZ:double", "SUBELEMENTID:int", "JUNCTIONID:int").FeatureClass, ISubtypes)
        ' The subtype names are what PickHEP looks for among the combo box items.
        hep.SubtypeFieldName = "SUBELEMENT_TYPE"
        hep.AddSubtype(2, "BRIDGE PIER")
        hep.AddSubtype(3, "BRIDGE DECK")
        points = CType(hep, ITable)
        bridges = s.AddTable("BRIDGE", "HYDROID:int", "HYDROCODE", "SUBELEMENT_INDEX_CNT:int")

        Dim host As New Host
        ' Saving host.mxd in the session folder gives the host's document a location beside the
        ' test data.
        host.App.SaveDocument(Path.Combine(s.Folder, "host.mxd"))
        ' Layers are copied from last to first so that, with each added layer placed on top, the
        ' host's map ends up in the session's order.
        For i As Integer = s.Map.LayerCount - 1 To 0 Step -1
            host.Doc.FocusMap.AddLayer(s.Map.Layer(i))
        Next
        CType(host.Doc.FocusMap, ITableCollection).AddTable(bridges)
        ' The ArcHydroNet configuration and program manager are pointed at the host's application,
        ' so the tools work on the host's map and not on the session's.
        ArcHydroNet.ApConfig.pApp = host.App
        ArcHydroNet.ApConfig.apProgMgr.pApp = host.App
        ' The parts are registered from the test's own output folder.
        host.RegisterParts(AppDomain.CurrentDomain.BaseDirectory)
        Dim form As New MainForm(host, "")
        form.Show()
        Return form
    End Function

    Private Shared Function Map(ByVal form As MainForm) As Panel
        ' The map is the form's only direct Panel child; Single throws if there is none or more
        ' than one.
        Return form.Controls.OfType(Of Panel)().Single()
    End Function

    ''' <summary>Raises a mouse event (OnMouseDown, OnMouseUp) of the map panel at its middle, with its dialogs answered by the steps.</summary>
    Private Shared Sub Mouse(ByVal form As MainForm, ByVal sEvent As String, ByVal button As MouseButtons, ParamArray steps As Action(Of Form)())
        Dim p As Panel = Map(form)
        ' OnMouseDown and OnMouseUp are protected members of Control, so they are reached through
        ' reflection on Control and invoked on the panel.
        Dim m As MethodInfo = GetType(Control).GetMethod(sEvent, BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The event is one click of the given button at the panel's centre pixel, with no wheel
        ' delta.
        Call New DialogDriver(steps).Run(Sub() m.Invoke(p, {New MouseEventArgs(button, 1, p.Width \ 2, p.Height \ 2, 0)}))
    End Sub

    Private Shared Sub PickHEP(ByVal form As MainForm, ByVal sType As String)
        ' Picks the item in the one combo box, searched among all the form's controls, that lists
        ' this HEP type. Choosing it makes that type's tool the current one.
        DialogDriver.AllControls(form).OfType(Of ComboBox)().Single(Function(c) c.Items.Contains(sType)).SelectedItem = sType
    End Sub

    <Fact>
    Public Sub APierClickOnTheMap_GoesToTheToolTheHEPListMadeCurrent_AndTheWindowIsUsableAfterIt()
        Dim points As ITable = Nothing, bridges As ITable = Nothing
        Using form As MainForm = HEPWindow(points, bridges)
            PickHEP(form, "BRIDGE PIER")

            ' The pier's forms (layers, point, bridge row) end with Me.Hide().
            Mouse(form, "OnMouseDown", MouseButtons.Left, AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"), DialogDriver.Click("OK"))

            ' One bridge row, with HYDROID 1 and HYDROCODE J1.
            Assert.Equal({"1/J1"}, Rows(bridges, "HYDROID", "HYDROCODE").ToArray())
            ' "2/1/50" means subtype 2 (BRIDGE PIER), SUBELEMENTID 1, and ELEMENTZ 50 taken from
            ' the flat DEM.
            Assert.Equal({"2/1/50"}, Rows(points, "SUBELEMENT_TYPE", "SUBELEMENTID", "ELEMENTZ").ToArray())
            ' The form is enabled again after the call into the tool returns.
            Assert.True(form.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ARightClickOnTheMap_ShowsTheToolsMenuWithTheMapLettingGoOfTheMouse()
        Dim points As ITable = Nothing, bridges As ITable = Nothing
        Using form As MainForm = HEPWindow(points, bridges)
            PickHEP(form, "BRIDGE DECK")
            ' The first deck click also needs the layer dialog; the second is answered with OK
            ' alone.
            Mouse(form, "OnMouseDown", MouseButtons.Left, AddressOf ArcMapSession.AcceptLayers, DialogDriver.Click("OK"))
            Mouse(form, "OnMouseDown", MouseButtons.Left, DialogDriver.Click("OK"))
            ' As on a real right click, the map holds the mouse from the button's press.
            Map(form).Capture = True
            Dim bHeld As Boolean = True
            ' The timer checks every 50 ms for a shown menu. On the first tick that finds one it
            ' stops, records whether the map still holds the mouse, and clicks Finish.
            Dim t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   Dim menu As ContextMenuStrip = ESRI.ArcGIS.Framework.CommandBar.Shown
                                   If menu Is Nothing Then Return
                                   t.Stop()
                                   bHeld = Map(form).Capture
                                   menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Finish").PerformClick()
                               End Sub
            t.Start()

            ' Releasing the right button brings up the tools menu; the OK answers the dialog that
            ' follows Finish.
            Mouse(form, "OnMouseUp", MouseButtons.Right, DialogDriver.Click("OK"))
            t.Dispose()

            ' A mouse click on the menu reaches its item only once the map has let go of the mouse.
            Assert.False(bHeld)
            Assert.Equal({"1/J1"}, Rows(bridges, "HYDROID", "HYDROCODE").ToArray())
            ' The two deck clicks each made a subtype 3 point with SUBELEMENTID 1.
            Assert.Equal({"3/1", "3/1"}, Rows(points, "SUBELEMENT_TYPE", "SUBELEMENTID").ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SelectFeatures_AClickSelectsTheFeatureUnderIt_ABoxThoseItTouches()
        Dim s As New ArcMapSession
        Dim areas As IFeatureLayer = s.AddFeatureLayer("Areas", esriGeometryType.esriGeometryPolygon, "NAME")
        ' A spans 0 to 10 and B spans 20 to 30 along x; the point P at x 40 lies beyond both.
        AddFeature(areas.FeatureClass, Square(0, 0, 10), "NAME", "A")
        AddFeature(areas.FeatureClass, Square(20, 0, 10), "NAME", "B")
        Dim points As IFeatureLayer = s.AddFeatureLayer("Points", esriGeometryType.esriGeometryPoint, "NAME")
        AddFeature(points.FeatureClass, Pt(40, 5), "NAME", "P")
        Dim host As New Host
        host.Doc.FocusMap.AddLayer(areas)
        host.Doc.FocusMap.AddLayer(points)
        Using form As New MainForm(host, "")
            form.Show()
            ' The one toolbar item captioned "Select Features" is found across all the form's tool
            ' strips and clicked, making it the current tool.
            DialogDriver.AllControls(form).OfType(Of ToolStrip)().SelectMany(Function(b) b.Items.Cast(Of ToolStripItem)()).Single(Function(i) i.Text = "Select Features").PerformClick()
            Dim t As ESRI.ArcGIS.Display.IDisplayTransformation = CType(host.Doc.FocusMap, IActiveView).ScreenDisplay.DisplayTransformation
            Dim drag As Action(Of Double, Double, Double, Double, Integer) =
                Sub(x1, y1, x2, y2, dx)
                    Dim px1, py1, px2, py2 As Integer
                    t.FromMapPoint(Pt(x1, y1), px1, py1)
                    t.FromMapPoint(Pt(x2, y2), px2, py2)
                    For Each e As String In {"OnMouseDown", "OnMouseUp"}
                        GetType(Control).GetMethod(e, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Map(form), {New MouseEventArgs(MouseButtons.Left, 1, If(e = "OnMouseUp", px2, px1) + dx, If(e = "OnMouseUp", py2, py1), 0)})
                    Next
                End Sub
            ' Lists the NAME of each selected feature, areas before points, joined by commas.
            Dim selected As Func(Of String) = Function() String.Join(",", {areas, points}.SelectMany(Function(l) CType(l, FeatureLayer).SelectedIDs.Select(Function(id) CStr(l.FeatureClass.GetFeature(id).Value(l.FeatureClass.FindField("NAME"))))))

            ' A click at (5, 5) falls inside A only.
            drag(5, 5, 5, 5, 0)
            Assert.Equal("A", selected())
            ' Two pixels beside the point: within the tolerance; the new selection replaces the old.
            drag(40, 5, 40, 5, 2)
            Assert.Equal("P", selected())
            ' The box from (5, 2) to (25, 8) reaches into A and B but stops short of P at x 40.
            drag(5, 2, 25, 8, 0)
            Assert.Equal("A,B", selected())
        End Using
    End Sub
End Class

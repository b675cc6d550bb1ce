' The host's window: each registered toolbar with its items (menus as drop-downs), the commands
' registered only in MxCommands offered by category, a map panel that hands mouse clicks to the
' application's current tool (the host's own toolbar has ArcMap's Select Features), and the status
' bar's message.
Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' Builds a window from the host's registered bars and MxCommands and keeps each bound item in two
''' maps: item to command, which a 300 ms timer polls for enabled and checked state, and ProgID to
''' item, which lets OnShown click the start command. Every call into a command or tool goes through
''' CallItem, which first fits the display transformation to the panel and the map's full extent,
''' then re-enables all forms and repaints the map. Map mouse events reach only the command held as
''' the application's current tool. Clicking a tool's button makes it current instead of calling
''' OnClick.
''' </summary>
Public Class MainForm
    Inherits Form
    Private ReadOnly mHost As Host
    Private ReadOnly mStartProgId As String
    Private ReadOnly mMap As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Private ReadOnly mStatus As New ToolStripStatusLabel
    ''' <summary>
    ''' Filled only by Bind; RefreshState reads every entry on each timer tick.
    ''' </summary>
    Private ReadOnly mButtons As New Dictionary(Of ToolStripItem, ICommand)
    ''' <summary>
    ''' Case-insensitive. A later Bind with the same ProgID replaces the earlier item, so OnShown
    ''' clicks the last one bound. Commands-menu entries are keyed by their type's full name.
    ''' </summary>
    Private ReadOnly mByProgId As New Dictionary(Of String, ToolStripItem)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal host As Host, ByVal sStartProgId As String)
        mHost = host
        mStartProgId = sStartProgId
        Text = "ArcMap host"
        ClientSize = New Size(1000, 700)
        Controls.Add(mMap)
        Dim status As New StatusStrip
        status.Items.Add(mStatus)
        Controls.Add(status)
        For Each bar As Object In host.Bars()
            Dim strip As New ToolStrip
            strip.Items.Add(New ToolStripLabel(If(TypeOf bar Is IToolBarDef, CType(bar, IToolBarDef).Caption, CType(bar, IMenuDef).Caption) & ":"))
            If TypeOf bar Is IMenuDef Then
                strip.Items.Add(MenuButton(CType(bar, IMenuDef)))
            Else
                For Each d As ItemDef In Host.ItemIds(bar)
                    strip.Items.Add(Item(d.ID))
                Next
            End If
            Controls.Add(strip)
        Next
        Dim own As New ToolStrip
        own.Items.Add(New ToolStripLabel("ArcMap:"))
        ' The ProgID is passed so OnShown can start this tool by that name too.
        own.Items.Add(Button(host.App.Command(GetType(SelectFeaturesTool)), "esriArcMapUI.SelectFeaturesTool"))
        Controls.Add(own)
        Dim menu As New MenuStrip
        Dim commands As New ToolStripMenuItem("Commands")
        For Each kv As KeyValuePair(Of String, List(Of ICommand)) In host.CommandsByCategory()
            Dim category As New ToolStripMenuItem(kv.Key)
            For Each cmd As ICommand In kv.Value
                Dim mi As New ToolStripMenuItem(cmd.Caption)
                Bind(mi, cmd, cmd.GetType().FullName)
                category.DropDownItems.Add(mi)
            Next
            commands.DropDownItems.Add(category)
        Next
        menu.Items.Add(commands)
        Controls.Add(menu)
        MainMenuStrip = menu
        AddHandler mMap.Paint, AddressOf PaintMap
        ' The shift argument is always 0; ButtonOf supplies the button code.
        AddHandler mMap.MouseDown, Sub(s, e) If CurrentTool IsNot Nothing Then CallItem(Sub() CurrentTool.OnMouseDown(ButtonOf(e), 0, e.X, e.Y))
        ' On a one-line If everything after Then is conditional, so the right-button part runs
        ' only when a tool is current. Capture, which the panel took on MouseDown, is released
        ' before OnContextMenu so anything the tool pops up gets the mouse.
        AddHandler mMap.MouseUp, Sub(s, e) If CurrentTool IsNot Nothing Then CallItem(Sub() CurrentTool.OnMouseUp(ButtonOf(e), 0, e.X, e.Y)) : If e.Button = MouseButtons.Right Then mMap.Capture = False : CallItem(Sub() CurrentTool.OnContextMenu(e.X, e.Y))
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, AddressOf RefreshState
        timer.Start()
    End Sub

    Private Shared Function ButtonOf(ByVal e As MouseEventArgs) As Integer
        ' Right gives 2, middle 4, and left or any other button 1.
        Return If(e.Button = MouseButtons.Right, 2, If(e.Button = MouseButtons.Middle, 4, 1))
    End Function

    ''' <summary>A drop-down with the menu's items (a menu item may itself be a menu).</summary>
    Private Function MenuButton(ByVal def As IMenuDef) As ToolStripDropDownButton
        Dim b As New ToolStripDropDownButton(def.Caption)
        For Each d As ItemDef In Host.ItemIds(def)
            Dim it As ToolStripItem = Item(d.ID)
            ' A nested menu comes back from Item as a drop-down button, which a drop-down list
            ' can't nest, so its items are moved into a new menu item with the same text.
            b.DropDownItems.Add(If(TypeOf it Is ToolStripDropDownButton, New ToolStripMenuItem(it.Text, Nothing, CType(it, ToolStripDropDownButton).DropDownItems.Cast(Of ToolStripItem).ToArray()), it))
        Next
        Return b
    End Function

    ''' <summary>A bar item created by its ProgID: a menu, a tool control, or a command button.</summary>
    Private Function Item(ByVal sProgId As String) As ToolStripItem
        ' An unknown ProgID gives Nothing here, which falls through every test to the "not found"
        ' label.
        Dim o As Object = mHost.CreateItem(sProgId)
        If TypeOf o Is IMenuDef Then Return MenuButton(CType(o, IMenuDef))
        If TypeOf o Is IToolControl Then
            ' The tool control's window handle becomes an item only when it belongs to a WinForms
            ' control in this process; otherwise the object is tried as a command.
            Dim c As Control = Control.FromHandle(New IntPtr(CType(o, IToolControl).hWnd))
            If c IsNot Nothing Then Return New ToolStripControlHost(c)
        End If
        Dim cmd As ICommand = TryCast(o, ICommand)
        If cmd Is Nothing Then Return New ToolStripLabel("(" & sProgId & " not found)")
        Return Button(cmd, sProgId)
    End Function

    Private Function Button(ByVal cmd As ICommand, ByVal sProgId As String) As ToolStripButton
        Dim b As New ToolStripButton(cmd.Caption)
        Dim bc As ESRI.ArcGIS.Utility.BaseClasses.BaseCommand = TryCast(cmd, ESRI.ArcGIS.Utility.BaseClasses.BaseCommand)
        ' Only a BaseCommand with an image shows one; other commands show text alone.
        If bc IsNot Nothing AndAlso bc.Image IsNot Nothing Then b.Image = bc.Image : b.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
        b.ToolTipText = cmd.Tooltip
        Bind(b, cmd, sProgId)
        Return b
    End Function

    Private Sub Bind(ByVal item As ToolStripItem, ByVal cmd As ICommand, ByVal sProgId As String)
        mButtons(item) = cmd
        mByProgId(sProgId) = item
        ' The lambda captures this cmd, so each item's click reaches its own command.
        AddHandler item.Click, Sub() Click(cmd)
    End Sub

    ''' <summary>A tool becomes the application's current tool (which clicks it); any other command gets OnClick.</summary>
    Private Sub Click(ByVal cmd As ICommand)
        ' The command is wrapped in a CommandItem; CurrentTool unwraps it the same way.
        CallItem(Sub() If TypeOf cmd Is ITool Then mHost.App.CurrentTool = New ESRI.ArcGIS.Framework.CommandItem(cmd) Else cmd.OnClick())
    End Sub

    ''' <summary>The application's current tool, which gets the map's mouse events.</summary>
    Private ReadOnly Property CurrentTool As ITool
        Get
            ' Nothing when no tool is current, the current item isn't a CommandItem, or its
            ' command isn't an ITool.
            Return TryCast(TryCast(mHost.App.CurrentTool, ESRI.ArcGIS.Framework.CommandItem)?.Command, ITool)
        End Get
    End Property

    ''' <summary>Runs a call into a command or tool. The window is usable again after it: under Mono a
    ''' modal dialog that ends with Hide() leaves the other forms disabled.</summary>
    Private Sub CallItem(ByVal [call] As Action)
        ' Called before the command runs so any screen-to-map conversion it does matches the
        ' panel's current size and the map's extent.
        SetDisplay()
        Try
            [call]()
        Finally
            ' In Finally, so the forms come back even when the call throws; the exception still
            ' propagates.
            For Each f As Form In System.Windows.Forms.Application.OpenForms
                f.Enabled = True
            Next
            ' The call may have changed the selection or layers, so the map is redrawn.
            mMap.Invalidate()
        End Try
    End Sub

    Private Sub RefreshState(ByVal sender As Object, ByVal e As EventArgs)
        For Each kv As KeyValuePair(Of ToolStripItem, ICommand) In mButtons
            Try
                kv.Key.Enabled = kv.Value.Enabled
                ' Compared by reference: only the button whose command is the current tool is
                ' checked.
                If TypeOf kv.Key Is ToolStripButton Then CType(kv.Key, ToolStripButton).Checked = kv.Value Is CurrentTool
            Catch ex As Exception
                ' A command whose Enabled throws is shown disabled instead of stopping the loop
                ' for the rest.
                kv.Key.Enabled = False
            End Try
        Next
        ' Mirrors the first pane of the application's status bar.
        mStatus.Text = mHost.App.StatusBar.Message(0)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' VB's = treats Nothing as "", so a missing start ProgID also returns here.
        If mStartProgId = "" Then Return
        Dim item As ToolStripItem = Nothing
        If mByProgId.TryGetValue(mStartProgId, item) Then
            ' PerformClick raises the bound Click handler, so a start tool becomes the current
            ' tool.
            item.PerformClick()
        Else
            MsgBox("No command " & mStartProgId & " is registered.", MsgBoxStyle.Exclamation, Text)
        End If
    End Sub

    ''' <summary>The map's full extent, with a margin.</summary>
    Private Function FullExtent() As IEnvelope
        Dim env As New Envelope
        Dim m As IMap = mHost.Doc.FocusMap
        For i As Integer = 0 To m.LayerCount - 1
            ' A feature layer gives its feature class, a raster layer its raster; any other layer
            ' gives Nothing and is skipped.
            Dim g As IGeoDataset = TryCast(If(TypeOf m.Layer(i) Is IFeatureLayer, CObj(CType(m.Layer(i), IFeatureLayer).FeatureClass), TryCast(m.Layer(i), IRasterLayer)?.Raster), IGeoDataset)
            If g IsNot Nothing AndAlso Not g.Extent.IsEmpty Then env.Union(g.Extent)
        Next
        ' With no data the bounds fall back to a 100 by 100 square so the transformation never
        ' gets empty bounds.
        If env.IsEmpty Then env.PutCoords(0, 0, 100, 100)
        ' As a ratio, width and height grow by 10% about the centre: a 100-wide extent becomes
        ' 110, leaving 5 on each side.
        env.Expand(1.1, 1.1, True)
        Return env
    End Function

    ''' <summary>The display transformation maps the panel onto the map's full extent.</summary>
    Private Sub SetDisplay()
        Dim t As ESRI.ArcGIS.Display.IDisplayTransformation = CType(mHost.Doc.FocusMap, IActiveView).ScreenDisplay.DisplayTransformation
        ' The device frame spans the panel from its top-left corner, in pixels.
        t.DeviceFrame = New ESRI.ArcGIS.esriSystem.tagRECT With {.right = mMap.ClientSize.Width, .bottom = mMap.ClientSize.Height}
        t.VisibleBounds = FullExtent()
    End Sub

    ''' <summary>Draws the feature layers' shapes (points as squares, lines, polygon outlines; the selected ones in cyan).</summary>
    Private Sub PaintMap(ByVal sender As Object, ByVal e As PaintEventArgs)
        SetDisplay()
        Dim t As ESRI.ArcGIS.Display.IDisplayTransformation = CType(mHost.Doc.FocusMap, IActiveView).ScreenDisplay.DisplayTransformation
        Dim m As IMap = mHost.Doc.FocusMap
        ' Drawn from the last layer to the first, so layer 0 ends up on top.
        For i As Integer = m.LayerCount - 1 To 0 Step -1
            Dim fl As IFeatureLayer = TryCast(m.Layer(i), IFeatureLayer)
            If fl Is Nothing OrElse fl.FeatureClass Is Nothing Then Continue For
            ' Only the FeatureLayer class exposes selected IDs; any other layer draws nothing as
            ' selected.
            Dim selected As List(Of Integer) = If(TryCast(fl, FeatureLayer)?.SelectedIDs, New List(Of Integer))
            ' A plain search with no filter visits every feature of the class.
            Dim c As IFeatureCursor = fl.FeatureClass.Search(Nothing, False)
            Dim f As IFeature = c.NextFeature
            While f IsNot Nothing
                If f.Shape IsNot Nothing Then DrawShape(e.Graphics, t, f.Shape, selected.Contains(f.OID))
                f = c.NextFeature
            End While
        Next
    End Sub

    Private Shared Sub DrawShape(ByVal g As Graphics, ByVal t As ESRI.ArcGIS.Display.IDisplayTransformation, ByVal shape As IGeometry, ByVal bSelected As Boolean)
        Dim pts As Func(Of IPointCollection, System.Drawing.Point()) =
            Function(pc) Enumerable.Range(0, pc.PointCount).Select(Function(k)
                                                                       Dim x, y As Integer
                                                                       t.FromMapPoint(pc.Point(k), x, y)
                                                                       Return New System.Drawing.Point(x, y)
                                                                   End Function).ToArray()
        If TypeOf shape Is IPoint Then
            Dim x, y As Integer
            t.FromMapPoint(CType(shape, IPoint), x, y)
            ' A 6 by 6 square centred on the point's screen position.
            g.FillRectangle(If(bSelected, Brushes.Cyan, Brushes.Red), x - 3, y - 3, 6, 6)
        ElseIf TypeOf shape Is IGeometryCollection AndAlso TypeOf shape Is IPolycurve Then
            Dim parts As IGeometryCollection = CType(shape, IGeometryCollection)
            For k As Integer = 0 To parts.GeometryCount - 1
                Dim p As System.Drawing.Point() = pts(CType(parts.Geometry(k), IPointCollection))
                If p.Length > 1 Then g.DrawLines(If(bSelected, New Pen(Color.Cyan, 3), If(TypeOf shape Is IPolygon, Pens.DarkGreen, Pens.Blue)), p)
            Next
        ElseIf TypeOf shape Is IPointCollection Then
            For Each p As System.Drawing.Point In pts(CType(shape, IPointCollection))
                g.FillRectangle(If(bSelected, Brushes.Cyan, Brushes.Red), p.X - 3, p.Y - 3, 6, 6)
            Next
        End If
    End Sub
End Class

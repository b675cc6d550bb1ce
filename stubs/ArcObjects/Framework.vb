' Stand-in for ESRI.ArcGIS.Framework, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs): the application with its document, status bar, extensions, commands and current tool, and
' AppRef, which reaches the running application.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework
    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
        ReadOnly Property ProgressBar As IStepProgressor
    End Interface

    Public Interface IExtension
        ReadOnly Property Name As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property hWnd As Integer
        ReadOnly Property StatusBar As IStatusBar
        Property CurrentTool As ICommandItem
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
        Sub SaveDocument(Optional ByVal saveAsPath As String = "")
    End Interface

    Public Interface ICommandItem
        ReadOnly Property Name As String
        Sub Execute()
    End Interface

    Public Interface ICommandBars
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    ''' <summary>The application's commands known by their UID value; the host registers them
    ''' (Register) and Find hands back Nothing for any other.</summary>
    Public Class CommandBars
        Implements ICommandBars
        Private ReadOnly mItems As New Dictionary(Of String, ICommandItem)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The host's own commands the parts look up: the geoprocessing command line window,
        ''' Zoom To Selected Features and Full Extent of the document's focus map.</summary>
        Friend Sub New(ByVal doc As IMxDocument)
            Register("esriGeoprocessingUI.GPCommandLineCmd", New HostCommand("GPCommandLineCmd", Nothing))
            Register("{AB073B49-DE5E-11D1-AA80-00C04FA37860}", New HostCommand("Zoom To Selected Features", Sub() Zoom(doc, True)))
            Register("{0830FB35-7EE6-11D0-87EC-080009EC732A}", New HostCommand("Full Extent", Sub() Zoom(doc, False)))
        End Sub

        ''' <summary>Sets the focus map's extent to its layers' (or their selected features') envelope.</summary>
        Private Shared Sub Zoom(ByVal doc As IMxDocument, ByVal bSelected As Boolean)
            Dim env As New ESRI.ArcGIS.Geometry.Envelope
            Dim m As ESRI.ArcGIS.Carto.IMap = doc.FocusMap
            For i As Integer = 0 To m.LayerCount - 1
                Dim fl As ESRI.ArcGIS.Carto.FeatureLayer = TryCast(m.Layer(i), ESRI.ArcGIS.Carto.FeatureLayer)
                If fl Is Nothing OrElse fl.FeatureClass Is Nothing Then Continue For
                If Not bSelected Then
                    env.Union(CType(fl.FeatureClass, ESRI.ArcGIS.Geodatabase.IGeoDataset).Extent)
                Else
                    For Each oid As Integer In fl.SelectedIDs
                        env.Union(fl.FeatureClass.GetFeature(oid).Extent)
                    Next
                End If
            Next
            If Not env.IsEmpty Then CType(m, ESRI.ArcGIS.Carto.IActiveView).Extent = env
        End Sub
        Public Sub Register(ByVal sId As String, ByVal item As ICommandItem)
            mItems(sId) = item
        End Sub
        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            Dim sId As String = If(TypeOf identifier Is UID, CStr(CType(identifier, UID).Value), CStr(identifier))
            Dim item As ICommandItem = Nothing
            mItems.TryGetValue(If(sId, ""), item)
            Return item
        End Function
    End Class

    ''' <summary>A command of the host: Execute runs its action, or, for a window, shows or hides it (Checked).</summary>
    Friend Class HostCommand
        Implements ICommandItem, ESRI.ArcGIS.SystemUI.ICommand
        Private ReadOnly mName As String
        Private ReadOnly mAction As Action
        Private mChecked As Boolean
        Friend Sub New(ByVal sName As String, ByVal action As Action)
            mName = sName : mAction = action
        End Sub
        Public Sub Execute() Implements ICommandItem.Execute
            If mAction Is Nothing Then mChecked = Not mChecked Else mAction()
        End Sub
        Private Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
            Execute()
        End Sub
        Private Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        End Sub
        Public ReadOnly Property Name As String Implements ICommandItem.Name, ESRI.ArcGIS.SystemUI.ICommand.Name, ESRI.ArcGIS.SystemUI.ICommand.Caption, ESRI.ArcGIS.SystemUI.ICommand.Message, ESRI.ArcGIS.SystemUI.ICommand.Tooltip
            Get
                Return mName
            End Get
        End Property
        Private ReadOnly Property Category As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
            Get
                Return "ArcMap"
            End Get
        End Property
        Private ReadOnly Property Enabled As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property Checked As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
            Get
                Return mChecked
            End Get
        End Property
    End Class

    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursorID As Object)
    End Interface
    ''' <summary>The mouse cursor is not drawn here: the cursor asked for is only kept.</summary>
    Public Class MouseCursor
        Implements IMouseCursor
        Public Shared Current As Object
        Public Sub SetCursor(ByVal cursorID As Object) Implements IMouseCursor.SetCursor
            Current = cursorID
        End Sub
    End Class
    Public Class MouseCursorClass : Inherits MouseCursor
    End Class

    ''' <summary>The status bar: its message panes and its progress bar (kept, not drawn).</summary>
    Public Class StatusBar
        Implements IStatusBar, IStepProgressor
        Private ReadOnly mMessages As New Dictionary(Of Integer, String)
        Private mMin, mMax, mStep, mPos As Integer
        Private mBarMessage As String = ""
        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim s As String = ""
                mMessages.TryGetValue(pane, s)
                Return s
            End Get
            Set(ByVal value As String)
                mMessages(pane) = value
            End Set
        End Property
        Public ReadOnly Property ProgressBar As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return Me
            End Get
        End Property
        Public Property MinRange As Integer Implements IStepProgressor.MinRange
            Get
                Return mMin
            End Get
            Set(ByVal value As Integer)
                mMin = value
            End Set
        End Property
        Public Property MaxRange As Integer Implements IStepProgressor.MaxRange
            Get
                Return mMax
            End Get
            Set(ByVal value As Integer)
                mMax = value
            End Set
        End Property
        Public Property StepValue As Integer Implements IStepProgressor.StepValue
            Get
                Return mStep
            End Get
            Set(ByVal value As Integer)
                mStep = value
            End Set
        End Property
        Public Property Position As Integer Implements IStepProgressor.Position
            Get
                Return mPos
            End Get
            Set(ByVal value As Integer)
                mPos = value
            End Set
        End Property
        Public Property BarMessage As String Implements IStepProgressor.Message
            Get
                Return mBarMessage
            End Get
            Set(ByVal value As String)
                mBarMessage = value
            End Set
        End Property
        Public Sub [Step]() Implements IStepProgressor.Step
            mPos = Math.Min(mMax, mPos + mStep)
        End Sub
        Public Sub Show() Implements IStepProgressor.Show
        End Sub
        Public Sub Hide() Implements IStepProgressor.Hide
        End Sub
    End Class

    ''' <summary>A reference to the running application: the Application the host created last.
    ''' A new AppRef hands every call on to it; the application itself is also an AppRef.</summary>
    Public Class AppRef
        Implements IApplication
        Private Shared ReadOnly Property Running As IApplication
            Get
                If Application.Current Is Nothing Then Throw New COMException("No application is running.")
                Return Application.Current
            End Get
        End Property
        Public Overridable ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return Running.Document
            End Get
        End Property
        Public Overridable ReadOnly Property hWnd As Integer Implements IApplication.hWnd
            Get
                Return Running.hWnd
            End Get
        End Property
        Public Overridable ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return Running.StatusBar
            End Get
        End Property
        Public Overridable Property CurrentTool As ICommandItem Implements IApplication.CurrentTool
            Get
                Return Running.CurrentTool
            End Get
            Set(ByVal value As ICommandItem)
                Running.CurrentTool = value
            End Set
        End Property
        Public Overridable Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            Return Running.FindExtensionByCLSID(extensionCLSID)
        End Function
        Public Overridable Sub SaveDocument(Optional ByVal saveAsPath As String = "") Implements IApplication.SaveDocument
            Running.SaveDocument(saveAsPath)
        End Sub
    End Class

    Public Class Application
        Inherits AppRef
        Implements IMxApplication, ESRI.ArcGIS.Display.IAppDisplay
        ''' <summary>The application created last, which AppRef hands on.</summary>
        Friend Shared Current As Application
        ''' <summary>The application's display: the screen of the focus map.</summary>
        Public ReadOnly Property Display As ESRI.ArcGIS.Display.IAppDisplay Implements IMxApplication.Display
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property FocusScreen As ESRI.ArcGIS.Display.IScreenDisplay Implements ESRI.ArcGIS.Display.IAppDisplay.FocusScreen
            Get
                Return CType(mDoc.FocusMap, ESRI.ArcGIS.Carto.IActiveView).ScreenDisplay
            End Get
        End Property
        Private ReadOnly mDoc As MxDocument
        Private mPath As String = ""
        Private ReadOnly mStatusBar As New StatusBar
        Private ReadOnly mExtensions As New List(Of Object)
        Private mTool As ICommandItem
        Public Sub New(ByVal doc As MxDocument)
            mDoc = doc
            Current = Me
        End Sub

        ''' <summary>Loads an extension as the host does at start-up: it is started with the application.</summary>
        Public Sub AddExtension(ByVal extension As Object)
            mExtensions.Add(extension)
            If TypeOf extension Is IExtension Then CType(extension, IExtension).Startup(Me)
        End Sub

        Public Overrides ReadOnly Property Document As IDocument
            Get
                Return mDoc
            End Get
        End Property
        ''' <summary>The path the document was saved to, "" while it has never been saved.</summary>
        Public ReadOnly Property DocumentPath As String
            Get
                Return mPath
            End Get
        End Property
        Public Overrides ReadOnly Property hWnd As Integer
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property StatusBar As IStatusBar
            Get
                Return mStatusBar
            End Get
        End Property
        ''' <summary>The tool the map's mouse events go to. As in ArcMap, a new current tool first
        ''' deactivates the old one (which may refuse: it then stays current), then is clicked (OnClick).</summary>
        Public Overrides Property CurrentTool As ICommandItem
            Get
                Return mTool
            End Get
            Set(ByVal value As ICommandItem)
                Dim old As ESRI.ArcGIS.SystemUI.ITool = TryCast(TryCast(mTool, CommandItem)?.Command, ESRI.ArcGIS.SystemUI.ITool)
                If old IsNot Nothing AndAlso old IsNot TryCast(value, CommandItem)?.Command AndAlso Not old.Deactivate() Then Return
                mTool = value
                If value IsNot Nothing Then value.Execute()
            End Set
        End Property
        Private ReadOnly mCommands As New Dictionary(Of Type, ESRI.ArcGIS.SystemUI.ICommand)
        ''' <summary>The application's command of this class, made and created (OnCreate) when first
        ''' asked for: as in ArcMap, each command exists once, whichever bar or menu holds it.</summary>
        Public Function Command(ByVal t As Type) As ESRI.ArcGIS.SystemUI.ICommand
            If Not mCommands.ContainsKey(t) Then
                mCommands(t) = CType(Activator.CreateInstance(t), ESRI.ArcGIS.SystemUI.ICommand)
                mCommands(t).OnCreate(Me)
            End If
            Return mCommands(t)
        End Function
        ''' <summary>The loaded extension whose ProgID or full class name is the UID's value.</summary>
        Public Overrides Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
            For Each e As Object In mExtensions
                If ProgIds.Names(e.GetType(), CStr(extensionCLSID.Value)) Then Return CType(e, IExtension)
            Next
            Return Nothing
        End Function
        ''' <summary>Saves the document to its path, or to saveAsPath, which becomes its path.</summary>
        Public Overrides Sub SaveDocument(Optional ByVal saveAsPath As String = "")
            If saveAsPath <> "" Then mPath = saveAsPath
            If mPath = "" Then Throw New InvalidOperationException("The document has no path yet.")
            mDoc.Save(mPath)
        End Sub
    End Class

    ''' <summary>How a ProgID finds its class here, where there is no COM registry: by the class's
    ''' ProgId attribute or its full name, without case.</summary>
    Public Module ProgIds
        Public Function Names(ByVal t As Type, ByVal sId As String) As Boolean
            Dim progId As ProgIdAttribute = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
            Return String.Equals(t.FullName, sId, StringComparison.OrdinalIgnoreCase) OrElse
                (progId IsNot Nothing AndAlso String.Equals(progId.Value, sId, StringComparison.OrdinalIgnoreCase))
        End Function
    End Module
End Namespace

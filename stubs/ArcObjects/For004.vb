' Part of the ArcObjects stand-in (README: stubs): members that part 004 (LANVANEX) calls.
Imports System.Runtime.InteropServices
' The editor's snap environment (no snap agents here: a point is left where it is) and the
' document event types.
Namespace ESRI.ArcGIS.Editor
    Public Interface ISnapEnvironment
        Function SnapPoint(ByVal point As ESRI.ArcGIS.Geometry.IPoint) As Boolean
    End Interface

    Partial Public Class Editor
        Implements ISnapEnvironment
        ''' <summary>No snap agents are loaded in the stand-in: the point stays, and False says so.</summary>
        Public Function SnapPoint(ByVal point As ESRI.ArcGIS.Geometry.IPoint) As Boolean Implements ISnapEnvironment.SnapPoint
            Return False
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
    Public Delegate Sub IDocumentEvents_OpenDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_ActiveViewChangedEventHandler()
    Public Interface IDocumentEvents_Event
        Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler
        Event ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Partial Public Interface IField
        ReadOnly Property Domain As IDomain
    End Interface
    Partial Public Class Field
        ''' <summary>The field's domain (set through Domain_2), Nothing when it has none.</summary>
        Public ReadOnly Property Domain As IDomain Implements IField.Domain
        Public WriteOnly Property Domain_2 As IDomain
            Set(ByVal value As IDomain)
                _Domain = value
            End Set
        End Property
    End Class

    Partial Public Interface ISubtypes
        ReadOnly Property HasSubtype As Boolean
        Property DefaultSubtypeCode As Integer
        Property Domain(ByVal SubtypeCode As Integer, ByVal FieldName As String) As IDomain
    End Interface
    ''' <summary>Subtypes of a table: codes and names, the default code and the domains per subtype and field.</summary>
    Partial Public Class MemTable
        Implements ISubtypes
        Private mSubtypeField As String = ""
        Friend ReadOnly mSubtypes As New SortedDictionary(Of Integer, String)
        Friend ReadOnly mSubtypeDomains As New Dictionary(Of String, IDomain)(StringComparer.OrdinalIgnoreCase)
        Public Property SubtypeFieldName As String Implements ISubtypes.SubtypeFieldName
            Get
                Return mSubtypeField
            End Get
            Set(ByVal value As String)
                mSubtypeField = If(value, "")
                mWorkspace.WriteDatabaseMeta()
            End Set
        End Property
        Public ReadOnly Property HasSubtype As Boolean Implements ISubtypes.HasSubtype
            Get
                Return mSubtypeField <> ""
            End Get
        End Property
        Public Property DefaultSubtypeCode As Integer Implements ISubtypes.DefaultSubtypeCode
        Public Sub AddSubtype(ByVal SubtypeCode As Integer, ByVal SubtypeName As String) Implements ISubtypes.AddSubtype
            mSubtypes(SubtypeCode) = SubtypeName
            mWorkspace.WriteDatabaseMeta()
        End Sub
        Public ReadOnly Property Subtypes As IEnumSubtype Implements ISubtypes.Subtypes
            Get
                Return New SubtypeEnum(mSubtypes.ToList())
            End Get
        End Property
        ''' <summary>The domain of a field in a subtype; without one set there, the field's own domain.</summary>
        Public Property Domain(ByVal SubtypeCode As Integer, ByVal FieldName As String) As IDomain Implements ISubtypes.Domain
            Get
                Dim d As IDomain = Nothing
                If mSubtypeDomains.TryGetValue(SubtypeCode & "|" & FieldName, d) Then Return d
                Dim i As Integer = mFields.FindField(FieldName)
                Return If(i < 0, Nothing, mFields.Field(i).Domain)
            End Get
            Set(ByVal value As IDomain)
                mSubtypeDomains(SubtypeCode & "|" & FieldName) = value
                mWorkspace.WriteDatabaseMeta()
            End Set
        End Property
    End Class
    Friend Class SubtypeEnum
        Implements IEnumSubtype
        Private ReadOnly mItems As List(Of KeyValuePair(Of Integer, String))
        Private mPos As Integer
        Friend Sub New(ByVal items As List(Of KeyValuePair(Of Integer, String)))
            mItems = items
        End Sub
        Public Function [Next](ByRef SubtypeCode As Integer) As String Implements IEnumSubtype.Next
            If mPos >= mItems.Count Then Return Nothing
            SubtypeCode = mItems(mPos).Key
            mPos += 1
            Return mItems(mPos - 1).Value
        End Function
        Public Sub Reset() Implements IEnumSubtype.Reset
            mPos = 0
        End Sub
    End Class

    Public Interface IWorkspaceDomains2
        Inherits IWorkspaceDomains
    End Interface
    Partial Public Class MemWorkspace
        Implements IWorkspaceDomains2
    End Class

    Partial Public Interface IRelationshipClass
        Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ESRI.ArcGIS.esriSystem.ISet
    End Interface
    ''' <summary>A relationship class held in memory: origin rows join destination rows where the
    ''' origin's key field equals the destination's foreign key field.</summary>
    Public Class MemRelationshipClass
        Implements IRelationshipClass
        Private ReadOnly mOrigin As IObjectClass, mDest As IObjectClass
        Private ReadOnly mOriginKey As String, mDestKey As String
        Private ReadOnly mCard As esriRelCardinality
        Public Sub New(ByVal origin As IObjectClass, ByVal originKey As String, ByVal dest As IObjectClass, ByVal destKey As String, ByVal card As esriRelCardinality)
            mOrigin = origin : mOriginKey = originKey : mDest = dest : mDestKey = destKey : mCard = card
        End Sub
        Public ReadOnly Property OriginClass As IObjectClass Implements IRelationshipClass.OriginClass
            Get
                Return mOrigin
            End Get
        End Property
        Public ReadOnly Property DestinationClass As IObjectClass Implements IRelationshipClass.DestinationClass
            Get
                Return mDest
            End Get
        End Property
        Public ReadOnly Property Cardinality As esriRelCardinality Implements IRelationshipClass.Cardinality
            Get
                Return mCard
            End Get
        End Property
        ''' <summary>The rows of the other class whose key equals the object's key (a null key relates to nothing).</summary>
        Public Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ESRI.ArcGIS.esriSystem.ISet Implements IRelationshipClass.GetObjectsRelatedToObject
            Dim fromOrigin As Boolean = anObject.Table Is mOrigin
            Dim other As ITable = CType(If(fromOrigin, mDest, mOrigin), ITable)
            Dim key As Object = anObject.Value(anObject.Fields.FindField(If(fromOrigin, mOriginKey, mDestKey)))
            Dim result As New ESRI.ArcGIS.esriSystem.Set
            If key Is Nothing OrElse IsDBNull(key) Then Return result
            Dim iOther As Integer = other.FindField(If(fromOrigin, mDestKey, mOriginKey))
            Dim cur As ICursor = other.Search(Nothing, False)
            Dim r As IRow = cur.NextRow()
            While r IsNot Nothing
                If Object.Equals(r.Value(iOther), key) Then result.Add(r)
                r = cur.NextRow()
            End While
            Return result
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Partial Public Class UID
        ''' <summary>Which of a multi-item command's items is meant (1 = the first).</summary>
        Public Property SubType As Integer
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Partial Public Interface IMap
        ReadOnly Property SelectionCount As Integer
    End Interface
    Partial Public Class Map
        ''' <summary>The number of selected features over the map's feature layers.</summary>
        Public ReadOnly Property SelectionCount As Integer Implements IMap.SelectionCount
            Get
                Return Layers.OfType(Of FeatureLayer)().Sum(Function(l) l.SelectedIDs.Count)
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Interface ICommandBar
        Function Add(ByVal uid As ESRI.ArcGIS.esriSystem.UID, Optional ByVal index As Object = Nothing) As ICommandItem
        Function Popup(Optional ByVal X As Integer = 0, Optional ByVal Y As Integer = 0) As ICommandItem
    End Interface
    Partial Public Interface ICommandBars
        Function Create(ByVal Name As String, ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As ICommandBar
    End Interface
    Partial Public Class CommandBars
        ''' <summary>A new bar (a shortcut menu) of commands created by their ProgIDs.</summary>
        Public Function Create(ByVal Name As String, ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As ICommandBar Implements ICommandBars.Create
            Return New CommandBar()
        End Function
    End Class
    ''' <summary>A bar of commands: each added command is the running application's command of the
    ''' loaded class with the UID's ProgID (or full name). Popup shows it as a menu and runs the command chosen.</summary>
    Public Class CommandBar
        Implements ICommandBar
        Public ReadOnly Items As New List(Of ICommandItem)
        Public Function Add(ByVal uid As ESRI.ArcGIS.esriSystem.UID, Optional ByVal index As Object = Nothing) As ICommandItem Implements ICommandBar.Add
            Dim sId As String = CStr(uid.Value)
            Dim t As Type = AppDomain.CurrentDomain.GetAssemblies().SelectMany(Function(a) a.GetTypes()).FirstOrDefault(Function(x) ProgIds.Names(x, sId))
            If t Is Nothing Then Throw New COMException("No command with the ProgID " & sId)
            Dim item As New CommandItem(Application.Current.Command(t))
            Items.Insert(If(TypeOf index Is Integer, Math.Min(CInt(index), Items.Count), Items.Count), item)
            Return item
        End Function
        ''' <summary>The pop-up menu on screen now, Nothing when none is: a caller on the UI thread (a
        ''' timer, as a dialog is driven) can click one of its items while Popup waits.</summary>
        Public Shared ReadOnly Property Shown As System.Windows.Forms.ContextMenuStrip
            Get
                Return mShown
            End Get
        End Property
        Private Shared mShown As System.Windows.Forms.ContextMenuStrip
        Public Function Popup(Optional ByVal X As Integer = 0, Optional ByVal Y As Integer = 0) As ICommandItem Implements ICommandBar.Popup
            Dim menu As New System.Windows.Forms.ContextMenuStrip
            Dim chosen As ICommandItem = Nothing
            For Each it As ICommandItem In Items
                Dim c As ICommandItem = it
                menu.Items.Add(it.Name, Nothing, Sub() chosen = c)
            Next
            ' As in ArcMap, Popup returns once the menu is closed, after the chosen command ran.
            mShown = menu
            Try
                menu.Show(System.Windows.Forms.Cursor.Position)
                While menu.Visible
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                End While
            Finally
                mShown = Nothing
                menu.Dispose()
            End Try
            If chosen IsNot Nothing Then chosen.Execute()
            Return chosen
        End Function
    End Class
    ''' <summary>A command on a bar: Execute clicks it; Command is the command object (a tool for CurrentTool).</summary>
    Public Class CommandItem
        Implements ICommandItem
        Public ReadOnly Command As ESRI.ArcGIS.SystemUI.ICommand
        Public Sub New(ByVal cmd As ESRI.ArcGIS.SystemUI.ICommand)
            Command = cmd
        End Sub
        Public ReadOnly Property Name As String Implements ICommandItem.Name
            Get
                Return Command.Caption
            End Get
        End Property
        Public Sub Execute() Implements ICommandItem.Execute
            Command.OnClick()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Partial Public Class MemFeatureClass
        ''' <summary>A new feature's shape: an empty geometry of the class's type in its spatial reference.</summary>
        Private Function WithEmptyShape(ByVal f As IFeature) As IFeature
            Dim g As ESRI.ArcGIS.Geometry.IGeometry
            Select Case ShapeType
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint : g = New ESRI.ArcGIS.Geometry.Point
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint : g = New ESRI.ArcGIS.Geometry.Multipoint
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline : g = New ESRI.ArcGIS.Geometry.Polyline
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon : g = New ESRI.ArcGIS.Geometry.Polygon
                Case Else : Return f
            End Select
            g.SpatialReference = SpatialReference
            f.Shape = g
            Return f
        End Function
    End Class
End Namespace

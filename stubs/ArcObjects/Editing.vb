' Part of the ArcObjects stand-in (README: stubs): the ArcMap editor (ESRI.ArcGIS.Editor), group
' and layer-file layers and colours as the parts call them.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Editor
    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
        esriStateEditingUnfocused = 2
    End Enum

    Public Interface IEditor
        ReadOnly Property EditState As esriEditState
        ReadOnly Property EditWorkspace As IWorkspace
        Sub StartEditing(ByVal Workspace As IWorkspace)
        Sub StopEditing(ByVal saveChanges As Boolean)
        Sub StartOperation()
        Sub StopOperation(ByVal menuText As String)
        Sub AbortOperation()
    End Interface

    ''' <summary>The edit session of the application: one workspace at a time.</summary>
    <Runtime.InteropServices.ProgId("esriCore.Editor")>
    Public Class Editor
        Implements IEditor, ESRI.ArcGIS.Framework.IExtension
        Private mWorkspace As IWorkspace
        Private mInOperation As Boolean
        Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Framework.IExtension.Name
            Get
                Return "Editor"
            End Get
        End Property
        Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.Framework.IExtension.Startup
        End Sub
        Public Sub Shutdown() Implements ESRI.ArcGIS.Framework.IExtension.Shutdown
        End Sub
        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                ' Only esriStateNotEditing and esriStateEditing come back here; ArcObjects also
                ' reports esriStateEditingUnfocused when the session's workspace is not in the
                ' focused map.
                Return If(mWorkspace Is Nothing, esriEditState.esriStateNotEditing, esriEditState.esriStateEditing)
            End Get
        End Property
        Public ReadOnly Property EditWorkspace As IWorkspace Implements IEditor.EditWorkspace
            Get
                Return mWorkspace
            End Get
        End Property
        Public Sub StartEditing(ByVal Workspace As IWorkspace) Implements IEditor.StartEditing
            If mWorkspace IsNot Nothing Then Throw New Runtime.InteropServices.COMException("An edit session is already open.")
            mWorkspace = Workspace
            If TypeOf Workspace Is MemWorkspace Then CType(Workspace, MemWorkspace).BeginEdits()
        End Sub
        ''' <summary>Ends the session; without saving, the workspace's rows are put back as they were at its start.</summary>
        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            If TypeOf mWorkspace Is MemWorkspace Then CType(mWorkspace, MemWorkspace).EndEdits(saveChanges)
            mWorkspace = Nothing
            mInOperation = False
        End Sub
        Public Sub StartOperation() Implements IEditor.StartOperation
            If mWorkspace Is Nothing Then Throw New Runtime.InteropServices.COMException("No edit session is open.")
            mInOperation = True
        End Sub
        ''' <summary>
        ''' menuText is ignored and nothing is put on an undo stack; in ArcObjects the text names
        ''' the operation for undo and redo.
        ''' </summary>
        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            mInOperation = False
        End Sub
        ''' <summary>
        ''' Only the flag is cleared here, so edits made since StartOperation stay in the workspace;
        ''' in ArcObjects AbortOperation rolls them back.
        ''' </summary>
        Public Sub AbortOperation() Implements IEditor.AbortOperation
            mInOperation = False
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
    End Interface
    Public Interface IGroupLayer
        Inherits ILayer
        Sub Add(ByVal Layer As ILayer)
    End Interface
    Public Class GroupLayer
        Inherits LayerBase
        Implements IGroupLayer, ICompositeLayer
        Private ReadOnly mLayers As New List(Of ILayer)
        Public Sub Add(ByVal Layer As ILayer) Implements IGroupLayer.Add
            mLayers.Add(Layer)
        End Sub
        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return mLayers.Count
            End Get
        End Property
        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return mLayers(Index)
            End Get
        End Property
        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return True
            End Get
        End Property
    End Class
    Public Class GroupLayerClass : Inherits GroupLayer
    End Class
End Namespace

Namespace ESRI.ArcGIS.Display
    Public Interface IColor
        Property RGB As Integer
    End Interface
    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface
    Public Class RgbColor
        Implements IRgbColor
        Private mRed, mGreen, mBlue As Integer
        Public Property Red As Integer Implements IRgbColor.Red
            Get
                Return mRed
            End Get
            Set(ByVal value As Integer)
                mRed = value
            End Set
        End Property
        Public Property Green As Integer Implements IRgbColor.Green
            Get
                Return mGreen
            End Get
            Set(ByVal value As Integer)
                mGreen = value
            End Set
        End Property
        Public Property Blue As Integer Implements IRgbColor.Blue
            Get
                Return mBlue
            End Get
            Set(ByVal value As Integer)
                mBlue = value
            End Set
        End Property
        ''' <summary>Red in the low byte, then green, then blue, as in a Windows COLORREF.</summary>
        Public Property RGB As Integer Implements IColor.RGB
            Get
                Return mRed Or (mGreen << 8) Or (mBlue << 16)
            End Get
            Set(ByVal value As Integer)
                mRed = value And &HFF : mGreen = (value >> 8) And &HFF : mBlue = (value >> 16) And &HFF
            End Set
        End Property
    End Class
    Public Class RgbColorClass : Inherits RgbColor
    End Class
End Namespace

Namespace ESRI.ArcGIS.Catalog
    Public Interface IGxLayer
        Property Layer As ILayer
    End Interface
End Namespace

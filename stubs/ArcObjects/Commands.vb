' Part of the ArcObjects stand-in (README: stubs): the command interfaces of the host
' (ESRI.ArcGIS.SystemUI), the base classes commands and tools inherit
' (ESRI.ArcGIS.Utility.BaseClasses, ESRI.ArcGIS.ADF.BaseClasses), and the component category
' registry (CATIDs) that a class's ComRegisterFunction writes to and the host reads.
Imports System.Drawing
Imports System.Windows.Forms

Namespace ESRI.ArcGIS.SystemUI
    Public Enum esriCmdBarType
        esriCmdBarTypeToolbar = 0
        esriCmdBarTypeMenu = 1
        esriCmdBarTypeShortcutMenu = 2
    End Enum

    Public Interface ICompletionNotify
        Sub SetComplete()
    End Interface

    Public Interface ICommand
        ReadOnly Property Caption As String
        ReadOnly Property Category As String
        ReadOnly Property Name As String
        ReadOnly Property Message As String
        ReadOnly Property Tooltip As String
        ReadOnly Property Enabled As Boolean
        ReadOnly Property Checked As Boolean
        Sub OnCreate(ByVal hook As Object)
        Sub OnClick()
    End Interface

    Public Interface ITool
        Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean
        Function Deactivate() As Boolean
    End Interface

    Public Interface IToolControl
        ReadOnly Property hWnd As Integer
        Function OnDrop(ByVal barType As esriCmdBarType) As Boolean
        Sub OnFocus(ByVal complete As ICompletionNotify)
    End Interface

    Public Interface IItemDef
        Property ID As String
        Property Group As Boolean
        Property SubType As Integer
    End Interface

    ''' <summary>One item of a bar as its definition gives it.</summary>
    Public Class ItemDef
        Implements IItemDef
        Public Property ID As String = "" Implements IItemDef.ID
        Public Property Group As Boolean Implements IItemDef.Group
        Public Property SubType As Integer Implements IItemDef.SubType
    End Class

    Public Interface IToolBarDef
        ReadOnly Property ItemCount As Integer
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
        ReadOnly Property Name As String
        ReadOnly Property Caption As String
    End Interface

    Public Interface IMenuDef
        ReadOnly Property ItemCount As Integer
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
        ReadOnly Property Name As String
        ReadOnly Property Caption As String
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Utility.BaseClasses
    ''' <summary>A command: what the host shows of it comes from the protected fields its OnCreate sets.</summary>
    Public MustInherit Class BaseCommand
        Implements ESRI.ArcGIS.SystemUI.ICommand
        Protected m_caption As String = ""
        Protected m_category As String = ""
        Protected m_message As String = ""
        Protected m_toolTip As String = ""
        Protected m_name As String = ""
        Protected m_helpFile As String = ""
        Protected m_helpID As Integer
        Protected m_bitmap As Bitmap
        Protected m_enabled As Boolean = True
        Protected m_checked As Boolean

        Public Overridable ReadOnly Property Caption As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property
        Public Overridable ReadOnly Property Category As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
            Get
                Return m_category
            End Get
        End Property
        Public Overridable ReadOnly Property Name As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
            Get
                Return m_name
            End Get
        End Property
        Public Overridable ReadOnly Property Message As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
            Get
                Return m_message
            End Get
        End Property
        Public Overridable ReadOnly Property Tooltip As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property
        Public Overridable ReadOnly Property Enabled As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property
        Public Overridable ReadOnly Property Checked As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property
        Public Overridable ReadOnly Property HelpFile As String
            Get
                Return m_helpFile
            End Get
        End Property
        Public Overridable ReadOnly Property HelpContextID As Integer
            Get
                Return m_helpID
            End Get
        End Property
        ''' <summary>The command's picture, as the host shows it on its button.</summary>
        Public ReadOnly Property Image As Image
            Get
                Return m_bitmap
            End Get
        End Property
        Public MustOverride Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Public MustOverride Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
    End Class

    ''' <summary>A tool: a command that, once clicked, gets the map's mouse events.</summary>
    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Implements ESRI.ArcGIS.SystemUI.ITool
        Protected m_cursor As Cursor
        Public ReadOnly Property Cursor As Cursor
            Get
                Return m_cursor
            End Get
        End Property
        Public Overrides Sub OnClick()
        End Sub
        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseDown
        End Sub
        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseMove
        End Sub
        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseUp
        End Sub
        Public Overridable Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.OnContextMenu
            Return False
        End Function
        Public Overridable Function Deactivate() As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.Deactivate
            Return True
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF.BaseClasses
    Public MustInherit Class BaseTool
        Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseTool
    End Class
End Namespace

Namespace ESRI.ArcGIS.Utility.CATIDs
    ''' <summary>
    ''' A component category: the classes registered in it, by the CLSID at the end of the registry
    ''' key that registration hands to a class's ComRegisterFunction.
    ''' </summary>
    Public MustInherit Class ComponentCategory
        Private Shared ReadOnly Members As New Dictionary(Of String, List(Of Guid))
        ''' <summary>
        ''' Membership lives only in this shared dictionary for the life of the process, unlike
        ''' ArcObjects, where registering writes the category under the class's key in the Windows
        ''' registry so the host finds it on later runs.
        ''' </summary>
        Protected Shared Sub Add(ByVal sCategory As String, ByVal regKey As String)
            SyncLock Members
                If Not Members.ContainsKey(sCategory) Then Members(sCategory) = New List(Of Guid)
                Dim id As Guid = ClassIdOf(regKey)
                If Not Members(sCategory).Contains(id) Then Members(sCategory).Add(id)
            End SyncLock
        End Sub
        Protected Shared Sub Remove(ByVal sCategory As String, ByVal regKey As String)
            SyncLock Members
                If Members.ContainsKey(sCategory) Then Members(sCategory).Remove(ClassIdOf(regKey))
            End SyncLock
        End Sub
        Private Shared Function ClassIdOf(ByVal regKey As String) As Guid
            Return New Guid(regKey.Substring(regKey.LastIndexOf("\"c) + 1).Trim("{"c, "}"c))
        End Function
        ''' <summary>The CLSIDs registered in a category, in the order registered.</summary>
        Public Shared Function Registered(ByVal sCategory As String) As List(Of Guid)
            SyncLock Members
                Return If(Members.ContainsKey(sCategory), New List(Of Guid)(Members(sCategory)), New List(Of Guid))
            End SyncLock
        End Function
    End Class

    ''' <summary>ArcMap's commands category.</summary>
    Public Class MxCommands
        Inherits ComponentCategory
        Public Shared Sub Register(ByVal regKey As String)
            Add("MxCommands", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            Remove("MxCommands", regKey)
        End Sub
    End Class

    ''' <summary>ArcMap's toolbars and menus category.</summary>
    Public Class MxCommandBars
        Inherits ComponentCategory
        Public Shared Sub Register(ByVal regKey As String)
            Add("MxCommandBars", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            Remove("MxCommandBars", regKey)
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs
    Public Class MxCommands
        Inherits ESRI.ArcGIS.Utility.CATIDs.MxCommands
    End Class
    Public Class MxCommandBars
        Inherits ESRI.ArcGIS.Utility.CATIDs.MxCommandBars
    End Class
End Namespace

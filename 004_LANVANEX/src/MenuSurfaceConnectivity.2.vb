' Defines an ArcGIS menu of six connectivity commands, each referred to by programmatic ID; the
' toolbar in LANVANEXTools shows this menu as its single item. Registration adds the class to the
' MxCommandBars category and also creates a per-user ArcCatalog PremierToolbars subkey named after
' the last segment of the class key. Unregistration removes both. The host reads ItemCount and
' calls GetItemInfo for positions 0 to 5.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None), _
ComClass("AA965CC7-E1C2-44A0-AEE1-D59D4B334168", _
         "307A22ED-E45B-4205-99B3-075ACE33EBE0", _
         "C1BA50F4-A83A-4294-BBF1-B8464C167DC3"), _
Guid("AA965CC7-E1C2-44A0-AEE1-D59D4B334168")> _
Public Class MenuSurfaceConnectivity
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "Component Category Registration"


    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        ' Keeps the text after the final backslash; for example, a key ending in
        ' \CLSID\{AA965CC7-E1C2-44A0-AEE1-D59D4B334168} yields just the braced GUID. A key with no
        ' backslash gives -1 + 1 = 0, so the whole string is kept.
        Dim sApMgrName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)

        Dim sRegSubKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim rk As RegistryKey
        ' The key is opened writable; if the settings key is absent under HKEY_CURRENT_USER, the
        ' subkey step is skipped and registration still completes.
        rk = Registry.CurrentUser.OpenSubKey(sRegSubKey, True)
        If Not rk Is Nothing Then
            ' CreateSubKey opens the subkey if it already exists, so registering twice does not
            ' fail; the empty Using block only disposes the returned handle.
            Using sk As RegistryKey = rk.CreateSubKey(sApMgrName)
            End Using
            rk.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

        Dim sApMgrName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)

        Dim sRegSubKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        Dim rk As RegistryKey
        rk = Registry.CurrentUser.OpenSubKey(sRegSubKey, True)
        If Not rk Is Nothing Then
            ' Passing False means no exception is raised when the subkey was never created, for
            ' example when the settings key was missing at registration.
            rk.DeleteSubKey(sApMgrName, False)
            rk.Close()
        End If
    End Sub


#End Region

    Public ReadOnly Property Caption() As String Implements _
                            ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Connectivity"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, _
                           ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
                           ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo

        ' Group = True makes that item start a new group, so the menu splits before items 1 and 3.
        ' Positions outside 0 to 5 leave itemDef unset, and ItemCount must equal the highest case
        ' plus one.
        Select Case pos
            Case 0 : itemDef.ID = "LANVANEX.DataManagement" : itemDef.Group = False
            Case 1 : itemDef.ID = "LANVANEX.HydraulicElementID" : itemDef.Group = True
            Case 2 : itemDef.ID = "LANVANEX.SnapJunctions" : itemDef.Group = False
            Case 3 : itemDef.ID = "LANVANEX.ConnectHydroJunctions" : itemDef.Group = True
            Case 4 : itemDef.ID = "LANVANEX.CatJunctionConnectivity" : itemDef.Group = False
            Case 5 : itemDef.ID = "LANVANEX.EdgeJunctionConnectivity" : itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements _
                            ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 6
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements _
                            ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Connectivity"
        End Get
    End Property
End Class

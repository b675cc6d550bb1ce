Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Framework
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices

<ComClass("AA965CC7-E1C2-44A0-AEE1-D59D4B334168", "307A22ED-E45B-4205-99B3-075ACE33EBE0", "C1BA50F4-A83A-4294-BBF1-B8464C167DC3")> _
Public Class MenuSurfaceConnectivity
    Implements IMenuDef

#Region "Component Category Registration"
    ' This is called whenever the class is registered as a COM component object.
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Registers the class in the ArcMap command bars category so the menu can be found there.
        MxCommandBars.Register(regKey)

        ' Also, add to Premier toolbar list. Not required for minimum, but otherwise this menu will not show up in Premier's Customize window.
        Dim pInstalledName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim pPremierKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' If this ArcCatalog settings key does not exist for the current user, nothing is written.
        Dim pKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey(pPremierKey, True)
        If Not pKey Is Nothing Then
            Using sk As RegistryKey = pKey.CreateSubKey(pInstalledName)
            End Using
            pKey.Close()
        End If
    End Sub

    ' This is called whenever the class is unregistered as a COM component object.
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        ' Remove from Premier toolbar list to keep the registry tidy.
        Dim pInstalledName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim pPremierKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim pKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey(pPremierKey, True)
        If Not pKey Is Nothing Then
            pKey.DeleteSubKey(pInstalledName, False)
            pKey.Close()
        End If
    End Sub
#End Region


    '<summary>Gets the menu caption.</summary>
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Connectivity"
        End Get
    End Property

    '<summary>Gets the menu itemDef given the position.</summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Positions 0 to 5 must agree with ItemCount. Any other position leaves itemDef unchanged.
        ' Each ID must match the ProgID under which that command is registered. Group = True
        ' starts a new group at that item.
        Select Case pos
            Case 0
                itemDef.ID = "LANVANEX.DataManagement"
                itemDef.Group = False
            Case 1
                itemDef.ID = "LANVANEX.HydraulicElementID"
                itemDef.Group = True
            Case 2
                itemDef.ID = "LANVANEX.SnapJunctions"
                itemDef.Group = False
            Case 3 'This is the start of the Menu-Connect Junctions
                itemDef.ID = "LANVANEX.ConnectHydroJunctions"
                itemDef.Group = True
            Case 4
                itemDef.ID = "LANVANEX.CatJunctionConnectivity"
                itemDef.Group = False
            Case 5
                itemDef.ID = "LANVANEX.EdgeJunctionConnectivity"
                itemDef.Group = False
        End Select
    End Sub

    '<summary>Gets the number of menu itemDefs.</summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must equal the number of Case branches in GetItemInfo.
            Return 6
        End Get
    End Property

    '<summary>Gets the menu name.</summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Connectivity"
        End Get
    End Property

End Class

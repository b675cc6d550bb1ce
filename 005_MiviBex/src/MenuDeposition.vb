''' <summary>
''' Defines the four-item "Data Preparation" menu for the ArcGIS command bar framework. Reg files it
''' under MxCommandBars and, when the current user's ArcCatalog PremierToolbars key exists, adds a
''' subkey named after the class's registry key; Unreg undoes both. The host bounds its GetItemInfo
''' calls with ItemCount and receives each slot's command ID and separator flag.
''' </summary>
<ComClass("896FE07A-D232-4927-9124-C6DA8BE2CECF", "86DDAB10-6674-433D-BEFF-D5CDA9609FAE", "50813B33-CE95-4EFC-BB49-0F9E077E95CF")> _
Public Class MenuDeposition
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register and create the bar category
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        'add premier toolbar properties
        Const PREMIER_TOOLBAR_PATH As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Keeps the text after the last backslash, so a regKey ending in "\CLSID\{guid}" gives
        ' "{guid}"; with no backslash, LastIndexOf returns -1 and the whole string is kept.
        Dim subKeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim registryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(PREMIER_TOOLBAR_PATH, True)
        ' OpenSubKey returns Nothing when the path is absent, and then the premier entry is
        ' skipped while the category registration stands.
        If Not registryKey Is Nothing Then
            registryKey.CreateSubKey(subKeyName).Close()
            registryKey.Close()
        End If
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister the bar category
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

        'delete from premier toolbar
        Const PREMIER_TOOLBAR_PATH As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Uses the same name derivation as Reg, so this deletes the subkey Reg created.
        Dim subKeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim registryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(PREMIER_TOOLBAR_PATH, True)
        If Not registryKey Is Nothing Then
            ' An absent subkey is ignored, so unregistering a second time still completes
            ' here.
            registryKey.DeleteSubKey(subKeyName, False)
            registryKey.Close()
        End If

    End Sub

#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Data Preparation"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "MiviBex.DataManagement"
                itemDef.Group = False

            Case 1
                itemDef.ID = "MiviBex.PreprocessDeposition"
                ' Group True draws a separator above this item, giving the groups DataManagement,
                ' then PreprocessDeposition with StudyAreaIntersect, then GroupUngroup.
                itemDef.Group = True
            Case 2
                itemDef.ID = "MiviBex.StudyAreaIntersect"
                itemDef.Group = False
            Case 3
                itemDef.ID = "MiviBex.GroupUngroup"
                itemDef.Group = True
        End Select

    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must match the four cases in GetItemInfo.
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Data Preparation"
        End Get
    End Property

End Class

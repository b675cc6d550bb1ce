' Defines the Impact Analysis menu of four commands. Reg and Unreg run when the assembly is
' registered or unregistered for COM. They add or remove the class in the MxCommandBars category,
' and they create or delete a subkey under PremierToolbars in the current user's ArcCatalog
' settings, named after the class's registry key. Both methods must build the same settings path
' and derive the same subkey name, or Unreg leaves behind the key that Reg created. GetItemInfo
' and ItemCount then describe the menu items by position.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.CATIDs
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("3c407b84-3d01-4f3c-9dbc-2da1da60343e", "8e1fd6c8-dd45-4d0f-b9e3-029d6504e587", "eebd2f83-aef9-40db-bf66-f02a368abc2e")> _
Public Class MenuImpactAnalysis
    Implements IMenuDef

    ' Register the CommandBar with the ArcGIS Framework:
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)

        'Get the toolbars setting key from ArcCatalogue
        Const catmenus_name As String = "PremierToolbars"
        Const software_name As String = "ESRI"
        Const application_name As String = "ArcCatalog"
        Const settings_name As String = "Settings"
        Const catsettings_name As String = _
           "Software\" & software_name & "\" & application_name & "\" & _
           settings_name & "\" & catmenus_name & "\"

        'Get the key for toolbars settings
        Dim topkey As RegistryKey
        ' Opened writable so that a subkey can be created; if the ArcCatalog settings path is
        ' absent, OpenSubKey returns Nothing and no key is created.
        topkey = Registry.CurrentUser.OpenSubKey(catsettings_name, _
                                                 True)

        If Not topkey Is Nothing Then
            Dim new_key As RegistryKey
            Dim keyName As String
            ' Keeps the text after the last backslash, e.g. a regKey ending in \CLSID\{guid} gives
            ' {guid}; with no backslash, LastIndexOf returns -1 and the whole string is kept.
            keyName = regKey.Substring(regKey.LastIndexOf("\") + 1)

            'Create a key with the toolbar name
            new_key = topkey.CreateSubKey(keyName)
            ' Both registry handles are closed once the subkey exists; CreateSubKey opens an
            ' existing subkey instead of failing, so registering twice does not throw.
            new_key.Close()
            topkey.Close()
        End If
    End Sub

    ' Unregister the CommandBar with the ArcGIS Framework:
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        'Get the toolbars setting key from ArcCatalogue
        Const catmenus_name As String = "PremierToolbars"
        Const software_name As String = "ESRI"
        Const application_name As String = "ArcCatalog"
        Const settings_name As String = "Settings"
        Const catsettings_name As String = _
           "Software\" & software_name & "\" & application_name & "\" & _
           settings_name & "\" & catmenus_name & "\"

        'Get the key for toolbars settings
        Dim topkey As RegistryKey
        ' Same path as in Reg; writable access is needed for the delete.
        topkey = Registry.CurrentUser.OpenSubKey(catsettings_name, True)

        If Not topkey Is Nothing Then
            Dim keyName As String
            ' This must give the same name Reg created. An absent subkey is ignored.
            keyName = regKey.Substring(regKey.LastIndexOf("\") + 1)

            'Remove the key with the toolbar name
            topkey.DeleteSubKey(keyName, False)
            topkey.Close()
        End If
    End Sub

    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Caption = "Impact Analysis"
        End Get
    End Property

    ''' <summary>
    ''' Group True makes an item begin a new group, so positions 0 and 1 each start one, while 2 and
    ''' 3 follow position 1; positions outside 0 to 3 leave itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ImpactAnalysis.DataManagement"
                itemDef.Group = True
            Case 1
                itemDef.ID = "ImpactAnalysis.ComputePointParameter"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ImpactAnalysis.ComputeWshdParameter"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ImpactAnalysis.GenerateImpactTrace"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            ' Must match the four Cases in GetItemInfo.
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Name = "ImpactAnalysis"
        End Get
    End Property
End Class

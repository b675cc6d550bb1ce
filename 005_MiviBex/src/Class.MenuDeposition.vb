' Defines the "Data Preparation" menu, which lists four commands in a fixed order. The framework
' reads ItemCount and then asks GetItemInfo for each position. Besides joining the ArcMap command
' bars category, Reg creates a key for the class under the current user's ArcCatalog
' PremierToolbars settings, and Unreg deletes that key. Both methods derive the key name from the
' same part of regKey, so they act on the same key.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.SystemUI


''' <summary>
''' Menu definition, shown first on the toolbar under the ID "MiviBex.MenuDeposition".
''' </summary>
<ComClass("896FE07A-D232-4927-9124-C6DA8BE2CECF", "86DDAB10-6674-433D-BEFF-D5CDA9609FAE", "50813B33-CE95-4EFC-BB49-0F9E077E95CF")> _
Public Class MenuDeposition
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        MxCommandBars.Register(regKey)
        ' Takes the text after the last backslash. For example, "A\B\C" gives "C". If there is no
        ' backslash, LastIndexOf returns -1, so the start index is 0 and the whole string is used.
        Dim keyName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKeyName = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim subKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKeyName, True)
        ' If the PremierToolbars key does not exist for this user, nothing is written there and
        ' only the command-bar registration takes effect.
        If (subKey IsNot Nothing) Then
            ' CreateSubKey opens the key if it already exists, so registering twice creates no
            ' duplicate. The returned handle is closed straight away.
            subKey.CreateSubKey(keyName).Close()
            subKey.Close()
        End If

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        ' Uses the same name derivation as Reg so that the key Reg created is the one removed.
        Dim keyName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKeyName = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim subKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKeyName, True)
        If (subKey IsNot Nothing) Then
            ' Reg may not have created this subkey. A missing subkey is ignored.
            subKey.DeleteSubKey(keyName, False)
            ' Releases the writable handle opened above.
            subKey.Close()
        End If

    End Sub

#End Region

#Region "Overridden Class Methods"
    Public ReadOnly Property Caption() As String Implements _
    ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Data Preparation"
        End Get
    End Property
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
    ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo

        ' Positions 0 to 3 match ItemCount. Group True on positions 1 and 3 starts a new group,
        ' shown as a separator before those items.
        Select Case pos
            Case 0
                itemDef.ID = "MiviBex.DataManagement"
                itemDef.Group = False
            Case 1
                itemDef.ID = "MiviBex.PreprocessDeposition"
                itemDef.Group = True
            Case 2
                itemDef.ID = "MiviBex.StudyAreaIntersect"
                itemDef.Group = False
            Case 3
                itemDef.ID = "MiviBex.GroupUngroup"
                itemDef.Group = True
        End Select

    End Sub
    Public ReadOnly Property ItemCount() As Integer Implements _
    ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must equal the number of cases handled in GetItemInfo.
            ItemCount = 4
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements _
    ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Data Preparation"
        End Get
    End Property

#End Region

End Class

' Defines an ArcGIS toolbar as a COM class: ArcMap reads ItemCount, then calls GetItemInfo once
' per position to get each command's ProgID. Reg and Unreg add or remove the class in the
' MxCommandBars component category when the assembly is registered with COM.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.CATIDs

''' <summary>
''' The three GUIDs are the COM class, interface and event IDs, so changing them registers a
''' different component.
''' </summary>
<ComClass("39ABE269-B82B-439F-A8F6-E8FEF455C6F9", "3B7F8E04-66C0-4013-837C-C4DBB2F393E8", "0D443861-44C6-4036-9B9A-A8598EDA5AA3")> Public Class LANVANEXTools
    Implements IToolBarDef

    <Runtime.InteropServices.ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
    End Sub
    <Runtime.InteropServices.ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' COM needs a public parameterless constructor to create the toolbar.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IToolBarDef.GetItemInfo
        ' Positions outside 0 to 4 leave itemDef unchanged, and Group False puts no separator
        ' before the item.
        Select Case pos
            Case 0
                itemDef.ID = "LANVANEX.MenuSurfaceConnectivity"
                itemDef.Group = False
            Case 1
                itemDef.ID = "LANVANEX.HEPList"
                itemDef.Group = False
            Case 2
                itemDef.ID = "LANVANEX.CreateHEP"
                itemDef.Group = False
            Case 3
                itemDef.ID = "LANVANEX.CreateHEPBridge"
                itemDef.Group = False
            Case 4
                itemDef.ID = "LANVANEX.Help"
                itemDef.Group = False
        End Select

    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ' Must equal the number of cases in GetItemInfo.
            Return 5
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            Return "LANVANEX - Connectivity Tools" '  toolbar name
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            Return "LANVANEX - Connectivity Tools"
        End Get
    End Property
End Class

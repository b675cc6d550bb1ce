' Defines an ArcGIS toolbar, registered through COM, whose only entry is the connectivity menu,
' which it refers to by programmatic ID. On COM registration the class is added to the
' MxCommandBars component category, and on unregistration it is removed. The host reads ItemCount,
' Name and Caption, then calls GetItemInfo for each position from 0 to ItemCount minus 1 to build
' the toolbar.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

<ComClass("39ABE269-B82B-439F-A8F6-E8FEF455C6F9", _
          "3B7F8E04-66C0-4013-837C-C4DBB2F393E8", _
          "0D443861-44C6-4036-9B9A-A8598EDA5AA3"), _
Guid("39ABE269-B82B-439F-A8F6-E8FEF455C6F9"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class LANVANEXTools
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef

#Region "Component Category Registration"


    ''' <summary>
    ''' Runs during COM registration with the class's registry key; membership in the command bars
    ''' category is what makes the host offer this class as a toolbar.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

    End Sub


#End Region


    Public Sub GetItemInfo(ByVal pos As Integer, _
                           ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
                            ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo

        ' Any position other than 0 leaves itemDef untouched, so ItemCount must stay in step with
        ' the cases listed here.
        Select Case pos
            Case 0 : itemDef.ID = "LANVANEX.MenuSurfaceConnectivity" : itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements _
                            ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ItemCount = 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements _
                            ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Name = "LANVANEX - Connectivity Tools"
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements _
                            ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Caption = "LANVANEX - Connectivity Tools"
        End Get
    End Property
End Class

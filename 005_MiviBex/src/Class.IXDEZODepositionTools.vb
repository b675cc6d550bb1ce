' Defines a COM-registered ArcGIS toolbar, captioned "IXDEZO Aggregator", that holds five items.
' The framework reads ItemCount and then calls GetItemInfo once per position from 0 upward. Each
' call fills the supplied item definition with the ID of a command or menu. Reg and Unreg add the
' class to the ArcMap command bars category and remove it again.
Imports ESRI.ArcGIS.Utility.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports VB = Microsoft.VisualBasic

<ComClass("CB48B7DB-776C-412C-9C19-2D4F0533987D", "84C9F716-9463-417A-830D-7A0E750D21E7", "ACEDE0AC-A408-4328-A7B6-E836C7369AB1")> _
Public Class IXDEZODepositionTools
    Implements IToolBarDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' MxCommandBars.Register places the class in the ArcMap command bars component category,
        ' which makes ArcMap list it as a toolbar.
        MxCommandBars.Register(regKey)
        'Add any COM registration code after the call to MxCommandBars onto the class

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        'Put any COM unregistration code after the call to MxCommandBars onto the class
    End Sub

#End Region

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
    ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo

        ' Positions 0 to 4 match ItemCount. For any other position, itemDef is left as it was
        ' passed in. Group False means no separator is drawn before any item.
        Select Case pos
            Case 0
                itemDef.ID = "MiviBex.MenuDeposition"
                itemDef.Group = False
            Case 1
                itemDef.ID = "MiviBex.GenerateDepositionChart"
                itemDef.Group = False
            Case 2
                itemDef.ID = "MiviBex.DBSetup"
                itemDef.Group = False
            Case 3
                itemDef.ID = "MiviBex.ClearDisplay"
                itemDef.Group = False
            Case 4
                itemDef.ID = "MiviBex.Help"
                itemDef.Group = False
        End Select

    End Sub
    Public ReadOnly Property ItemCount() As Integer Implements _
    ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Must equal the number of cases handled in GetItemInfo.
            ItemCount = 5
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements _
    ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Name = "IXDEZO Aggregator"
        End Get
    End Property
    Public ReadOnly Property Caption() As String Implements _
    ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Caption = "IXDEZO Aggregator"
        End Get
    End Property
End Class

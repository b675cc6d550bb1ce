''' <summary>
''' Defines a six-slot toolbar captioned "IXDEZO Aggregator" for the ArcGIS command bar framework.
''' COM registration runs Reg, which files the class under the MxCommandBars category so the host
''' can list it, and Unreg removes that entry again. The host reads ItemCount, then calls
''' GetItemInfo once per position to learn which command ID fills that slot.
''' </summary>
<ComClass("CB48B7DB-776C-412C-9C19-2D4F0533987D", "84C9F716-9463-417A-830D-7A0E750D21E7", "ACEDE0AC-A408-4328-A7B6-E836C7369AB1")> Public Class IXDEZODepositionTools
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register and create the bar category
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the bar category
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

    End Sub

#End Region

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo

        ' Positions 0 through 5 each get a command ID, and any other position leaves itemDef
        ' untouched, so ItemCount must stay in step with these cases.
        Select Case pos
            Case 0
                itemDef.ID = "MiviBex.MenuDeposition"
                ' Group is False on all six items, so no separator divides the toolbar.
                itemDef.Group = False
            Case 1
                itemDef.ID = "MiviBex.GenerateDepositionChart"
                itemDef.Group = False
            Case 2
                itemDef.ID = "MiviBex.BatchDeposition"
                itemDef.Group = False
            Case 3
                itemDef.ID = "MiviBex.DBSetup"
                itemDef.Group = False
            Case 4
                itemDef.ID = "MiviBex.ClearDisplay"
                itemDef.Group = False
            Case 5
                itemDef.ID = "MiviBex.Help"
                itemDef.Group = False
        End Select
    End Sub
    ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Tells the host to ask GetItemInfo for positions 0 to 5.
            ItemCount = 6
        End Get
    End Property
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Name = "IXDEZO Aggregator"
        End Get
    End Property
    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Caption = "IXDEZO Aggregator"
        End Get
    End Property
End Class

' Defines the Impact Analysis Tools toolbar for the ArcGIS framework. The COM registration hooks
' add the class to, or remove it from, the MxCommandBars category so that the framework can find
' it. The framework then reads ItemCount and calls GetItemInfo once per position, which maps each
' position to a command ID. Position 0 names the MenuImpactAnalysis menu class defined in this
' document, and the other positions name separate commands.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The class, interface and event GUIDs fix the COM identity; changing them registers a different
''' class and leaves existing registrations pointing at the old one.
''' </summary>
<ComClass("a8acbf63-df19-45de-96e5-89688e35ce01", "e45ed08b-1734-4e62-9884-f4d42b0ef9fb", "d7377483-aca2-432c-9f01-302bec65a65e")> _
Public Class ImpactTools
    Implements IToolBarDef

    ' Register the CommandBar with the ArcGIS Framework:
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
    End Sub

    ' Unregister the CommandBar with the ArcGIS Framework:
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Positions outside 0 to 5 match no Case, so itemDef is left as received; every listed item
    ''' sets Group to False, so no item starts a new group.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo

        Select Case pos
            Case 0
                itemDef.ID = "ImpactAnalysis.MenuImpactAnalysis"
                itemDef.Group = False
            Case 1 ' Impact Delineation
                itemDef.ID = "ImpactAnalysis.ImpactDelineation"
                itemDef.Group = False
            Case 2 ' Impact Trace
                itemDef.ID = "ImpactAnalysis.ImpactTrace"
                itemDef.Group = False
            Case 3 ' Generate Impact Analysis Report
                itemDef.ID = "ImpactAnalysis.GenerateReport"
                itemDef.Group = False
            Case 4 ' Export GI data to geodatabase
                itemDef.ID = "ImpactAnalysis.ExportData"
                itemDef.Group = False
            Case 5 'Impact Analysis Help menu
                itemDef.ID = "ImpactAnalysis.Help"
                itemDef.Group = False
        End Select

    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Must equal the number of Cases in GetItemInfo, which covers positions 0 to 5.
            ItemCount = 6
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Name = "Impact Analysis Tools"
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Caption = "Impact Analysis Tools"
        End Get
    End Property

End Class

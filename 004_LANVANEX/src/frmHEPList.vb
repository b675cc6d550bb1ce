' Windows form whose combo box lists the HEP types read from the tool configuration XML and, on
' each selection, makes the matching creation command the current ArcMap tool. HEPList creates the
' form, keeps it in the shared ApConfigLANVANEX.FRM_HELPLIST, calls init to fill the list and
' hands the combo box to the toolbar. It also passes in the completion callback, which the
' selection handler signals after switching tools.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Math
Imports System.Windows
Imports System.Windows.Forms.ComboBox
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display

Imports ApplicationMaker
Imports ESRI.APWR.ApHydro.Common


Public Class frmHEPList

    Private m_ApConfigLANVANEX As LANVANEX.ApConfigLANVANEX
    Private progMgr As ApFramework9.ApProgWorkMgr
    Private bIsLoading As Boolean
    Private apFields As ApFramework9.ApFields
    Private apField As ApFramework9.ApField
    Private iStart As Integer

    'Variables for handling events
    Private m_doc As IMxDocument
    Private mxDoc_OpenDocumentEvt As IDocumentEvents_OpenDocumentEventHandler
    Private mxDoc_ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler
    ''' <summary>
    ''' Completion callback handed in by HEPList.OnFocus; stays Nothing until the toolbar control
    ''' has received focus.
    ''' </summary>
    Public pComplete As ESRI.ArcGIS.SystemUI.ICompletionNotify

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub LayerRolesForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Fills cboHEP with the Name attribute of each child of the HEPDataEntry/HEPTypes parameter
    ''' node in ArcHydroTools.xml. Returns True on success; on any error the message is shown,
    ''' the list may be partly filled or empty, and False is returned.
    ''' </summary>
    Public Function init(ByVal ApConfigLANVANEXIn As Object) As Boolean

        Dim apProgMgru As ApFramework9.ApProgWorkMgr = Nothing
        Try

            iStart = 0
            ' Marks the fill as in progress; the Finally block clears it whether or not loading
            ' succeeds.
            bIsLoading = True
            m_ApConfigLANVANEX = ApConfigLANVANEXIn
            progMgr = ApConfig.apProgMgr
            m_doc = progMgr.pMxDoc

            RerouteEvents()
            cboHEP.Items.Clear()

            apProgMgru = New ApFramework9.ApProgWorkMgrClass

            apProgMgru.LoadXml(ApConfig.appPath + "ArcHydroTools.xml")
            Dim pArcHydroToolbarParamNode As MSXML2.IXMLDOMNode
            ' If the HEPDataEntry/HEPTypes node is missing, the returned node is Nothing and the
            ' loop below throws, so init returns False with an empty list.
            pArcHydroToolbarParamNode = apProgMgru.GetFunctionParamNode(ApConfig.configNodeName, "HEPDataEntry", _
                                            "HEPTypes")

            Dim pType As MSXML2.IXMLDOMNode
            Dim lNum As Integer
            For lNum = 0 To pArcHydroToolbarParamNode.childNodes.length - 1
                pType = pArcHydroToolbarParamNode.childNodes.item(lNum)
                cboHEP.Items.Add(pType.attributes.getNamedItem("Name").text)
            Next lNum

            ' Setting the index raises SelectedIndexChanged, so loading also switches ArcMap to
            ' the tool for the first type; with no types this line throws and init returns False.
            cboHEP.SelectedIndex = 0

            ReleaseComObject(apProgMgru)
            ' Cleared after release so the Finally block does not release the same object a second
            ' time.
            apProgMgru = Nothing
            init = True

        Catch ex As Exception
            init = False
            MsgBox(Me.GetType.ToString & ", " & ex.ToString)

        Finally
            If Not apProgMgru Is Nothing Then
                ReleaseComObject(apProgMgru)
                apProgMgru = Nothing
            End If
            bIsLoading = False
        End Try
    End Function

    Private Function validateChange() As Boolean
        validateChange = True

        'Do not handle events related to loading cbo's
        If bIsLoading = False Then
            If Not apFields Is Nothing Then
            End If

        Else
            validateChange = True
        End If 'validate event handler open
    End Function

    Private Sub handleEvents()
    End Sub

    Private Sub cboHEP_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboHEP.SelectedIndexChanged
        Try
            Dim barManager As ESRI.ArcGIS.Framework.ICommandBars
            barManager = ApConfig.pApp.Document.CommandBars
            Dim barItems(1) As ESRI.ArcGIS.Framework.ICommandItem
            Dim menuBar As ESRI.ArcGIS.Framework.ICommandBar
            ' A shortcut menu named HEP is created on each selection only to turn a ProgID into an
            ' ICommandItem that can become the current tool.
            menuBar = barManager.Create("HEP", ESRI.ArcGIS.SystemUI.esriCmdBarType.esriCmdBarTypeShortcutMenu)
            Dim UID As New ESRI.ArcGIS.esriSystem.UIDClass()
            ' The choice reads the shared form's text, the same instance as Me once HEPList has
            ' stored it; any type name beginning with BRIDGE, matched case-sensitively, selects
            ' CreateHEPBridge and every other name selects CreateHEP.
            If LANVANEX.ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text.StartsWith("BRIDGE") = True Then
                UID.Value = "LANVANEX.CreateHEPBridge"
                barItems(0) = menuBar.Add(UID, Missing.Value) 'bar
                ApConfig.pApp.CurrentTool = barItems(0)
            Else
                UID.Value = "LANVANEX.CreateHEP"
                barItems(0) = menuBar.Add(UID, Missing.Value) 'bar
                ApConfig.pApp.CurrentTool = barItems(0)
            End If
            ApConfig.apProgMgr.SetMsg("You selected: " & cboHEP.Text)
            ' Tells the toolbar the control's interaction is finished; skipped while no focus
            ' callback has been supplied, for example during init.
            If Not (pComplete Is Nothing) Then
                pComplete.SetComplete()
            End If
        Catch ex As Exception
            MsgBox(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub


End Class

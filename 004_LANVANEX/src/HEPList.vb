' Hosts a drop-down of HEP types on an ArcMap toolbar by exposing the combo box of a single shared
' frmHEPList as the control's window. OnCreate builds the configuration object, stores the form in
' the shared ApConfigLANVANEX.FRM_HELPLIST and fills it through init. The hWnd and OnFocus members
' then read that same shared field, so they rely on OnCreate having run first. OnFocus passes the
' toolbar's completion callback to the form, which signals it after a selection changes the
' current tool.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.COMClasses

Imports ApplicationMaker
Imports System.Runtime.InteropServices
Imports ESRI.APWR.ApHydro.Common


<ComClass(HEPList.ClassId, HEPList.InterfaceId, HEPList.EventsId)> _
Public Class HEPList
    Inherits BaseCommand
    Implements ESRI.ArcGIS.SystemUI.IToolControl

#Region "COM GUIDs"
    Public Const ClassId As String = "a772dbba-544e-4eac-9188-01c9e7d86be7"
    Public Const InterfaceId As String = "4484c2b4-339f-4a00-9425-33b658b234ee"
    Public Const EventsId As String = "258e13a1-8eb1-4e92-a152-b1e4b91b6b3e"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_ApConfigLANVANEX As ApConfigLANVANEX
    Private m_helpTopic As String
    Private m_progMgr As ApFramework9.ApProgWorkMgr
    Private m_StructureListForm As New frmHEPList

    Public ReadOnly Property hWnd() As Integer Implements ESRI.ArcGIS.SystemUI.IToolControl.hWnd
        Get
            Dim x As Integer = LANVANEX.ApConfigLANVANEX.FRM_HELPLIST.Handle.ToInt32
            ' The toolbar embeds whatever window this returns, so returning the combo box handle
            ' rather than the form's puts only the drop-down on the bar.
            Return LANVANEX.ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Handle.ToInt32
        End Get
    End Property


    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements ESRI.ArcGIS.SystemUI.IToolControl.OnDrop

    End Function

    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements ESRI.ArcGIS.SystemUI.IToolControl.OnFocus

        LANVANEX.ApConfigLANVANEX.FRM_HELPLIST.pComplete = complete

    End Sub

    Public Overrides Sub OnClick()

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = hook

        m_ApConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
        ApConfigLANVANEX.FRM_HELPLIST = m_StructureListForm
        ApConfigLANVANEX.FRM_HELPLIST.init(m_ApConfigLANVANEX)

        m_category = "LANVANEX"

        m_caption = "Select HEP"
        m_message = "Select HEP"
        ' For example, "LANVANEX_Select HEP".
        m_name = m_category & "_" & m_caption

        m_toolTip = "Select HEP"
        m_helpFile = ""  'this does not work in toolbox

    End Sub

End Class

' An ArcMap toolbar command that, when clicked, checks that the document is saved and builds a
' help topic path. It then reads the connectivity function's control layers from configuration and
' passes them to ApConfig.findLayers. OnCreate runs first with the application hook and stores it;
' OnClick reads the document and map through that stored application. OnClick also relies on the
' shared ApProgWorkMgr held by ApConfig. Any error other than the framework's cancel code is shown
' in a message box.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.BaseClasses

Imports System.Xml
Imports ApLayer = ApFramework9.ApLayer
Imports ApLayers = ApFramework9.ApLayers
Imports ApProgWorkMgr = ApFramework9.ApProgWorkMgr
Imports ApUtilsGen = ApFramework9.ApUtilsGen


<ComClass(DataManagement.ClassId, DataManagement.InterfaceId, DataManagement.EventsId)> _
Public Class DataManagement

    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class, interface and events to COM, so changing them changes the
    ''' registered identity of the command.
    ''' </summary>
    Public Const ClassId As String = "ad83c7bb-18ca-4071-9097-c8f3daf5c4ab"
    Public Const InterfaceId As String = "ec4e9626-406a-42d5-beea-3fd6cefe1fb3"
    Public Const EventsId As String = "241bb1c5-8849-47b5-8514-4ac990aa44d2"
#End Region

#Region "Module-Level Variables"

#Region "ESRI ArcMap Variables"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView

#End Region

    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_helpTopic As String
    Private progMgr As ApProgWorkMgr

#End Region

#Region "Overridden Class Methods"

    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            ' The manager comes from shared configuration and can be Nothing, so the command stops
            ' here with a notice.
            progMgr = ApConfig.apProgMgr
            If progMgr Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Return
            End If
            ' Returns quietly when IsDocumentSaved reports False.
            If progMgr.pUtils.IsDocumentSaved(m_app, , m_toolTip) = False Then Return

            m_helpFile = ApConfig.helpFileName
            m_helpID = 204

            m_helpTopic = progMgr.GetFunctionParam(ApConfig.configNodeName, "DataManagement", progMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))

            ' Falls back to the caption when no help topic is configured.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

            ' For example, the caption "Data Management Connectivity" becomes
            ' "::/ARCHYDRO_rtf/Data_Management_Connectivity".
            m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            Dim xmlNode As MSXML2.IXMLDOMNode
            ' The XPath selects only the ApLayers node whose TagName is CONTROLLAYERS; without it,
            ' the command does nothing further.
            xmlNode = progMgr.GetFunctionParamNode(ApConfig.configNodeName, "DataMgtConnectivity", "ApLayers[@TagName='CONTROLLAYERS']")
            If xmlNode IsNot Nothing Then
                Dim layers As ApLayers = progMgr.GetApLayers(xmlNode, "TagName")
                For Each layer As ApLayer In layers
                    ' Each control layer is marked as input and as optional before findLayers
                    ' receives the list.
                    layer.ForInput = True
                    layer.AllowNull = True
                Next
                ApConfig.findLayers(layers, m_caption, m_helpTopic, 1, ApConfigG.getAppPath() & m_helpFile, progMgr.iProgDebug, "", ApConfig.configNodeName)
            End If

            Exit Sub

        Catch ex As Exception
            ' Cancel is matched case-insensitively and is not reported.
            If StrComp(ex.Message, ApFramework9.ApErrorCode.ApCancel, vbTextCompare) <> 0 Then MsgBox(ex.Message, vbInformation, m_caption)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
        m_caption = "Data Management Connectivity"
        m_category = "LANVANEX" 'localizable text
        m_message = "Data Management Connectivity"
        m_name = "DataManagement" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        m_toolTip = "Data Management"

        m_helpFile = ApConfig.helpFileName
        m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

    End Sub

#End Region

End Class

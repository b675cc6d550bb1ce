' Provides an ArcMap command that gathers the layers configured for impact analysis data
' management and passes them to ApConfig.findLayers. The constructor sets a plain help title, and
' OnCreate binds the command to ArcMap and turns that title into a help path. OnClick refreshes
' the map references, requires a saved document, reads the ActiveNode attribute to pick the active
' dataset, then loads that dataset's ControlLayers list. If the ControlLayers node is absent, the
' click ends without any message.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Output
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports MSXML2
Imports System.Xml
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ADODB
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ApFramework9

Imports WSHPTools9
<ComClass(DataManagement.ClassId, DataManagement.InterfaceId, DataManagement.EventsId)> _
Public Class DataManagement
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "ea82b49c-ca5c-46c3-8a05-9c0c36a30d5a"
    Public Const InterfaceId As String = "45b50b72-c6a5-43ac-8c65-0d53307d6663"
    Public Const EventsId As String = "d0f2e316-115c-4ee8-87fa-60d547248a24"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_ApConfigImpact As ApConfigImpact

    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' Set to a plain title in the constructor and converted to a help path in OnCreate, which
    ''' relies on the constructor having run first.
    ''' </summary>
    Private m_helpTopic As String
    Private m_activenode As String

    Public Sub New()

        MyBase.New()
        Try
            m_caption = "Data Management"
            m_category = "ImpactAnalysis"
            m_message = "Data Management"
            m_toolTip = "Data Management"
            m_name = "DataManagementImpactAnalysisTools"

            m_helpTopic = "Data Management Impact Analysis Tools"

            m_helpID = 220

        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")

        End Try
    End Sub


    Public Overrides Sub OnClick()
        Try

            ' m_app comes from OnCreate, and the document, map and view are refreshed on every
            ' click so the command follows the current focus map.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursor


            Dim blnSavedDoc As Boolean
            blnSavedDoc = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.m_toolTip, False)

            ' The command stops here unless the saved-document check returns True.
            If blnSavedDoc = False Then
                Exit Sub
            End If

            ' Re-read on each click so that findLayers receives the application path joined with
            ' the current help file name.
            m_helpFile = ApConfig.helpFileName
            'Load layers table
            Dim sXPath1 As String
            sXPath1 = "FrameworkConfig/" & ApConfig.configNodeName & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"
            Dim xmlnode As MSXML2.IXMLDOMNode
            xmlnode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sXPath1)
            ' ActiveNode holds the TagName of the ApFunctionDataset whose layer list this click
            ' uses.
            m_activenode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(xmlnode, "ActiveNode")

            Dim sFieldsPath, sLayersPath As String
            Dim inNode As MSXML2.IXMLDOMNode

            'Specify layers for data management
            sLayersPath = "FrameworkConfig/" & ApConfig.configNodeName & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" _
                            & (m_activenode) & "']" _
                            & "/ApFunction[@TagName='DataMgtImpactAnalysis']/ApLayers[@TagName='ControlLayers']"

            ' A missing ControlLayers node skips layer handling without any message.
            inNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sLayersPath)
            If inNode IsNot Nothing Then
                Dim apLayers As ApLayers
                Dim apLayer As ApLayer
                apLayers = ApConfig.apProgMgr.GetApLayers(inNode, "TagName")
                ' Every configured layer is flagged ForInput and AllowNull before the list goes to
                ' findLayers.
                For Each apLayer In apLayers
                    apLayer.ForInput = True
                    apLayer.AllowNull = True
                Next
                ' Along with the layers, findLayers receives the caption, help topic, full help
                ' file path, debug level and configuration node name.
                ApConfig.findLayers(apLayers, m_caption, m_helpTopic, 1, ApConfigBasic.getAppPath & m_helpFile, ApConfig.apProgMgr.iProgDebug, "", ApConfig.configNodeName)
            End If

        Catch ex As Exception
            ' A cancellation exception whose message matches ApErrorCode.ApCancel is ignored; any
            ' other error is shown with the command caption.
            If StrComp(ex.Message, ApErrorCode.ApCancel, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Setup runs only for an ArcMap hook; for any other hook m_app stays Nothing.
            If TypeOf (hook) Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_ApConfigImpact = New ApConfigImpact(m_app, True, "ApN")
                m_helpFile = ApConfig.helpFileName
                ' E.g. "Data Management Impact Analysis Tools" becomes
                ' "::/ARCHYDRO_rtf/Data_Management_Impact_Analysis_Tools".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("Data Management creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub


End Class

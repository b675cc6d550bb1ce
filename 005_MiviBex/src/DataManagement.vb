' ArcMap command that reads the "ControlLayers" layer set from the MiviBex function node of the
' configuration and passes it to ApConfig.findLayers, together with help details. OnCreate stores
' the application, builds the helper and turns the help topic into a path inside the help file.
' Each click first requires the document to be saved, then loads the layer definitions, marks
' every layer as input that allows null, and makes the call. Cancellation is swallowed and other
' errors are shown in a message box.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ApFramework9
Imports System.Runtime.InteropServices
''' <summary>
''' A command to select the control layers for data management.
''' </summary>
''' <remarks></remarks>
<ComClass(DataManagement.ClassId, DataManagement.InterfaceId, DataManagement.EventsId)> _
Public Class DataManagement
   Inherits BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "16b121bd-5747-4f35-a402-83a88b385453"
    Public Const InterfaceId As String = "4d1853b4-cf34-444b-a711-d96f13d48fe8"
    Public Const EventsId As String = "f713b078-ea43-4f18-bda7-6e381468a074"
#End Region

#Region "Class Members"
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigIXDEZO As ApConfigIXDEZO 'now we have a local version
    Private m_helpTopic As String       'help topic

#End Region

    Public Sub New()
        Try
            'base tool
            Me.m_caption = "Data Management"
            Me.m_category = "MiviBex" 'localizable text
            Me.m_message = "Data Management"  'localizable text
            Me.m_toolTip = "Data Management" 'localizable text
            Me.m_name = "DataManagementMiviBex" 'unique id, non-localizable (e.g. "MyCategory_MyTool")
            ' Differs from the caption; OnCreate rewrites it into the help file path that OnClick
            ' passes to findLayers.
            m_helpTopic = "Data Management IXDEZO Aggregator" 'help topic
            m_helpID = 220
        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")

        End Try

    End Sub

    Public Overrides Sub OnClick()
        Dim apLayers As ApLayers
        Dim apLayer As ApLayer
        Dim theNode As MSXML2.IXMLDOMNode
        Dim hr As Boolean

        Try
            ' The document, focus map and view are read again on every click, so later steps work
            ' on the map active now.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursor

            ' A False result ends the click before any configuration is read, so layers are only
            ' set up for a saved document.
            hr = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If hr = False Then Exit Sub

            m_helpFile = ApConfig.helpFileName

            'get ApLayer info from the configuration file
            theNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "MiviBex", "ApLayers[@TagName='ControlLayers']", "")

            ' If the configuration has no ControlLayers node, the click ends with nothing done and
            ' no message.
            If Not theNode Is Nothing Then
                apLayers = ApConfig.apProgMgr.GetApLayers(theNode, "TagName")

                'set layer options
                For Each apLayer In apLayers
                    ' Both flags are set on every layer before findLayers runs, so they apply to
                    ' the whole set.
                    apLayer.ForInput = True
                    apLayer.AllowNull = True
                Next

                ' Passes the caption, the help topic, the full help file path from the application
                ' folder, the program's debug setting and the config node.
                ApConfig.findLayers(apLayers, m_caption, m_helpTopic, 1, String.Concat(ApConfigG.getAppPath(), m_helpFile), ApConfig.apProgMgr.iProgDebug, "", ApConfig.configNodeName(""))
            End If


        Catch ex As Exception
            ' StrComp returns 0 for a case-insensitive match, so the box is skipped only when the
            ' message equals the ApCancel code, which keeps a user cancel silent.
            If StrComp(ex.Message, ApErrorCode.ApCancel, CompareMethod.Text) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'create application data type only if process comtext is running ARCMAP
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                ' Fields are filled only when the hook is ArcMap; otherwise m_app stays Nothing,
                ' and OnClick's first line fails into its Catch.
                Me.m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)

                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                ' For example, "Data Management IXDEZO Aggregator" becomes
                ' "::/ARCHYDRO_rtf/Data_Management_IXDEZO_Aggregator".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("Data Management creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub

End Class

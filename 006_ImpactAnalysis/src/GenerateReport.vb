' Adds an ArcMap command that builds an impact report for one selected feature. OnCreate stores
' the application and document, sets up the configuration wrapper and builds the help topic.
' OnClick first requires a saved document. It then reads the names of the active function dataset
' and the active report from the XML configuration, stores the report's node path in
' m_ReportNodePath, loads the report's field definitions and calls GenerateReportWp.
' GenerateReportWk and CreateReport depend on that stored path, so OnClick must run before them.
Option Strict Off
Option Explicit On

#Region " Imports "
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports ApFramework9

#End Region

<ComClass(GenerateReport.ClassId, GenerateReport.InterfaceId, GenerateReport.EventsId)> _
Partial Public Class GenerateReport : Inherits BaseCommand 'AH Command

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration to add the class to the ArcMap commands category, so it can
    ''' be placed on toolbars.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Undoes Reg when the assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister
        MxCommands.Unregister(regKey)

    End Sub

#End Region
    ''' <summary>
    ''' Field definitions of the active report; OnClick reads them from the report's ApFields node
    ''' and GenerateReportWk reads them again.
    ''' </summary>
    Dim m_paramApFields As ApFields
    Dim m_XMLDoc As Xml.XmlDocument
    ''' <summary>
    ''' XPath of the active ApReport node. It stays empty until OnClick builds it, and both
    ''' GenerateReportWk and CreateReport depend on it.
    ''' </summary>
    Dim m_ReportNodePath As String
    ''' <summary>
    ''' TagName of the active ApFunctionDataset, taken from the ActiveNode attribute of
    ''' ApFunctionDatasets.
    ''' </summary>
    Dim m_activenode As String
    ''' <summary>
    ''' TagName of the active ApReport, taken from the ActiveNode attribute of the GenerateReport
    ''' function's ApReports node.
    ''' </summary>
    Dim m_activereportnode As String
    Dim ccImageFormat As String = ".bmp"
    Dim ccResolution As Integer = 96

#Region "COM GUIDs"
    ''' <summary>
    ''' GUIDs passed to the ComClass attribute; they must stay fixed for existing registrations of
    ''' this command to keep resolving to this class.
    ''' </summary>
    Public Const ClassId As String = "237ed18d-ea2a-429b-b39f-965d9a9fbb8d"
    Public Const InterfaceId As String = "6bccd25a-b398-4351-b064-bb13e70a1bdd"
    Public Const EventsId As String = "17e85bf4-fcbc-43a6-8104-e517b5dfa1f5"
#End Region

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Generate Impact Report"
            m_category = "ImpactAnalysis"
            m_message = "Generate Impact Report"
            m_toolTip = "Generate Impact Report"
            m_name = "GenerateImpactReport"
            ' The icon is an embedded resource. If the resource name does not match, the stream is
            ' Nothing, the Bitmap constructor throws, and the catch shows a warning.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ImpactAnalysis.ImpactReport.bmp"))
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
#End Region
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigImpact As ApConfigImpact     ''class wraps general ap parameter configurtion
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String
#Region "Overides"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only ArcMap hooks are handled; any other host leaves every field here unset.
            If TypeOf hook Is IMxApplication Then
                'Initialize the private application variable
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                '' SEP 12-09 Class wraps general ap parameter configurtion
                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")

                'Get the help file
                m_helpFile = ApConfig.helpFileName 'get the help file

                m_helpTopic = "Generate Impact Report"
                ' IIf falls back to the caption only when the topic is empty. Here "Generate
                ' Impact Report" becomes "::/ARCHYDRO_rtf/Generate_Impact_Report".
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 251

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try

            Dim bRes As Boolean = False

            ' The click stops unless the document is saved; the prompt text and tooltip are passed
            ' to the check.
            bRes = ((CType(ApConfig.apProgMgr, ApProgWorkMgr)).pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False))
            If bRes = False Then Exit Sub

            ' The document and focus map are read again on each click, because the active map may
            ' have changed since OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            '' SET the WorkSpace open the mouseCursor
            m_mouseCursor = New ESRI.ArcGIS.Framework.MouseCursor

            ' Base path to the ImpactAnalysis function datasets. The lookups below extend it,
            ' selecting by TagName the active dataset, then the GenerateReport function, then the
            ' active report.
            Dim nodePath As String = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"

            Dim nodeFunctions As MSXML2.IXMLDOMNode

            Dim apFDsName As String

            'QI: Filter by active ApFunctionDataset
            nodeFunctions = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(nodePath, Nothing)
            m_activenode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(nodeFunctions, "ActiveNode", Nothing)

            apFDsName = nodePath & "/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GenerateReport']/ApReports"
            nodeFunctions = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(apFDsName, Nothing)
            m_activereportnode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(nodeFunctions, "ActiveNode", Nothing)

            ' Same path as apFDsName, but ending at the ApReport whose TagName is the active
            ' report; it is kept in a field for GenerateReportWk and CreateReport.
            m_ReportNodePath = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GenerateReport']" & "/ApReports/ApReport[@TagName='" & m_activereportnode & "']"
            Dim ApReportnodepath As String = m_ReportNodePath & "/ApFields"
            nodeFunctions = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(ApReportnodepath, Nothing)
            If nodeFunctions IsNot Nothing Then
                m_paramApFields = ApConfig.apProgMgr.GetApFields(nodeFunctions)
            Else
                MsgBox("GenerateReport node not defined under ApFunctions!", MsgBoxStyle.OkOnly, Nothing)
                Exit Sub
            End If
            GenerateReportWp(0)


        Catch ex As Exception
            ' A cancel is recognised by its message, so a user cancel ends silently; any other
            ' error is shown in an information box.
            If StrComp(ex.Message, ESRI.ArcGIS.SystemUI.esriExceptionType.esriExceptionCancel, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
            Exit Sub
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Returns an empty string when the user must correct the selection. Returns an error text when
    ''' the selection cannot be read or an exception occurs, and otherwise a success or failure
    ''' message.
    ''' </summary>
    Public Function GenerateReportWk(ByVal apLayers As ApLayers, ByVal title As String, ByVal cApFields As ApFields) As String
        Dim pApLayer As ApLayer
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pQuerySelect As String
        Dim pFeatureLayer As IFeatureLayer = Nothing
        Dim featureSelection As ISelectionSet = Nothing
        Dim featureSelCount As Long
        Dim bUseSelectedSet As Boolean = False
        Try

            pApLayer = apLayers.GetApLayerByTagName("REPORTLAYER")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Field indexes are refreshed against the layer's feature class before any attributes
            ' are read.
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            Dim apReportnodepath As String = m_ReportNodePath & "/ApFields"
            Dim nodeReports As MSXML2.IXMLDOMNode
            nodeReports = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(apReportnodepath, Nothing)
            If nodeReports IsNot Nothing Then
                m_paramApFields = ApConfig.apProgMgr.GetApFields(nodeReports)
            End If

            ' A non-empty return means the selection could not be obtained. The call also fills in
            ' the cursor, the count, the selection set and the flag saying whether the layer's own
            ' selection was used.
            pQuerySelect = m_apConfigImpact.GetSelectionFeatureLayer(pFeatureLayer, pFeatureCursor, featureSelCount, featureSelection, bUseSelectedSet)

            If pQuerySelect <> "" Then
                GenerateReportWk = "Could not get the selection set for report layer " & pApLayer.Name & "."
                Exit Function
            ElseIf featureSelCount <> 1 Then
                MsgBox("You must select only one and only one feature to process from " & pApLayer.Name & "." & vbCrLf & _
                       "Please select one feature and rerun the function.", vbOKOnly, m_caption)
                GenerateReportWk = ""
                Exit Function
            End If

            ' The cursor is released right after its single feature is read. Setting it to Nothing
            ' stops the Finally block from releasing it a second time.
            Dim pGenerateFeature As IFeature = pFeatureCursor.NextFeature
            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            Dim ret As Boolean = Me.CreateReport(pGenerateFeature, apLayers)
            If ret Then
                GenerateReportWk = "Generate Report successfully completed!"
            Else
                GenerateReportWk = "Generate Report failed."
            End If

        Catch ex As Exception
            GenerateReportWk = ex.ToString()
            Exit Function
        Finally
            ' Whenever the layer's own selected set was not used, featureSelection is reassigned
            ' to the layer in the map, on success and failure alike.
            If Not bUseSelectedSet Then
                m_apConfigImpact.ReAssignSelectionSet(m_map, pFeatureLayer, featureSelection)
            End If

            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' The feature class was obtained from the layer and is released here whatever the
            ' outcome.
            If pFeatureClass IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If

        End Try
    End Function
    ''' <summary>
    ''' Calls WriteReportWithWord with a fixed page title and the active report path. On an
    ''' exception it shows the message and returns False, the default Boolean, so GenerateReportWk
    ''' then reports failure.
    ''' </summary>
    Function CreateReport(ByVal pfeature As IFeature, ByVal apLayers As ApLayers) As Boolean
        Dim appPath As String
        Try
            appPath = ApConfigBasic.getAppPath()

            Dim pagetitle As String = "Impact Analysis Report"

            'Generate Report
            Dim ret As Boolean = WriteReportWithWord(pfeature, apLayers, pagetitle, m_ReportNodePath)
            CreateReport = ret

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), vbExclamation, "Warning", False, -1)
        End Try
    End Function

End Class

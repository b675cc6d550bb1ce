' An ArcMap command that lets the user pick a report type from the framework configuration and
' then builds a report for a single selected feature of the report layer. OnClick checks that the
' document is saved, shows the report-type dialog, and stores the chosen tag name, its
' configuration XPath and its bookmark fields in instance fields. GenerateReportWk reads the one
' selected feature and passes it to CreateReport, which hands it to WriteReportWithWord together
' with the stored XPath. Because these steps share m_activereportnode and m_ReportNodePath,
' OnClick must run before GenerateReportWk or CreateReport for the report to target the chosen
' report type.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Output
Imports ADODB
Imports MSWord = Microsoft.Office.Interop.Word
Imports MSXML2
Imports ApUniqueIDMgr
Imports ApFramework9

<ComClass(AHGenerateReport.ClassId, AHGenerateReport.InterfaceId, AHGenerateReport.EventsId)> _
Partial Public Class AHGenerateReport
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand
    ''' <summary>
    ''' Bookmark field definitions of the selected report, read from its ApFields node tagged
    ''' "Bookmarks"; set in OnClick and read again in GenerateReportWk.
    ''' </summary>
    Private m_paramApFields As ApFields
    Private m_XMLDoc As Xml.XmlDocument
    ''' <summary>
    ''' Full XPath to the selected ApReport element, built in OnClick and passed on by CreateReport.
    ''' </summary>
    Private m_ReportNodePath As String
    ''' <summary>
    ''' TagName of the report type; it starts as the config's ActiveNode attribute and is then
    ''' replaced by the dialog's selection.
    ''' </summary>
    Private m_activereportnode As String
    Private ccImageFormat As String = ".bmp"   'the image format in which to store images: .jpg, .bmp, .png, .tif
    Private ccResolution As Integer = 96    'the image resolution: 72 by default, 96,120,192,96 should be ok
#Region "COM GUIDs"
    Public Const ClassId As String = "3dcf57b0-479e-42ea-ac8e-36e43be3fa57"
    Public Const InterfaceId As String = "4cf07f3f-ca9f-46fb-8300-4014562f0e40"
    Public Const EventsId As String = "511909c4-6cbe-4b3a-9b88-40a11d7a44f5"
#End Region
#Region "associate with registration of this command"
    ''' <summary>
    ''' Runs during COM registration of the assembly and adds this command to the ArcMap commands
    ''' component category so ArcMap can list it.
    ''' </summary>
    <ComRegisterFunction()> _
            Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Reverses Reg when the assembly is unregistered, removing the command from the ArcMap
    ''' commands category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigImpact As ApConfigImpact
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String
    Public Sub New()
        'The properties of the base command are set directly in the constructor.
        Try

            'Set the properties of the command here:
            MyBase.m_caption = "Generate Report" 'localizable text 
            MyBase.m_category = "ImpactAnalysis" 'localizable text
            MyBase.m_message = "Generate Report" 'localizable text (this is the status bar message)
            MyBase.m_toolTip = "Generate Report" 'localizable text 
            'Note: the name must be unique for all the command of this application.
            MyBase.m_name = "GenerateReport"

        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        'Attempt to cast the hook to IMxApplication.
        Try
            ' Setup runs only when the hook is ArcMap; for any other host the application,
            ' document and help fields stay unset.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")
                m_helpFile = ApConfig.helpFileName

                m_helpTopic = "Generate Report"
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Turns the topic into a path in the help file, e.g. "Generate Report" becomes
                ' "::/ARCHYDRO_rtf/Generate_Report".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

                m_helpID = 255
            End If
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
    Public Overrides Sub OnClick()
        Dim bEnabled As Boolean
        Dim pnode As IXMLDOMNode
        Try
            ' Returns False when the ArcMap document has not been saved, and the command then
            ' stops before reading any configuration.
            bEnabled = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, _
                       "Please save the ArcMap document before continuing.", Me.Tooltip)
            If bEnabled = False Then Exit Sub

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursor

            ' The ApReports node under the GenerateReport function lists the available report
            ' types; its ActiveNode attribute preselects one in the dialog.
            pnode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "GenerateReport", "ApReports")
            If pnode Is Nothing Then
                MsgBox("GenerateReport node not defined under ApFunctions!")
                Exit Sub
            End If
            m_activereportnode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(pnode, "ActiveNode")

            Dim report As New frmSelectReport(pnode, m_activereportnode)
            report.ShowDialog()
            If report Is Nothing Then Exit Sub
            ' A cancelled dialog ends the command without changing the stored report path or
            ' bookmark fields.
            If report.bCancel Then
                report.Dispose()
                report = Nothing
                Exit Sub
            End If
            m_activereportnode = report.cboReportType.SelectedItem
            report.Dispose()
            ' For a selected tag "X" this ends in ApReports/ApReport[@TagName='X'], the same node
            ' the relative path on the next statement walks into.
            m_ReportNodePath = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ApFunctions/ApFunction[@TagName='GenerateReport']/ApReports/ApReport[@TagName='" & m_activereportnode & "']"

            pnode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "GenerateReport", "ApReports/ApReport[@TagName='" & m_activereportnode & "']/ApFields[@TagName='Bookmarks']")
            If Not pnode Is Nothing Then
                m_paramApFields = ApConfig.apProgMgr.GetApFields(pnode)
            Else
                MsgBox("GenerateReport node not defined under ApFunctions!")
                Exit Sub
            End If

            ' Report generation starts only after the report tag, its XPath and the bookmark
            ' fields have all been set above.
            GenerateReportWp(0)

        Catch ex As Exception
            ' An exception whose message equals the ApCancel error code (compared
            ' case-insensitively) is a user cancel and is not shown; any other message is
            ' displayed.
            If StrComp(ex.Message, CStr(ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, vbInformation, m_caption)
        Finally
        End Try
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'The command is always enabled
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns a status string instead of throwing: a failure or success message, an empty string
    ''' when the selection count is wrong, or the exception text.
    ''' </summary>
    Public Function GenerateReportWk(ByVal apLayers As ApLayers, ByVal title As String, ByVal cApFields As ApFields) As String
        Dim apLayer As ApLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFields As IFields, pField As IField
        Dim pFeatureLayer As IFeatureLayer, pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature, pName As IDataset
        Dim pfld As ESRI.ArcGIS.Geodatabase.IField
        Dim filedisplaybasename As String
        Dim sFilename As String, pBasename As String
        Dim ext As String
        Dim nFeatures As Long, sMsg As String
        Dim bSelectionSubset As Boolean, pPreviousselectionset As ISelectionSet
        Dim i As Long, j As Integer
        Dim sFeedBackMessage As String

        Try
            'Get the report layer
            apLayer = apLayers.GetApLayerByTagName("REPORTLAYER")
            pFeatureLayer = apLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            apLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            Dim sLayerTypeDesp As String = apLayers.Fields.GetFieldValue("LAYERTYPEDESP")
            'Get the selected features
            sMsg = m_apConfigImpact.GetSelectionFeatureLayer(pFeatureLayer, pFeatureCursor, nFeatures, pPreviousselectionset, bSelectionSubset)
            ' A non-empty message from the selection lookup means the selection could not be
            ' obtained.
            If sMsg <> "" Then
                GenerateReportWk = "Could not get the selection set for report layer " & apLayer.Name & "."
                Exit Function
            End If
            ' Only a single feature can be reported, so zero or several selected features end the
            ' function with an empty result after the warning.
            If nFeatures <> 1 Then
                i = MsgBox("You must select one and only one feature to process from " & apLayer.Name & "." & vbCrLf & _
                         "Please select one feature and rerun the function.", MsgBoxStyle.OkOnly, m_caption)
                GenerateReportWk = ""
                Exit Function
            End If

            ' There is one feature here

            'Get the  Bookmark fields
            Dim pnode As IXMLDOMNode
            pnode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "GenerateReport", "ApReports/ApReport[@TagName='" & m_activereportnode & "']/ApFields[@TagName='Bookmarks']")
            If Not pnode Is Nothing Then m_paramApFields = ApConfig.apProgMgr.GetApFields(pnode)

            Dim pFeature1 As IFeature
            ' Only the first feature is needed, so the cursor is released immediately; setting it
            ' to Nothing keeps the Finally block from releasing it again.
            pFeature1 = pFeatureCursor.NextFeature

            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            Dim bcreatereport As Boolean

            bcreatereport = CreateReport(pFeature1, apLayers)
            If bcreatereport Then
                GenerateReportWk = "Generate Report successfully completed!"
            Else
                GenerateReportWk = "Generate Report failed."
            End If

        Catch ex As Exception
            ' The full exception text, including the stack trace, becomes the returned status.
            GenerateReportWk = ex.ToString
        Finally
            ' Runs on every exit path, including the early returns, so the layer's earlier
            ' selection set is reassigned whenever bSelectionSubset is False.
            If bSelectionSubset = False Then
                m_apConfigImpact.ReAssignSelectionSet(m_map, pFeatureLayer, pPreviousselectionset)
            End If
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pFeatureClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of WriteReportWithWord; if an exception occurs, the error is shown and
    ''' the function falls through to its default value of False.
    ''' </summary>
    Public Function CreateReport(ByVal pfeature As IFeature, ByVal apLayers As ApLayers) As Boolean
        Try

            Dim apppath As String = ApConfigBasic.getAppPath()
            Dim pagetitle As String = "Impact Analysis Report"
            ' Relies on m_ReportNodePath having been set by OnClick, so the Word report uses the
            ' selected report type's configuration.
            Dim bResult As Boolean = WriteReportWithWord(pfeature, apLayers, pagetitle, m_ReportNodePath)
            Return bResult
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Function
End Class

' Implements an ArcMap tool that takes a clicked map point, runs a downstream trace from it, and
' writes the result into an impact trace feature class and two tables. Selecting the tool runs
' OnClick, which caches the map, view and display transformation. It then resolves the needed
' layers through ImpactTraceWp into m_apLayers and reads the active dataset node and data paths
' from the XML configuration. A left mouse-down stores the point and draws a marker, and the next
' left mouse-up passes m_point and m_apLayers to ImpactTraceWk. ImpactTraceWk calls the raindrop
' trace, then in one edit operation stores the trace line and splits the returned reach list into
' named segments with per-segment and cumulative distances.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Collections

''' <summary>
''' Exposes the tool to COM under the three GUIDs below so ArcMap can create it as a registered
''' command; changing them makes it a different COM class.
''' </summary>
<ComClass(ImpactTrace.ClassId, ImpactTrace.InterfaceId, ImpactTrace.EventsId)> _
Public Class ImpactTrace
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseTool


#Region "Class Constants"
    Public Const ClassId As String = "c8820b8b-0b02-4977-86f0-c175c26b2950"
    Public Const InterfaceId As String = "2b976b2c-5e2e-40e5-ae2a-749cb9fd624c"
    Public Const EventsId As String = "0a3fba76-075e-4cb7-bd86-32b98ef4ad2d"
#End Region

#Region "Class Private"
    ''' <summary>
    ''' Hook passed to OnCreate; the document and focus map are read through it on every OnClick.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' The focus map seen as its active view; used for refreshes, the graphics container and the
    ''' screen display.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnCreate with the application hook.
    ''' </summary>
    Private m_ApConfigImpact As ApConfigImpact
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Folder holding the preprocessed cataloging units. OnClick reads it from the
    ''' GlobalPointDelineation DataPath node, and ImpactTraceWk replaces it with a folder prompt
    ''' when it is empty or missing on disk.
    ''' </summary>
    Private m_globaldatapath As String
    ''' <summary>
    ''' Network data folder from the NHDTrace HYDRO_NET DataPath node; handled the same way as
    ''' m_globaldatapath.
    ''' </summary>
    Private m_networkdatapath As String
    ''' <summary>
    ''' Value of the ActiveNode attribute; every later XPath in this class selects the
    ''' ApFunctionDataset whose TagName equals it.
    ''' </summary>
    Private m_activenode As String

    ''' <summary>
    ''' Help topic path built in OnCreate; ImpactTraceWp passes it with the help file into the layer
    ''' selection parameters.
    ''' </summary>
    Private m_helpTopic As String

    Private m_utilsGen As New ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Multipoint holding only the latest clicked point; rebuilt on each left mouse-down.
    ''' </summary>
    Private m_pointCol As IPointCollection
    ''' <summary>
    ''' Trace start point in map coordinates. It stays Nothing until the first left mouse-down,
    ''' OnMouseUp does nothing while it is Nothing, and later clicks overwrite it.
    ''' </summary>
    Private m_point As IPoint
    Private m_graphCon As IGraphicsContainer
    Private m_disp As IScreenDisplay
    ''' <summary>
    ''' Pixel-to-map transformation captured in OnClick; OnMouseDown relies on OnClick having run
    ''' first.
    ''' </summary>
    Private m_dispTrans As IDisplayTransformation
    ''' <summary>
    ''' Passed as the title argument to ImpactTraceWk and used as the caption of the error box in
    ''' OnMouseUp.
    ''' </summary>
    Private m_title As String
    ''' <summary>
    ''' Layers and tables resolved by ImpactTraceWp; each ImpactTraceWk call looks up its targets
    ''' here by tag name.
    ''' </summary>
    Private m_apLayers As ApFramework9.ApLayers
#End Region
#Region "ArcGIS default"
    ''' <summary>
    ''' Runs once when ArcMap creates the tool: keeps the hook and sets caption, category, cursor,
    ''' bitmap and help data.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_ApConfigImpact = New ApConfigImpact(m_app, True, "ApN")

        MyBase.m_bitmap = Nothing
        MyBase.m_category = "ImpactAnalysis" 'localizable text
        MyBase.m_caption = "Impact Trace"  'localizable text 
        MyBase.m_message = "Interactively define downstream impact trace" 'localizable text 
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        MyBase.m_helpFile = ApConfig.helpFileName
        MyBase.m_cursor = Cursors.Cross
        ' The bitmap comes from an embedded resource whose name is namespace-qualified, so
        ' renaming the root namespace or the file breaks this load.
        MyBase.m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ImpactAnalysis.flag_green.bmp"))
        MyBase.m_helpFile = ApConfig.helpFileName
        m_helpTopic = "Impact Trace"

        ' Falls back to the caption when no topic text is set, then builds the compiled-help path
        ' with spaces turned into underscores: "Impact Trace" becomes
        ' "::/ARCHYDRO_rtf/Impact_Trace".
        m_helpTopic = IIf(m_helpTopic = "", MyBase.m_caption, m_helpTopic)
        m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
        MyBase.m_helpID = 246
    End Sub

    ''' <summary>
    ''' Runs when the tool is selected. ImpactTraceWp reports its own errors and returns, so the
    ''' config reads below still run after a failed layer lookup.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try

            Dim xmlNode As MSXML2.IXMLDOMNode
            Dim nodename As String
            Dim nodename2 As String
            Dim nodename3 As String
            Dim pName As String

            ' Rebinds document, map and view on each activation so that a focus map changed since
            ' the last one is used.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            m_graphCon = m_activeview.GraphicsContainer
            m_disp = m_activeview.ScreenDisplay
            m_dispTrans = m_disp.DisplayTransformation


            ' Resolves the input and output layers into m_apLayers before any trace can run.
            ImpactTraceWp(0)


            ' Reads ActiveNode from the ImpactAnalysis datasets node; the two paths below are
            ' looked up under the dataset whose TagName equals it.
            nodename = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"
            xmlNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(nodename)
            m_activenode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(xmlNode, "ActiveNode")

            '' global path
            pName = "HYDRO_NET"
            nodename2 = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
            xmlNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(nodename2)
            ' A missing node leaves the previous path in place; ImpactTraceWk prompts for it when
            ' it is empty or not an existing folder.
            If Not xmlNode Is Nothing Then m_globaldatapath = xmlNode.text


            nodename3 = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='NHDTrace']/" & ApConfig.K_LayersNode & "[@TagName='" & pName & "']/DataPath"
            xmlNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(nodename3)
            If Not xmlNode Is Nothing Then m_networkdatapath = xmlNode.text


        Catch ex As Exception
            ' Cancellation arrives as an exception whose message is the ApCancel code as text; it
            ' is swallowed, and any other error is shown.
            If StrComp(ex.Message, CStr(ApFramework9.ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbInformation, MyBase.m_caption)
            End If

        Finally
        End Try

    End Sub
    ''' <summary>
    ''' Runs the trace on left-button release. The point must come from OnMouseDown; without it, or
    ''' for other buttons, nothing happens.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim rt As Long

        If Button <> 1 Or m_point Is Nothing Then Exit Sub
        Try
            ' Any exception becomes code 20003. ImpactTraceWk shows its own error box before
            ' rethrowing, so a failed trace shows two messages. A path prompt that ends without a
            ' valid folder makes ImpactTraceWk exit with its default value 0, which shows nothing
            ' here.
            rt = ImpactTraceWk(m_apLayers, m_title)
        Catch ex As Exception
            rt = 20003
        End Try
        ' ApCancel returns silently; any other nonzero code gets the generic message.
        If rt <> ApFramework9.ApErrorCode.ApCancel Then
            If rt <> 0 Then MsgBox("Error occurred while tracing!", vbInformation, m_title)
        End If
    End Sub
    ''' <summary>
    ''' Left button only: converts the pixel position to map coordinates, keeps it as the start
    ''' point and draws a marker tagged "ImpactPoint".
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        If Button = 1 Then
            m_point = m_dispTrans.ToMapPoint(X, Y)
            m_pointCol = New ESRI.ArcGIS.Geometry.Multipoint
            m_pointCol.AddPoint(m_point)

            '' add graphic 
            ApConfig.apProgMgr.pUtils.AddGraphicPoint(m_point, m_map, 6, Nothing, 0, "ImpactPoint", False, 0, False)
            m_activeview.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Declares every layer and table the trace reads or writes and asks the framework to bind them
    ''' to the map, keeping the result in m_apLayers. The first four entries use apNoOverwrite with
    ''' fields that must exist. The three outputs (ImpactTrace, TracePath, TracePathDetails) use
    ''' apCanAppendToFC and add missing fields. Errors are shown in a box titled "ImpactTraceWp" and
    ''' not rethrown.
    ''' </summary>
    Private Sub ImpactTraceWp(ByVal silent As Integer)
        Dim apFields As ApFramework9.ApFields
        Dim apLayers As ApFramework9.ApLayers
        Dim apLayer As ApFramework9.ApLayer
        Dim apField As ApFramework9.ApField
        Dim dc As ApFramework9.dCollection
        Dim msg As String
        Dim aError As ApFramework9.ApError

        Try

            ' Without the framework nothing can be resolved, so the method stops after the
            ' message.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!", vbOKOnly)
                Exit Sub
            End If
            Dim intMSG As Integer
            intMSG = IIf(ApConfig.apProgMgr.iProgDebug = 0, 0, 1)

            Dim iAppend As Integer = 0

            apLayers = New ApFramework9.ApLayers
            '' define "NetworkPoly" layer 
            apLayer = apLayers.Create("NetworkPoly", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            ''fields
            apFields = apLayer.Fields
            apField = apFields.Create("NAME", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, , )
            apFields.Add(apField, apField.TagName)

            ''define CUPolygon 
            apLayer = apLayers.Create("CUPolygon", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            ''fields
            apFields = apLayer.Fields
            apField = apFields.Create("NAME", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, , )
            apFields.Add(apField, apField.TagName)

            ''define CUImpactTrace 
            apLayer = apLayers.Create("CUImpactTrace", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, True)
            apLayers.Add(apLayer, apLayer.TagName)
            ''fields
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("COMID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)

            ''define  CUTracePath
            apLayer = apLayers.Create("CUTracePath", True, ApFramework9.ApLayerType.apTableLayer, ApFramework9.ApLayerCreation.apNoOverwrite, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, True)
            apLayers.Add(apLayer, apLayer.TagName)
            ''fields
            apFields = apLayer.Fields
            apField = apFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SEQUENCEID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("GNIS_NAME", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, , , 65)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DISTANCE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 3)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("CUMDIST", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 3)
            apFields.Add(apField, apField.TagName)

            ''define ImpactTrace
            apLayer = apLayers.Create("ImpactTrace", False, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apCanAppendToFC, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            ''fields
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("IMPACTID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)

            ''define TracePath
            apLayer = apLayers.Create("TracePath", False, ApFramework9.ApLayerType.apTableLayer, ApFramework9.ApLayerCreation.apCanAppendToFC, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            ''fields
            apFields = apLayer.Fields
            apField = apFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SEQUENCEID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("GNIS_NAME", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeString, , , 65)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DISTANCE", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, , , , 3)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("CUMDIST", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, , , , 3)
            apFields.Add(apField, apField.TagName)

            '' define the attribute table of Trace Path file. 
            apLayer = apLayers.Create("TracePathDetails", False, ApFramework9.ApLayerType.apTableLayer, ApFramework9.ApLayerCreation.apCanAppendToFC, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            apField = apFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SEQUENCEID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("COMID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, , )
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("GNIS_ID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeString, , , 65)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("GNIS_NAME", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeString, , , 65)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("REACHCODE", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeString, , , , 14)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("LENGTHKM", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, , , , 3)
            apFields.Add(apField, apField.TagName)

            ' Parameters for the framework's layer selection, each keyed by a resource string:
            ' title, help file and topic, verify flag, map name and config node.
            dc = New ApFramework9.dCollection
            dc.Add(MyBase.m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            dc.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            dc.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            dc.Add(0, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            dc.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            dc.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))

            ' The returned collection carries the resolved ApLayers at position 0 and an ApError
            ' at position 1.
            dc = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dc)
            If dc Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If
            m_apLayers = dc.GetValue(0)
            ' With no layers, a non-cancel error is raised with its text and a cancel returns
            ' quietly. With no error object at all, m_apLayers simply stays Nothing.
            If m_apLayers Is Nothing Then
                aError = dc.GetValue(1)
                If Not aError Is Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    If aError.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        msg = aError.toString & " " & msg
                        Throw New System.ApplicationException(msg)
                    Else
                        ''do nothing 
                        Exit Sub
                    End If
                End If
            Else
                ' A resolved but empty collection is treated as failure.
                If m_apLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(msg)
                End If
            End If


        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "ImpactTraceWp")
        End Try
    End Sub
    ''' <summary>
    ''' Runs one trace from m_point and writes its results. It first makes sure both data folders
    ''' exist, prompting and writing the choice back into the config node. It then calls
    ''' ApConfigImpact.doRaindropTrace with a parameter hashtable. In one edit operation it stores
    ''' the trace line, fills TracePathDetails and TracePath from the returned field list, and
    ''' appends rows from the returned cursor. Returns 0 on success or when a prompt yields no
    ''' folder; on error it rolls back, shows the exception and rethrows.
    ''' </summary>
    Public Function ImpactTraceWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim pTable As ITable
        Dim pCursor As ICursor
        Dim pRowBuffer, sourceRow As IRow
        Dim traceRow As IRow
        Dim sPathFileFld As ApFramework9.ApField
        Dim dRchCdFld, dDistFld, dCumDstFld As ApFramework9.ApField
        Dim dFidFld, dSqncFld As ApFramework9.ApField

        Dim cuchangedFldsPsidIDx As Collections.Hashtable
        Dim rawdFldsPsidIDx As Collections.Hashtable
        Dim sFields As String
        Dim sFieldName As String
        Dim sFieldList() As String
        Dim dFieldList() As String

        Dim sFieldArray() As String
        Dim currRawFldNameIdx As Integer
        Dim prevName As String
        Dim appnfldidx As Integer
        Dim allOK As Boolean
        Dim pathGeom As IPolyline

        Dim sname As String

        Dim dXMLNode As MSXML2.IXMLDOMNode
        Dim dnodename As String
        Dim p As String
        Dim p2 As String

        Dim otherUnits As ApConfig.OtherUnit
        Dim dfolder As System.Windows.Forms.FolderBrowserDialog

        Dim docDataset As IDataset
        Dim docWSpace As IWorkspace

        Dim apFieldJ As ApFramework9.ApField
        Dim strConfigNode As String
        Dim rsltsHash As Collections.Hashtable
        Dim maxSearchTol As Double
        Dim maxSearchTolGeo As Double
        Dim resMsg As String
        Dim impactTracelayer As ApFramework9.ApLayer
        Dim impactTraceFeatureClass As IFeatureClass
        Dim impactTraceFeatureLayer As IFeatureLayer
        Dim traceImpactIDFld As ApFramework9.ApField
        Dim traceImpactHydroIDFld As ApFramework9.ApField

        Dim segDist As Double
        Dim ii As Integer

        '' dissolved impacted areas
        Dim impactAreaLayer As ApFramework9.ApLayer

        Dim tracePathFLayer As ApFramework9.ApLayer
        Dim tracePathFIDFld As ApFramework9.ApField
        Dim tracePathSegFld As ApFramework9.ApField
        Dim tracePathHydroIDFld As ApFramework9.ApField
        Dim tracePathImpactIDFld As ApFramework9.ApField

        Dim tracePathDetailFLayer As ApFramework9.ApLayer
        Dim tracePathDetailFIDFld As ApFramework9.ApField
        Dim tracePathDetailSegFld As ApFramework9.ApField
        Dim tracePathDetailHydroIDFld As ApFramework9.ApField
        Dim tracePathDetailImpactIDFld As ApFramework9.ApField

        Dim tracePathDetailTable As ITable
        Dim tracePathTable As ITable
        Dim bStartedEditing As Boolean = False


        Try

            sname = "HYDRO_NET"
            ' A new FolderBrowserDialog starts with an empty SelectedPath, so cancelling leaves
            ' the path empty and the check below exits.
            If m_globaldatapath = "" Or Not Directory.Exists(m_globaldatapath) Then

                ''prompt for the path
                dfolder = New System.Windows.Forms.FolderBrowserDialog
                dfolder.Description = "Select the data path to the preprocessed cataloging units"
                dfolder.ShowNewFolderButton = False
                dfolder.ShowDialog()
                m_globaldatapath = dfolder.SelectedPath
                dfolder.Dispose()
                dfolder = Nothing

                ' Writes the chosen folder into the in-memory config node so later reads of that
                ' DataPath see it; a missing node leaves the config unchanged.
                p = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
                dXMLNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(p)
                If Not dXMLNode Is Nothing Then dXMLNode.text = m_globaldatapath
            End If
            ' Exit Function here returns 0 without a message, which OnMouseUp treats as success.
            If m_globaldatapath = "" Or Not Directory.Exists(m_globaldatapath) Then
                Exit Function
            End If

            If m_networkdatapath = "" Or Not Directory.Exists(m_networkdatapath) Then

                ''prompt for the path
                dfolder = New System.Windows.Forms.FolderBrowserDialog
                dfolder.Description = "Select the data path to the network cataloging units"
                dfolder.ShowNewFolderButton = False
                dfolder.ShowDialog()
                m_networkdatapath = dfolder.SelectedPath
                dfolder.Dispose()
                dfolder = Nothing

                ' Same write-back for the HYDRO_NET DataPath under NHDTrace.
                p2 = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='NHDTrace']/" & ApConfig.K_LayersNode & "[@TagName='" & sname & "']/DataPath"
                dXMLNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(p2)
                If Not dXMLNode Is Nothing Then dXMLNode.text = m_networkdatapath
            End If
            If m_networkdatapath = "" Or Not Directory.Exists(m_networkdatapath) Then
                Exit Function
            End If



            ''set maxSearchTol, same as cross-section 
            maxSearchTol = 15.0
            maxSearchTolGeo = 0.05

            ' Neither data folder goes into the hashtable; the trace receives this dataset config
            ' node instead, under which the folders were written above.
            strConfigNode = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']"
            rsltsHash = New Collections.Hashtable
            ' Inputs for the trace: config file name, the two search tolerances, network name,
            ' config node and the resolved layers. Results come back in the same table under
            ' RETURNMSG, TRACEPATH, FIELDLIST, DISTTONETWORK, CUTRACEPATHCURSOR and
            ' INTERSECTPOINT.
            ApConfigBasic.HashtableAddValue(rsltsHash, "XMLPATH", "", False)
            ApConfigBasic.HashtableAddValue(rsltsHash, "XMLCONFIG", "ArcHydroTools.xml", False)
            ApConfigBasic.HashtableAddValue(rsltsHash, "SearchTolScale", maxSearchTol, False)
            ApConfigBasic.HashtableAddValue(rsltsHash, "SearchTolScaleGeo", maxSearchTolGeo, False)
            ApConfigBasic.HashtableAddValue(rsltsHash, "NetworkName", sname, True)
            ApConfigBasic.HashtableAddValue(rsltsHash, "CustomFunctionNode", strConfigNode, True)
            ApConfigBasic.HashtableAddValue(rsltsHash, "GLOBALLAYERS", apLayers, True)


            rsltsHash = ApConfigImpact.doRaindropTrace(m_point, m_map, True, rsltsHash)
            resMsg = ApConfigBasic.HashtableGetString(rsltsHash, "RETURNMSG", "")
            ' A returned message is only shown; processing continues with whatever results came
            ' back.
            If resMsg <> "" Then
                MsgBox(resMsg, vbOKOnly, MyBase.m_caption)
            End If

            ''Update Trace Table with shape if available 
            ''get Layers.
            impactTracelayer = apLayers.GetApLayerByTagName("ImpactTrace")
            impactTraceFeatureLayer = impactTracelayer.pLayer
            impactTraceFeatureClass = impactTraceFeatureLayer.FeatureClass
            ' Refreshes the field indexes against the actual feature class before any index is
            ' used.
            impactTracelayer.Fields.UpdateFieldsIndex(impactTraceFeatureClass)
            traceImpactHydroIDFld = impactTracelayer.Fields.GetApFieldByTagName("HYDROID")
            traceImpactIDFld = impactTracelayer.Fields.GetApFieldByTagName("IMPACTID")


            docDataset = CType(impactTraceFeatureClass, IDataset)
            docWSpace = docDataset.Workspace
            ' The edit session is opened on the output class's workspace, and everything written
            ' below belongs to a single operation in it.
            ApConfig.Editor.StartEditing(docWSpace)
            bStartedEditing = True
            ApConfig.Editor.StartOperation()

            '' create impact trace lines.
            Dim tmpTracePtHydroID As Object
            pathGeom = ApConfigBasic.HashtableGetValue(rsltsHash, "TRACEPATH", Nothing, True)

            ' HYDROID is read after Store, so it holds whatever the stored feature contains. That
            ' value becomes FEATUREID on every path row of this run, linking them to the line.
            Dim TraceFeature2 As IFeature = impactTraceFeatureClass.CreateFeature
            TraceFeature2.Shape = pathGeom
            TraceFeature2.Store()

            tmpTracePtHydroID = TraceFeature2.Value(traceImpactHydroIDFld.index)


            ''get trace path layers
            tracePathDetailFLayer = apLayers.GetApLayerByTagName("TracePathDetails")
            tracePathDetailTable = tracePathDetailFLayer.pTable
            tracePathDetailFLayer.Fields.UpdateFieldsIndex2(tracePathDetailTable)
            tracePathDetailFIDFld = tracePathDetailFLayer.Fields.GetApFieldByTagName("FEATUREID")
            tracePathDetailSegFld = tracePathDetailFLayer.Fields.GetApFieldByTagName("SEQUENCEID")
            tracePathDetailHydroIDFld = tracePathDetailFLayer.Fields.GetApFieldByTagName("GNIS_NAME")

            tracePathFLayer = apLayers.GetApLayerByTagName("TracePath")
            tracePathTable = tracePathFLayer.pTable
            tracePathFLayer.Fields.UpdateFieldsIndex2(tracePathTable)
            tracePathFIDFld = tracePathFLayer.Fields.GetApFieldByTagName("FEATUREID")
            tracePathSegFld = tracePathFLayer.Fields.GetApFieldByTagName("SEQUENCEID")
            tracePathHydroIDFld = tracePathFLayer.Fields.GetApFieldByTagName("GNIS_NAME")
            tracePathImpactIDFld = tracePathFLayer.Fields.GetApFieldByTagName("DISTANCE")
            tracePathDetailImpactIDFld = tracePathFLayer.Fields.GetApFieldByTagName("CUMDIST")


            ' Read from NHDTrace/DistanceUnit; M, KM, MI and FT are recognised, and any other
            ' value falls back to meters.
            Dim sdistunits As String = ""
            dnodename = strConfigNode & "/ApFunction[@TagName='NHDTrace']/DistanceUnit"
            dXMLNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(dnodename)
            If Not dXMLNode Is Nothing Then
                sdistunits = Trim(UCase(dXMLNode.text))
            End If

            ' Stays 1.0 when no unit is configured, leaving distances as the trace returned them;
            ' otherwise getDatasetLinearUnitConv sets it from the output class's linear unit and
            ' the chosen unit. Every local distance written below is multiplied by it: with a
            ' factor of 0.001, a raw 1500 is written as 1.5.
            Dim sdistConv As Double = 1.0
            Dim pdataset As IGeoDataset = CType(impactTraceFeatureClass, IGeoDataset)
            If sdistunits <> ("") Then
                Select Case sdistunits
                    Case "M"
                        otherUnits = ApConfig.OtherUnit.Meter
                    Case "KM"
                        otherUnits = ApConfig.OtherUnit.Kilometer
                    Case "MI"
                        otherUnits = ApConfig.OtherUnit.Mile
                    Case "FT"
                        otherUnits = ApConfig.OtherUnit.Foot
                    Case Else
                        otherUnits = ApConfig.OtherUnit.Meter
                End Select
                ApConfig.getDatasetLinearUnitConv(pdataset, otherUnits, sdistConv, 1.0, "", "")

            End If

            Dim totalDist As Double = 0.0
            Dim currSeg As Integer = 1
            allOK = False
            prevName = ""

            rawdFldsPsidIDx = New Collections.Hashtable
            cuchangedFldsPsidIDx = New Collections.Hashtable

            ' FIELDLIST element 0 is a "|"-separated header of field names; each later element is
            ' one reach, with values in the same order.
            sFieldList = ApConfigBasic.HashtableGetValue(rsltsHash, "FIELDLIST", Nothing, True)
            Dim tdistToNetwork As Double = ApConfigBasic.HashtableGetValue(rsltsHash, "DISTTONETWORK", 0, True)
            pCursor = ApConfigBasic.HashtableGetValue(rsltsHash, "CUTRACEPATHCURSOR", Nothing, True)

            ' Without a field list only the trace line is stored. currSeg then stays 1 and
            ' totalDist stays 0 for the cursor rows.
            If Not sFieldList Is Nothing Then

                ''populate field mapping lists.
                sFields = sFieldList(0)
                sFieldArray = Split(sFields, "|")
                Dim jj As Integer
                ' Maps each header position to the detail-table field index of the same name.
                ' currRawFldNameIdx and appnfldidx keep the positions of GNIS_NAME and DISTANCE;
                ' if the header lacks either, it stays 0 and column 0 is used.
                For jj = 0 To sFieldArray.Length - 1
                    sFieldName = sFieldArray(jj)
                    '' always use featureLayer object. 
                    sPathFileFld = tracePathDetailFLayer.Fields.GetApFieldByTagName(sFieldName)
                    If Not sPathFileFld Is Nothing Then
                        ApConfigBasic.HashtableAddValue(rawdFldsPsidIDx, jj, sPathFileFld.index, True)
                        If Trim(UCase(sFieldName)) = "GNIS_NAME" Then
                            currRawFldNameIdx = jj
                        End If
                    End If

                    ''get distance field index,and update later.
                    If Trim(UCase(sFieldName)) = "DISTANCE" Then
                        appnfldidx = jj
                    End If

                    ''jj as key, setup another hashtable for CU2 Trace layer field index. 
                    apFieldJ = tracePathFLayer.Fields.GetApFieldByTagName(sFieldName)
                    If Not apFieldJ Is Nothing Then
                        ApConfigBasic.HashtableAddValue(cuchangedFldsPsidIDx, jj, apFieldJ.index, True)
                    End If

                Next jj


                ''add the first record and update the distance attribute 
                sourceRow = tracePathDetailTable.CreateRow

                Dim dRchCdStr As String
                dRchCdStr = sFieldList(1)
                dFieldList = Split(dRchCdStr, "|")
                prevName = dFieldList(currRawFldNameIdx)
                If prevName = "" Then prevName = "Unnamed stream"

                sourceRow.Value(tracePathDetailFIDFld.index) = tmpTracePtHydroID
                sourceRow.Value(tracePathDetailSegFld.index) = 0
                sourceRow.Value(tracePathDetailHydroIDFld.index) = prevName
                sourceRow.Store()

                pRowBuffer = tracePathTable.CreateRow

                pRowBuffer.Value(tracePathFIDFld.index) = tmpTracePtHydroID
                pRowBuffer.Value(tracePathSegFld.index) = 0
                pRowBuffer.Value(tracePathHydroIDFld.index) = prevName
                pRowBuffer.Value(tracePathImpactIDFld.index) = tdistToNetwork * sdistConv
                pRowBuffer.Value(tracePathDetailImpactIDFld.index) = tdistToNetwork * sdistConv
                pRowBuffer.Store()

                totalDist += tdistToNetwork * sdistConv

                ' Groups consecutive reaches by name. jj=1 always opens a new TracePath row;
                ' afterwards a row opens when the name changes, but a run of blank names stays
                ' together under "Unnamed stream". Example with distance to network 0.5 and
                ' reaches A:2, A:3, blank:1, blank:1, B:4 (factor 1): seq 0 gets 0.5/0.5, seq 1 A
                ' gets 5/5.5, seq 2 Unnamed stream gets 2/7.5, and seq 3 B gets 4/11.5.
                For jj = 1 To sFieldList.Length - 1
                    dRchCdStr = sFieldList(jj)
                    dFieldList = Split(dRchCdStr, "|")
                    sourceRow = tracePathDetailTable.CreateRow

                    ''start another segment if no name for the first one.
                    If jj = 1 Then
                        pRowBuffer = tracePathTable.CreateRow
                        allOK = True
                    ElseIf prevName = "Unnamed stream" Then
                        If Trim(dFieldList(currRawFldNameIdx)) <> "" Then
                            pRowBuffer = tracePathTable.CreateRow
                            allOK = True
                        End If
                    Else
                        If prevName <> dFieldList(currRawFldNameIdx) Then
                            pRowBuffer = tracePathTable.CreateRow
                            allOK = True

                        End If
                    End If

                    ' Detail rows use jj as SEQUENCEID, so each reach keeps its own row while
                    ' TracePath merges them.
                    sourceRow.Value(tracePathDetailFIDFld.index) = tmpTracePtHydroID
                    sourceRow.Value(tracePathDetailSegFld.index) = jj
                    prevName = Trim(dFieldList(currRawFldNameIdx))

                    ''add field with empty string or unnamed stream str.
                    If prevName = "" Then prevName = "Unnamed stream"
                    sourceRow.Value(tracePathDetailHydroIDFld.index) = prevName

                    ' Copies every other column whose name exists in the detail table. Unmapped
                    ' columns, such as DISTANCE, which TracePathDetails lacks, are skipped, and a
                    ' value that cannot be stored is ignored.
                    For ii = 0 To dFieldList.Length - 1
                        If ii <> currRawFldNameIdx Then
                            Try
                                If IsNumeric(ApConfigBasic.HashtableGetValue(rawdFldsPsidIDx, ii, Nothing, True)) Then
                                    sourceRow.Value(CInt(ApConfigBasic.HashtableGetValue(rawdFldsPsidIDx, ii, Nothing, True))) = dFieldList(ii)
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Next ii

                    sourceRow.Store()

                    ' A newly opened row takes the next currSeg and starts its distance at this
                    ' reach; otherwise the reach's distance is added to the row still open.
                    If allOK = True Then
                        pRowBuffer.Value(tracePathFIDFld.index) = tmpTracePtHydroID
                        pRowBuffer.Value(tracePathSegFld.index) = currSeg
                        pRowBuffer.Value(tracePathHydroIDFld.index) = prevName

                        ''update dist
                        segDist = CDbl(dFieldList(appnfldidx)) * sdistConv
                        pRowBuffer.Value(tracePathImpactIDFld.index) = segDist
                        currSeg += 1
                        allOK = False
                    Else
                        ''update dist              
                        segDist += (CDbl(dFieldList(appnfldidx)) * sdistConv)
                        pRowBuffer.Value(tracePathImpactIDFld.index) = segDist
                    End If

                    Try
                        totalDist += CDbl(dFieldList(appnfldidx)) * sdistConv
                    Catch ex As Exception

                    End Try
                    pRowBuffer.Value(tracePathDetailImpactIDFld.index) = totalDist
                    ' Store runs on every pass, so a merged row is rewritten with its growing
                    ' DISTANCE and the latest running CUMDIST.
                    pRowBuffer.Store()
                Next jj
            End If

            '' CU2 tracepath stored in "CUTracePath"
            impactAreaLayer = apLayers.GetApLayerByTagName("CUTracePath")
            pTable = impactAreaLayer.pTable
            ' When CUTracePath has no table, the field objects stay Nothing and the cursor rows
            ' below are skipped.
            If Not pTable Is Nothing Then
                impactAreaLayer.Fields.UpdateFieldsIndex2(pTable)
                ''update the distance value
                dFidFld = impactAreaLayer.Fields.GetApFieldByTagName("FEATUREID")
                dSqncFld = impactAreaLayer.Fields.GetApFieldByTagName("SEQUENCEID")
                dRchCdFld = impactAreaLayer.Fields.GetApFieldByTagName("GNIS_NAME")
                dDistFld = impactAreaLayer.Fields.GetApFieldByTagName("DISTANCE")
                dCumDstFld = impactAreaLayer.Fields.GetApFieldByTagName("CUMDIST")
            End If

            ''add trace to next (upstream) cu

            If Not pCursor Is Nothing AndAlso Not pTable Is Nothing Then
                traceRow = pCursor.NextRow
                While Not traceRow Is Nothing
                    pRowBuffer = tracePathTable.CreateRow
                    pRowBuffer.Value(tracePathFIDFld.index) = tmpTracePtHydroID
                    pRowBuffer.Value(tracePathSegFld.index) = currSeg
                    ' The field indexes come from the CUTracePath fields, which the rows of the
                    ' returned cursor belong to.
                    pRowBuffer.Value(tracePathHydroIDFld.index) = traceRow.Value(dRchCdFld.index)
                    pRowBuffer.Value(tracePathImpactIDFld.index) = traceRow.Value(dDistFld.index)
                    pRowBuffer.Value(tracePathDetailImpactIDFld.index) = totalDist + traceRow.Value(dCumDstFld.index)
                    currSeg += 1
                    pRowBuffer.Store()
                    traceRow = pCursor.NextRow
                End While
                ' Released and cleared here so the Finally block does not release it a second
                ' time.
                If Not pCursor Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
            End If

            ' StopEditing(True) saves all rows created above as one edit.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)


            Dim tmpintersectpt As IPoint

            ' Marks the INTERSECTPOINT result, when there is one, with a size 12 graphic tagged
            ' "pnt".
            tmpintersectpt = ApConfigBasic.HashtableGetValue(rsltsHash, "INTERSECTPOINT", Nothing, True)
            If Not tmpintersectpt Is Nothing Then
                ApConfig.apProgMgr.pUtils.AddGraphicPoint(tmpintersectpt, m_map, 12, Nothing, 0, "pnt", False, 0, False)

            End If
            ImpactTraceWk = 0
            MsgBox("Impact Trace successfully completed", vbOKOnly, MyBase.m_caption)


            ' Finally still runs after this exit, refreshing the view and releasing the COM
            ' references.
            Exit Function

        Catch ex As Exception
            ' The edit is rolled back only when this function opened the session: a failure
            ' before StartEditing, or a session the user already had open, is left alone.
            If bStartedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            ' Because the exception is rethrown, the caller receives it rather than this return
            ' value, and OnMouseUp then shows its own message as well.
            MsgBox(ex.ToString, vbOKOnly, MyBase.m_caption)
            ImpactTraceWk = 20003
            Throw ex
        Finally
            ' Runs on success, early exit and failure alike. It redraws so new features and
            ' graphics show, then releases the cursor and workspace references still held.
            m_activeview.Refresh()
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not docWSpace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(docWSpace)
                docWSpace = Nothing
            End If

        End Try
    End Function
#End Region
End Class

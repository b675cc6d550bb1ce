' An ArcMap map tool that delineates a watershed from a point the user clicks on the map. OnCreate
' sets up configuration and help text. OnClick caches the focus map, its active view and its
' graphics container, then checks that the document is saved and that a Spatial Analyst license is
' available. OnMouseDown stores the clicked map point, marks it with a graphic and calls
' NHDPlusDelineationWp, which declares the required layers and fields, resolves them through the
' ApFramework9 program manager and passes them to NHDPlusDelineationWk. The worker snaps the click
' to a nearby flowline, delineates from the flow-direction raster, walks the NHDFlow table
' upstream by COMID and opens an edit session on the Watershed workspace, so OnClick must have run
' before any mouse-down.
Option Explicit On
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApHydro

Imports System.Windows.Forms
Imports System.Xml
Imports System.IO


Imports ApFramework9

''' <summary>
''' ComClass exposes the tool to COM under the three GUIDs below, and Reg/Unreg add it to or remove
''' it from the ArcMap command category through MxCommands.
''' </summary>
<ComClass(NHDPlusDelineation.ClassId, NHDPlusDelineation.InterfaceId, NHDPlusDelineation.EventsId)> _
Public Class NHDPlusDelineation
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs are the tool's COM identity, so changing one makes the registered tool a
    ''' different class and existing registrations will no longer resolve to it.
    ''' </summary>
    Public Const ClassId As String = "d9325736-09c5-44b6-adb9-0b4640d5bd8d"
    Public Const InterfaceId As String = "12c992af-7388-404d-a562-40f410fcf625"
    Public Const EventsId As String = "28a8e5b8-0b96-4f77-bebc-63fe5c46d674"
#End Region

#Region "class members"
    ''' <summary>
    ''' m_app and m_doc are set in OnCreate only when the hook is an IMxApplication; for any other
    ''' hook they stay Nothing and later handlers fail inside their Try blocks.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' m_map, m_activeview and m_graphCon are refreshed in OnClick, and OnMouseDown and the worker
    ''' rely on those values.
    ''' </summary>
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor

    ''' <summary>
    ''' Created in OnCreate with the "ApN" prefix and used here for naming graphic elements and for
    ''' the spatial queries.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As ApUtilsGen
    ''' <summary>
    ''' Built once in OnCreate and handed to the framework's layer dialog in NHDPlusDelineationWp.
    ''' </summary>
    Private m_helpTopic As String
    ''' <summary>
    ''' Holds the map-coordinate point of the latest mouse-down; every click overwrites it, and the
    ''' worker reads it for its queries and for snapping.
    ''' </summary>
    Private m_clickPoint As IPoint
    Private m_graphCon As IGraphicsContainer
    Private m_dispTrans As IDisplayTransformation

#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration; it forwards the registry key to MxCommands so ArcMap lists
    ''' the tool among its commands.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Construction"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        ' m_utilsGen is created outside the Try, and the worker later uses it to register the
        ' Watershed dataset as versioned.
        m_utilsGen = New ApUtilsGen
        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub
#End Region

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap hook configures the tool; with any other hook the captions, help
            ' topic and cursor stay unset.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                'get a reference to the application
                m_app = hook
                m_doc = m_app.Document

                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                m_caption = "NHD Plus Delineation"
                m_category = "ArcHydroNet" 'localizable text
                m_message = "NHD Plus Delineation"
                m_toolTip = "NHD Plus Delineation"
                m_name = "NHD Plus Delineation"
                m_helpFile = ApConfig.helpFileName
                ' The help topic is read from the "NHDPlusDelineate" function parameter in the
                ' configuration; an empty result falls back to the caption.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "NHDPlusDelineate", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Trimming, replacing spaces with underscores and adding a prefix turns a caption
                ' such as "NHD Plus Delineation" into "::/ARCHYDRO_rtf/NHD_Plus_Delineation".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                'create cursor here
                m_cursor = System.Windows.Forms.Cursors.Cross
            End If


        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Try
            ' The document and focus map are re-read on every activation, so the tool follows
            ' whichever data frame is active; m_activeview is the same map object seen as an
            ' IActiveView.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_graphCon = m_activeview.GraphicsContainer

            ' If the document is unsaved the method exits before the cursor is set.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False) Then Exit Sub
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Occurs when a mouse button is pressed on the map
    ''' </summary>
    ''' <param name="Button">Mouse button pressed</param>
    ''' <param name="Shift">Shift key state</param>
    ''' <param name="X">Mouse x coordinate</param>
    ''' <param name="Y">Mouse y coordinate</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        MyBase.OnMouseDown(Button, Shift, X, Y)


        Try
            Dim pMxApp As IMxApplication = m_app
            ' Pixel X,Y from the event is converted through the focus screen's display
            ' transformation into map units, so the later spatial queries run in the map's
            ' coordinate system.
            Dim pScreenDisplay As IScreenDisplay = pMxApp.Display.FocusScreen
            m_dispTrans = pScreenDisplay.DisplayTransformation
            m_clickPoint = m_dispTrans.ToMapPoint(X, Y)

            'Create Marker
            Dim pColor As IColor = ApConfig.apUtilsGen.GetRGBColor(255, 0, 0)

            Dim pElement As IElement
            pElement = ApConfig.apUtilsGen.CreateMarkerElement2(m_clickPoint, pColor, 6, esriSimpleMarkerStyle.esriSMSCircle)

            ' Elements already named "DelineationPnt" are removed before the new one is named and
            ' added, which keeps at most one click marker on the map across repeated clicks.
            m_apConfigHydro.DeleteElementsByName(m_graphCon, "DelineationPnt")
            m_apConfigHydro.SetElementName(pElement, "DelineationPnt")
            m_graphCon.AddElement(pElement, 0)  'pElement is a marker element
            m_activeview.Refresh()

            ' The delineation runs synchronously with silent = 0, so a non-empty result message is
            ' shown in a message box.
            NHDPlusDelineationWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand delineation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    ''' <summary>
    ''' Collects the input layers and runs the delineation at the clicked point
    ''' </summary>
    ''' <param name="silent">Show a form or not (0/1)</param>
    ''' <remarks></remarks>
    Private Sub NHDPlusDelineationWp(ByVal silent As Integer)
        Try

            'Verify dependencies
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim iProgDebug As Integer
            iProgDebug = IIf(ApConfig.apProgMgr.iProgDebug = 0, 0, 1)    'simply 0/1

            Dim pApLayers As ApLayers 'collection of layers created by this procedure (true, temporary layers)
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim dcThemes As dCollection 'collection of layers that should be provided as input
            Dim igError As Integer = 0

            ' Each Create call declares one required layer by tag name, and the worker later looks
            ' these layers up with GetApLayerByTagName, so the tag strings must match exactly in
            ' both places.
            pApLayers = New ApLayersClass
            pApLayer = pApLayers.Create("FlowDirGrid", True, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite, , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = pApLayers.Create("CatchmentGrid", True, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite, , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = pApLayers.Create("NHDFlowline", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, , esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApFields = pApLayer.Fields
            ' COMID is a required integer field; GetUpStreamWatershedUsingNHD looks it up by this
            ' name on the chosen flowline.
            pApField = pApFields.Create("COMID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , , , , , 1)
            pApFields.Add(pApField, pApField.TagName)

            pApLayer = pApLayers.Create("Catchment", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, , esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("COMID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , , , , , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("GRID_CODE", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , , , , , 1)
            pApFields.Add(pApField, pApField.TagName)

            ' The rows of the NHDFlow table are FROMCOMID-to-TOCOMID links, and these links are
            ' the edges followed in the upstream walk.
            pApLayer = pApLayers.Create("NHDFlow", True, ApLayerType.apTableLayer, ApLayerCreation.apNoOverwrite, , esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("FROMCOMID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , , , , , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("TOCOMID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, , , , , , 1)
            pApFields.Add(pApField, pApField.TagName)

            ' Watershed is the output layer. It uses apCanAppendToFC, unlike the input layers
            ' above.
            pApLayer = pApLayers.Create("Watershed", False, ApLayerType.apFeatureLayer, ApLayerCreation.apCanAppendToFC, , esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApFields = pApLayer.Fields
            ' Unlike every input field, HYDROID is declared with MustNotExist.
            pApField = pApFields.Create("HYDROID", ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeInteger, , , , , , 1)
            pApFields.Add(pApField, pApField.TagName)

            'Check to see we have all the layers we need
            dcThemes = New dCollection
            ' Before the lookup, dcThemes carries the dialog and config parameters keyed by
            ' resource strings: title, help file path, help topic, verify flag 0, map name and
            ' config node name. GetApLayersByCollection then returns a collection that replaces
            ' it.
            dcThemes.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            dcThemes.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            dcThemes.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            dcThemes.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            dcThemes.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))  'pass the name of the map so we can find the unique layer
            dcThemes.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))   'set the name of the configuration file to read the current node name
            dcThemes = ApConfig.apProgMgr.GetApLayersByCollection(pApLayers, dcThemes)


            ' A Nothing result means the lookup itself failed; otherwise item 0 holds the resolved
            ' layers and item 1 may hold an ApError.
            If dcThemes Is Nothing Then
                'problem with the input collection
                Dim strError As String = "Problem with input themes.  Operation cancelled!"
                Dim exError As ApplicationException
                exError = New ApplicationException(strError)
                Throw exError

            Else
                'Execute working function only when all checks out

                pApLayers = dcThemes.GetValue(0)

                ' When the layers are Nothing, an ApCancel error means the user cancelled and the
                ' method exits quietly, any other error is thrown with its text in front, and with
                ' no error object nothing happens.
                If pApLayers Is Nothing Then
                    '20000 is  the choice, means to do nothing is acceptable.

                    Dim pError As ApError
                    pError = dcThemes.GetValue(1)
                    If pError IsNot Nothing Then
                        Dim strError As String = "Problem with input themes.  Operation cancelled!"
                        If pError.Number <> ApErrorCode.ApCancel Then
                            strError = pError.toString & " " & strError

                            Dim exError As ApplicationException
                            exError = New ApplicationException(strError)
                            Throw exError
                        Else
                            Exit Sub
                        End If

                    End If

                ElseIf pApLayers.Count = 0 Then
                    'problem with theme groups
                    Dim strError As String = "Problem with input layers,Operation cancelled!"
                    Dim exError As ApplicationException
                    exError = New ApplicationException(strError)
                    Throw exError

                Else
                    Dim strMsg As String = ""
                    ' The worker's return value only decides whether the message is shown:
                    ' ApCancel suppresses it, and otherwise it appears only when not silent and
                    ' non-empty.
                    Dim iRet As Long = NHDPlusDelineationWk(pApLayers, m_caption, strMsg)
                    If iRet <> ApErrorCode.ApCancel Then
                        If silent = 0 AndAlso strMsg <> "" Then
                            MsgBox(strMsg, MsgBoxStyle.Information, m_caption)
                        End If
                    End If

                End If
            End If

        Catch ex As Exception
            ' Every exception raised in this method, including the ones thrown above, ends in an
            ' information box titled with the method name, so nothing propagates back to
            ' OnMouseDown.
            MsgBox(ex.Message, MsgBoxStyle.Information, "NHDPlusDelineationWp")
        End Try

    End Sub

    ''' <summary>
    ''' Resolves each tagged layer to its raster, feature class or table, so every tag declared in
    ''' NHDPlusDelineationWp must be present. iReturn is assigned only in the Catch, which rethrows,
    ''' so the normal path returns 0.
    ''' </summary>
    Public Function NHDPlusDelineationWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long

        Dim iReturn As Long
        ' This flag makes the Catch stop only an edit session that this method itself started.
        Dim startedEditing As Boolean = False

        Try

            Dim strMsg As String
            Dim lCount As Long
            Dim bCreated As Boolean
            Dim flowlineLyr As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim flowraster As ESRI.ArcGIS.Carto.IRasterLayer = flowlineLyr.pLayer
            Dim flowGeo As IGeoDataset = flowraster.Raster

            Dim catchGridLayer As ApLayer = apLayers.GetApLayerByTagName("CatchmentGrid")
            Dim catchGridRaster As ESRI.ArcGIS.Carto.IRasterLayer = catchGridLayer.pLayer
            Dim catchGridGeo As IGeoDataset = catchGridRaster.Raster

            Dim catchPolyLayer As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim catPolyFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer = catchPolyLayer.pLayer
            Dim catPolyFeatureClass As IFeatureClass = catPolyFeatLayer.FeatureClass

            Dim flowLineFeatureLayer As ApLayer = apLayers.GetApLayerByTagName("NHDFlowline")
            Dim flowLineFeatureLayerFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = flowLineFeatureLayer.pLayer
            Dim flowLineFeatureClass As IFeatureClass = flowLineFeatureLayerFeatureLayer.FeatureClass

            Dim flowLineTable As ApLayer = apLayers.GetApLayerByTagName("NHDFlow")
            Dim flowLineNHDTable As ITable = flowLineTable.pTable

            Dim watershedLayer As ApLayer = apLayers.GetApLayerByTagName("Watershed")
            Dim watershedFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer = watershedLayer.pLayer
            Dim watershedFeatureClass As IFeatureClass = watershedFeatLayer.FeatureClass

            If m_mousecursor IsNot Nothing Then m_mousecursor.SetCursor(2)

            Dim statBar As IStatusBar = m_app.StatusBar

            'get the closest segment to the point
            Dim fFlowlineCursor As IFeatureCursor = m_apConfigHydro.SpatialQuery(flowLineFeatureClass, m_clickPoint, esriSpatialRelEnum.esriSpatialRelIntersects, lCount)

            Dim flowlineFeature As IFeature = fFlowlineCursor.NextFeature()
            ' Each cursor is released right after its first feature is read, because only one
            ' feature from each query is used.
            Marshal.ReleaseComObject(fFlowlineCursor)

            Dim rasHelper As New RasterHelper
            'Buffer point by one cell and only consider watershed boundaries in that area
            Dim cellSize As Double = RasterHelper.GetMeanCellSize(flowGeo, strMsg)

            Dim pGeom As IGeometry
            Dim pTopoOp As ITopologicalOperator
            pTopoOp = m_clickPoint
            pGeom = pTopoOp.Buffer(cellSize)

            Dim bndryFeatureCursor As IFeatureCursor = m_apConfigHydro.SpatialQuery(flowLineFeatureClass, pGeom, esriSpatialRelEnum.esriSpatialRelIntersects, lCount)
            Dim bndryFeature As IFeature = bndryFeatureCursor.NextFeature()
            Marshal.ReleaseComObject(bndryFeatureCursor)
            ' If neither query finds a flowline, flowlineFeature stays Nothing, reading its Extent
            ' below raises an error, and the Catch rethrows it.
            If flowlineFeature Is Nothing Then flowlineFeature = bndryFeature


            Dim pArcHydroOp As New ArcHydroOp
            Dim pNoDataExtractionOp As IExtractionOp = New RasterExtractionOp
            Dim pRasterEnv As IRasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(flowGeo, strMsg)
            ' Analysis is limited to the chosen flowline's envelope, aligned to the flow-direction
            ' raster.
            pRasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, flowlineFeature.Extent, flowGeo)

            Dim pOutWs As IWorkspace
            ' The temporary file geodatabase AHNetTemp.gdb in the user's temp folder is opened, or
            ' created if missing (bCreated reports which), and serves as the output workspace for
            ' the raster delineation.
            Dim pOutWorkspace As IWorkspace = ApConfig.apProgMgr.pUtils.Try2OpenOrCreateFileGDB(System.IO.Path.GetTempPath(), "AHNetTemp.gdb", m_app.hWnd, bCreated, Nothing, True)

            Dim pGeomPly As IGeometry
            Dim pWsDataSet As IDataset

            If bndryFeature Is Nothing Then
                'Do nothing
            Else
                Dim pCurve As ICurve = bndryFeature.ShapeCopy

                Dim pNAPoint As IPoint
                pNAPoint = New Point

                Dim distance, bearing As Double
                Dim bFromRight As Boolean

                ' With no extension, QueryPointAndDistance writes the point on the flowline
                ' nearest the click into pNAPoint; distance receives the distance along the curve
                ' and bearing the distance from it.
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, m_clickPoint, False, pNAPoint, distance, bearing, bFromRight)

                Dim pPtColl As IPointCollection
                pPtColl = New Multipoint
                pPtColl.AddPoint(pNAPoint)      'snap the gage to the point on the catchment boundary
                ' Extracts the flow-direction value at the snapped point only, producing a
                ' single-cell source raster for the delineation.
                Dim pInRaster As IGeoDataset = pNoDataExtractionOp.Points(flowGeo, pPtColl, True)

                'Delineate Watershed based on the nearest bndry point
                pGeomPly = ArcHydroOp.WshDelineateFromSourceGeo(pOutWorkspace, flowGeo, pInRaster, strMsg)

                ' The catchment polygon under the snapped point is fetched and passed to the
                ' upstream walk together with the flowline.
                Dim catFeatureCursor As IFeatureCursor = m_apConfigHydro.SpatialQuery(catPolyFeatureClass, pNAPoint, esriSpatialRelEnum.esriSpatialRelIntersects, lCount)
                Dim catFeature As IFeature = catFeatureCursor.NextFeature()
                Marshal.ReleaseComObject(catFeatureCursor)
                ' This replaces the geometry returned by the raster delineation one step earlier.
                pGeomPly = GetUpStreamWatershedUsingNHD(bndryFeature, catFeature, flowLineNHDTable, catchGridGeo)

            End If

            ' The Watershed feature class's workspace becomes the edit workspace, and the dataset
            ' is registered as versioned before editing starts.
            pWsDataSet = watershedFeatureClass
            pOutWs = pWsDataSet.Workspace
            m_utilsGen.Try2RegisterAsVersioned(pWsDataSet, True)   '25.July.2011. To the previous use of TryToRegisterAsVersioned, a qualifier is added to ascertain the data set is versioned

            ApConfig.Editor.StartEditing(pOutWs)
            ' The flag is set right after StartEditing, so a failure in StartOperation still lets
            ' the Catch close the session.
            startedEditing = True
            ApConfig.Editor.StartOperation()

            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)


        Catch ex As Exception
            'Stop edit operation
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ' On failure the operation is stopped and editing ends without saving, the error
                ' code 20003 is recorded and the exception is rethrown to the caller's message
                ' box; the Finally redraws the view on success and failure alike.
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            iReturn = 20003
            Throw ex
        Finally
            'Redraw
            m_activeview.Refresh()
        End Try
        Return iReturn

    End Function

    ''' <summary>
    ''' Walks upstream through the NHDFlow links, starting from the flowline's COMID, and collects
    ''' every reachable COMID in UpStreamIDArray. For example, with the rows (7→10), (8→10) and
    ''' (5→7), starting at 10, the queue goes [10] → [7,8] → [8,5] → [5] → [] and the collected list
    ''' becomes 10, 7, 8, 5.
    ''' </summary>
    Private Function GetUpStreamWatershedUsingNHD(ByVal flowLinefeature As IFeature, ByVal catFeature As IFeature, ByVal nhdFlowTable As ITable, ByVal catGeo As IGeoDataset) As IGeometry

        Try
            ' FindField returns -1 when a field is missing, and the index is used unchecked to
            ' read the start COMID.
            Dim attInd As Long = flowLinefeature.Class.FindField("COMID")
            Dim polInd As Long = catFeature.Class.FindField("COMID")
            Dim gridCodeInd As Long = catFeature.Class.FindField("GRID_CODE")

            Dim flowFromCOMIDIndex As Long = nhdFlowTable.FindField("FROMCOMID")
            Dim flowToCOMIDIndex As Long = nhdFlowTable.FindField("TOCOMID")

            Dim comID As Object = flowLinefeature.Value(attInd)

            Dim UpStreamIDArray As ArrayList = New ArrayList
            Dim ProcessedIDArray As ArrayList = New ArrayList

            ProcessedIDArray.Add(comID)
            Dim i As Long

            ' ProcessedIDArray works as a queue and UpStreamIDArray as the visited set; an ID that
            ' was removed from the queue can be queued again, but it is then skipped by the
            ' Contains check, so braided or looping links end the walk instead of cycling.
            Do While ProcessedIDArray.Count > 0
                ' Because i is reset to 0 after each removal, the oldest queued ID is always taken
                ' next, so the walk is first-in, first-out.
                comID = ProcessedIDArray.Item(i)
                If Not UpStreamIDArray.Contains(comID) Then
                    Dim flowFromCursor As ICursor
                    Dim flowFromFeature As IRow
                    Dim qFilterUp As IQueryFilter = New QueryFilter
                    ' The filter is built by string concatenation, so COMID values must be
                    ' numeric; for example, an ID of 10 gives "TOCOMID = 10".
                    qFilterUp.WhereClause = "TOCOMID = " & comID
                    flowFromCursor = nhdFlowTable.Search(qFilterUp, False)
                    flowFromFeature = flowFromCursor.NextRow
                    Dim upstrID As Object
                    While Not flowFromFeature Is Nothing
                        upstrID = flowFromFeature.Value(flowFromCOMIDIndex)
                        If Not ProcessedIDArray.Contains(upstrID) Then
                            ProcessedIDArray.Add(upstrID)
                        End If
                        flowFromFeature = flowFromCursor.NextRow
                    End While
                    Marshal.ReleaseComObject(flowFromCursor)
                    UpStreamIDArray.Add(comID)
                End If
                ProcessedIDArray.RemoveAt(i)
                i = 0
                If ProcessedIDArray.Count = 0 Then
                    Exit Do
                End If

            Loop
        Catch ex As Exception
            ' Rethrows with the original stack, so the exception reaches the worker's Catch, which
            ' ends the edit session and passes it on.
            Throw
        End Try


        Return Nothing
    End Function
#End Region

End Class

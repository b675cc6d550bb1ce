' Implements an ArcMap command that, on click, resolves two rasters (FlowDirGrid, StreamGrid) and
' three feature layers through the ApFramework9 layer dialog, then hands them to
' MultiPointsDelineationWk. That function copies each PointSource feature it receives into
' WatershedPoint, moved onto a StreamGrid cell center, and sets its DRAINID to -99. It then
' rasterizes the -99 points by SRCTYPE and asks ArcHydroOp for one watershed geometry over
' FlowDirGrid. The polygon is stored in Watershed, and its HYDROID is written back into each -99
' point. OnCreate must run first to set m_app and the config object. OnClick then fills m_map,
' m_activeview, m_mousecursor and the snap tolerance that the worker reads.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ApFramework9
'This command is used to delineate watershed from input points
''' <summary>
''' Command that snaps the selected inlet and outlet points onto stream cells and writes them to the
''' WatershedPoint layer. It then delineates one watershed polygon from all of those points and sets
''' each point's DRAINID to that polygon's HYDROID. All edits run in a single edit session, so a
''' failure discards the points and the polygon together.
''' </summary>
<ComClass(MultiPointsDelineation.ClassId, MultiPointsDelineation.InterfaceId, MultiPointsDelineation.EventsId)> _
Public Class MultiPointsDelineation
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The three GUIDs passed to ComClass give the COM class, its interface and its event interface
    ''' fixed identities; changing any of them makes COM see a different class, so existing
    ''' registrations no longer match.
    ''' </summary>
    Public Const ClassId As String = "A7F14AC4-3A22-42F0-9392-B96BA1693892"
    Public Const InterfaceId As String = "B984ACB4-F63A-40A7-AD56-68EEF7E42254"
    Public Const EventsId As String = "23BFE492-6304-4126-9451-46A51BDD627C"
#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook; every later member reaches the document, status bar and focus
    ''' map through it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Captured from the focus map on each click; the worker uses the map to restore selections and
    ''' the view to zoom, so MultiPointsDelineationWk needs OnClick to have run first.
    ''' </summary>
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnClick and used again inside the worker, so calling MultiPointsDelineationWk
    ''' without a prior OnClick leaves it Nothing.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Holds the compiled-help path built in OnCreate and is passed to the layer dialog as its help
    ''' topic.
    ''' </summary>
    Private m_helpTopic As String
    ''' <summary>
    ''' Number of cells a point lying on NoData may be moved to reach a stream cell; read from
    ''' config on every click, defaulting to 6, and multiplied by the flow direction cell size to
    ''' get a map-unit radius.
    ''' </summary>
    Private m_snapToleranceNumCells As Integer

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration hook that adds the class to the ArcMap commands component category so
    ''' ArcMap lists it among its commands; Unreg removes it again when the assembly is
    ''' unregistered.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    Public Shared Sub Reg(ByVal regKey As String)

        '   'Register and unregister the Command Class as a Menu Command
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)

    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)


    End Sub

#End Region

    ''' <summary>
    ''' Only builds the general utilities helper; all ArcMap-dependent state waits for OnCreate
    ''' because no application hook exists yet.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_utilsGen = New ApFramework9.ApUtilsGen
        Try
        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap calls this once with the application hook before the command is used.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            ' A hook that is not an ArcMap application leaves caption, help and config unset and
            ' m_app Nothing, so a later OnClick fails inside its own catch and only shows the
            ' activation warning.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)

                'Get the mxdocument
                m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

                Dim serverName As String
                Dim versionName As String


                ' The hydro config object is created once here and reused by the worker to read
                ' and restore the input selection.
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                'set the commands properties
                m_caption = "Delineate from Multiple Inlets and Outlets"
                m_category = "ArcHydroNet"
                m_message = "Delineation from multiple inlets and outlets"
                m_toolTip = "Delineation from multiple inlets and outlets"
                m_name = "Delineation from multiple inlets and outlets"  'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")


                m_helpFile = ApConfig.helpFileName
                m_helpID = 173

                ' The help topic is looked up under the MultiPointsDelineation function entry, and
                ' an empty result falls back to the caption. Example: with no entry, the topic
                ' becomes ::/ARCHYDRO_rtf/Delineate_from_Multiple_Inlets_and_Outlets after
                ' trimming and replacing spaces with underscores.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), "MultiPointsDelineation", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic), "")  ''Common Logic to get the function Help key from the config file
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1L)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Entry point from the ArcMap button. It refreshes the document, map and view references each
    ''' time so the current focus map is used, stops if the document is unsaved, and checks the
    ''' Spatial Analyst license. It then loads the snap tolerance and runs the delineation with
    ''' messages enabled.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Dim bsaved As Boolean
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' IsDocumentSaved shows the given prompt; a False result stops the command before any
            ' layer work starts.
            bsaved = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False)
            If bsaved = False Then Exit Sub

            '- check for the spatial analyst extension license
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()

            ' The snap tolerance is read from a different function entry
            ' (DelineatefromMultipleInletsOutlets) than the help topic.
            Dim valString As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), "DelineatefromMultipleInletsOutlets", "SnapToleranceNumCells", "")
            ' Two fallbacks bring the value to 6: an empty string when the config file or key is
            ' missing, and any non-numeric text such as abc. A value like 4 passes through to CInt
            ' unchanged.
            valString = IIf(valString = "", 6, valString)  'if either config file does not exist or no default snap value specified
            valString = IIf(IsNumeric(valString), valString, 6) ' If not numeric than set to 6, 6 default for # cells to snap
            m_snapToleranceNumCells = CInt(valString)

            '- set the hour glass pointer
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Argument 0 means not silent, so the result message box is shown.
            MultiPointsDelineationWp(0)
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1L)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Declares the layers and fields the command needs, lets the framework resolve them against
    ''' the map, then runs the worker and reports its outcome. silent = 0 shows the final message,
    ''' and any other value suppresses the result boxes. Thrown errors are still shown by the catch.
    ''' </summary>
    Private Sub MultiPointsDelineationWp(ByVal silent As Integer)
        Try
            Dim StreamLayer As ApLayer
            Dim Watershed As ApLayer
            Dim WatershedPoint As ApLayer

            Dim networkFeature As ApLayer
            Dim pointFeature As ApLayer
            Dim pointOut As ApLayer
            Dim fields As ApFields
            Dim field As ApField
            Dim layer As ApLayer
            Dim layers As ApLayers
            Dim apColl As dCollection
            Dim apErr As ApError


            Dim InputPointDrainIDField As ApField
            Dim InputPointNameField As ApField
            Dim InputPointDescriptionField As ApField
            Dim InputPointSnapOnField As ApField

            Dim OutputPointHydroIDField As ApField
            Dim OutputPointDrainIDField As ApField
            Dim OutputPointNameField As ApField
            Dim OutputPointDescriptionField As ApField
            Dim OutputPointSourceType As ApField

            Dim errString As String
            Dim errMidString As String
            Dim msgString As String
            Dim functOK As Boolean
            Dim silentStringNum As Long
            Dim silentInt As Long

            ' Without the framework's program manager, no layer resolution or config lookup is
            ' possible, so the command stops here.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            '- set the debug flag
            Dim apDebug As Integer = CInt(IIf(ApConfig.apProgMgr.iProgDebug = ApFramework9.ApDebugConstants.apDebugOff, ApFramework9.ApDebugConstants.apDebugOff, ApFramework9.ApDebugConstants.apDebugOn))

            Dim terrainMode As Integer = 0

            Dim featCount As Long
            ' Each entry is keyed by its tag name, and the worker later fetches layers by these
            ' exact tags (FlowDirGrid, StreamGrid, PointSource, Watershed, WatershedPoint).
            ' Renaming a tag here requires the same change there.
            layers = New ApFramework9.ApLayers
            ' The three inputs are created with apNoOverwrite, and the worker only reads them.
            layer = layers.Create("FlowDirGrid", True, ApFramework9.ApLayerType.apRasterLayer, _
                                    ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, _
                                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                    ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            layers.Add(layer, CType(layer, ApLayer).TagName)

            layer = layers.Create("StreamGrid", True, ApFramework9.ApLayerType.apRasterLayer, _
                                    ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, _
                                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                    ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            layers.Add(layer, layer.TagName)


            ''- Point Source
            layer = layers.Create("PointSource", True, ApFramework9.ApLayerType.apFeatureLayer, _
                                     ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, _
                                     ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                     ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            ' PointSource is the input layer. Its SNAPON field decides in the worker whether a
            ' point off the stream raster may be moved, and SRCTYPE separates inlets from outlets.
            layers.Add(layer, layer.TagName)

            fields = CType(layer, ApLayer).Fields
            field = fields.Create("NAME", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 25, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("DESCRIPTION", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 25, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("SRCTYPE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("SNAPON", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)


            ''- Watershed
            layer = layers.Create("Watershed", False, ApFramework9.ApLayerType.apFeatureLayer, _
                                     ApFramework9.ApLayerCreation.apMustOverwrite, Nothing, _
                                     ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, _
                                     ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            ' Watershed and WatershedPoint use apMustOverwrite, unlike the three inputs, and
            ' receive the features written by the worker.
            layers.Add(layer, layer.TagName)
            fields = CType(layer, ApLayer).Fields
            ' HYDROID on the polygon is read back after storing and copied into each new point's
            ' DRAINID.
            field = fields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)

            ''- Watershed Point
            layer = layers.Create("WatershedPoint", False, ApFramework9.ApLayerType.apFeatureLayer, _
                                     ApFramework9.ApLayerCreation.apMustOverwrite, Nothing, _
                                     ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                     ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            layers.Add(layer, layer.TagName)
            fields = CType(layer, ApLayer).Fields
            ' DRAINID doubles as a status flag: the worker writes -99 into each new point and
            ' later replaces it with the watershed HYDROID. ONRIVER records whether the point
            ' started on a StreamGrid data cell.
            field = fields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("DRAINID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("NAME", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 25, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("DESCRIPTION", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 25, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("SRCTYPE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("ONRIVER", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)

            ''delineate stream segments
            apColl = New dCollection
            ' The collection carries dialog settings keyed by framework resource strings: title,
            ' help file and topic, the verify flag, the map name and the config node.
            apColl.Add(Me.m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            apColl.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName)) ''db tools help file
            apColl.Add(Me.m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            apColl.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify)) ''un-registered raster grid
            apColl.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            apColl.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))
            ' The returned collection replaces the request. Item 0 holds the resolved layers, and
            ' item 1 holds an ApError when resolution did not complete.
            apColl = ApConfig.apProgMgr.GetApLayersByCollection(layers, apColl)

            ' A Nothing collection means the framework could not process the request at all.
            If apColl Is Nothing Then
                errString = "Problem with input themes.  Operation cancelled!"
                Dim err1 As New System.ApplicationException(errString)
                Throw err1
            End If

            layers = apColl.GetValue(0)
            ' When layers is Nothing, a user cancel ends quietly and any other error is thrown
            ' with its text prefixed. If no error object is present either, nothing further
            ' happens and no message appears.
            If layers Is Nothing Then
                apErr = apColl.GetValue(1)
                If Not apErr Is Nothing Then
                    errString = "Problem with input themes.  Operation cancelled!"
                    If apErr.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        errString = apErr.toString & " " & errString
                        Dim err1 As New System.ApplicationException(errString)
                        Throw err1
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' An empty but non-null layer set is treated as an input failure.
                If layers.Count = 0 Then
                    errString = "Problem with input layers,Operation cancelled!"
                    Dim err1 As New System.ApplicationException(errString)
                    Throw err1
                End If

                ' Only msgString is filled by the worker, and it receives the success text shown
                ' below.
                silentInt = MultiPointsDelineationWk(layers, m_caption, featCount, silentStringNum, msgString)
                ' ApCancel, meaning the user declined to process all features, shows nothing, and
                ' success shows the worker's message. The worker rethrows real failures, so those
                ' arrive in the catch below rather than in the else branch.
                If silentInt <> ApFramework9.ApErrorCode.ApCancel Then
                    If silentInt = ApFramework9.ApErrorCode.ApSuccess Then
                        If silent = 0 Then MsgBox(msgString, MsgBoxStyle.Information, Me.m_caption)
                    Else
                        If silent = 0 Then MsgBox("Error occurred while delineating at multiple inlet/outlet point(s)!", MsgBoxStyle.Information, Me.m_caption)
                    End If
                End If
            End If

        Catch ex As System.Exception
            ' Every failure, including the worker's rethrown exceptions, ends here as one
            ' information box, so nothing propagates back to ArcMap.
            MsgBox(ex.Message, MsgBoxStyle.Information, Me.m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Returns ApSuccess on success and ApCancel when the user declines to process an
    ''' unselected layer. Any other failure is thrown after the edit session has been stopped
    ''' without saving.
    ''' </summary>
    Public Function MultiPointsDelineationWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String, ByRef totalFeatures As Long, ByRef processedFeatures As Long, ByRef msgReturn As String) As Long

        ' Starts as success. Only the cancel path and the catch change it, and the catch rethrows,
        ' so callers see ApSuccess, ApCancel or an exception.
        MultiPointsDelineationWk = ApFramework9.ApErrorCode.ApSuccess
        Dim inFeatureCursor As IFeatureCursor
        Dim count1 As Long
        ' Records whether StartEditing ran, so the catch only aborts an edit session this call
        ' opened.
        Dim startedEditing As Boolean = False

        Try
            Dim Watershed As ApLayer

            Dim networkFeature As ApLayer
            Dim pointFeatureLayer As ApLayer
            Dim pointSnappedLayer As ApLayer
            Dim watershedLayer As ApLayer
            Dim wsPointLayer As ApLayer
            Dim selectionSet As ISelectionSet
            Dim reSelect As Boolean
            Dim pWatershedP As ApLayer

            Dim flowDirLayer As IGeoDataset
            Dim flowDirGridDataset As IGeoDataset
            Dim flowDirRasterLayer As IRasterLayer
            Dim pointFeatureClass As IFeatureClass

            Dim ptFeatureLayer As IFeatureLayer
            Dim wsFeatureClass As IFeatureClass
            Dim wsFeatureLayer As IFeatureLayer
            Dim wsPtFeatureClass As IFeatureClass
            Dim wsPtFeatureLayer As IFeatureLayer
            Dim InputPointDrainIDField As ApField
            Dim InputPointNameField As ApField
            Dim InputPointDescriptionField As ApField
            Dim InputPointSnapOnField As ApField

            Dim OutputPointHydroIDField As ApField
            Dim OutputPointDrainIDField As ApField
            Dim OutputPointNameField As ApField
            Dim OutputPointDescriptionField As ApField
            Dim OutputPointOnRiverField As ApField
            Dim OutputPointSourceType As ApField

            Dim nCellSize As Double
            Dim maxAccumulation As Long
            Dim errString As String
            Dim resString As String
            Dim msgString As String
            Dim msgResult As Long
            Dim functOK As Boolean
            Dim selStr As String
            Dim retStr As String
            Dim drainageArea As Double

            Dim wSName As String

            Dim InputPointSourceNameField As Long
            Dim InputPointSourceDescriptionField As Long
            Dim InputPointSnapOnFld As Long
            Dim InputPointSourceTypeFld As Long

            Dim OutputPointHydroIDFld As Integer
            Dim OutputPointNameFld As Long
            Dim OutputPointDescriptionFld As Long
            Dim OutputPointDrainIDFld As Integer
            Dim OutputSourceTypeFld As Integer

            Dim ExtractPoint As IPoint
            Dim flowDirRasterLayer1 As IRasterLayer
            Dim flowDirRasterIdentify As IIdentify
            Dim pRasterIdentifyObj As IRasterIdentifyObj
            Dim pResultArray As IArray
            Dim snapGrid As IGeoDataset
            Dim PhysicalCellSize As Double
            Dim buffer As Double
            Dim inRec As Integer ' 1=in watershed coverage
            Dim ligneOnPoint As IPoint
            Dim antiSnap As Boolean
            Dim sourceType As String
            Dim workspace As IWorkspace
            Dim newFeature As IFeature
            Dim resultG As IGeometry
            Dim newPointFeature As IFeature

            ' Source Point Source 
            Dim iPointDescField As Long
            Dim iPointNameField As Long
            Dim iPointSrcTypeField As Long
            Dim iPointSourceType As Long
            Dim iPointSnapOnField As Long

            'Watershed Output
            Dim iWSHydroIDFld As Long
            Dim iWSDescriptionFld As Long
            Dim iWSNameFld As Long

            'Point Output
            Dim iSrcWSHydroIDFld As Long
            Dim iWSPointDrainIDFld As Long
            Dim iWSPointNameFld As Long
            Dim iWSPointDescriptionFld As Long
            Dim iWSPointSrcFld As Long
            Dim iWSPointOnRiverFld As Long
            Dim OnRiverFld As Long
            Dim PtFld As Long
            Dim DAFld As Long

            Dim pointHydroIDFld As Long
            Dim pointDAFld As Long

            Dim ptFeature As IFeature
            Dim wsFeature As IFeature
            Dim wsPtFeature As IFeature
            Dim deLigne As ILine
            Dim wsEnv As IEnvelope

            '- Get the flow dir grid theme

            pointFeatureLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            ' pointFeatureLayer holds the FlowDirGrid layer and pointSnappedLayer the StreamGrid
            ' layer. The identify and snapping below use the StreamGrid raster, while flowDirLayer
            ' supplies the cell size and the flow direction for delineation.
            pointSnappedLayer = apLayers.GetApLayerByTagName("StreamGrid")
            flowDirRasterLayer1 = CType(pointSnappedLayer.pLayer, IRasterLayer)
            flowDirRasterIdentify = CType(flowDirRasterLayer1, IIdentify)
            snapGrid = CType(flowDirRasterLayer1.Raster, IGeoDataset)
            flowDirRasterLayer = CType(pointFeatureLayer.pLayer, IRasterLayer)
            flowDirLayer = CType(flowDirRasterLayer.Raster, IGeoDataset)
            '*************   Point Input layer
            networkFeature = apLayers.GetApLayerByTagName("PointSource")
            ' The feature class behind PointSource; field indexes for reading input values come
            ' from it.
            ptFeatureLayer = CType(networkFeature.pLayer, IFeatureLayer)
            pointFeatureClass = ptFeatureLayer.FeatureClass

            ' -Source watershed
            pWatershedP = apLayers.GetApLayerByTagName("Watershed")
            wsFeatureLayer = CType(pWatershedP.pLayer, IFeatureLayer)
            wsFeatureClass = wsFeatureLayer.FeatureClass
            ' - Output WatershedPoint
            wsPointLayer = apLayers.GetApLayerByTagName("WatershedPoint")
            wsPtFeatureLayer = CType(wsPointLayer.pLayer, IFeatureLayer)
            wsPtFeatureClass = wsPtFeatureLayer.FeatureClass
            ' -
            OutputPointDrainIDField = wsPointLayer.Fields.GetApFieldByTagName("DRAINID")
            OutputPointNameField = wsPointLayer.Fields.GetApFieldByTagName("NAME")
            OutputPointDescriptionField = wsPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            OutputPointOnRiverField = wsPointLayer.Fields.GetApFieldByTagName("ONRIVER")
            OutputPointSourceType = wsPointLayer.Fields.GetApFieldByTagName("SRCTYPE")
            OutputPointNameFld = wsPtFeatureClass.FindField(OutputPointNameField.Name)
            OutputPointDescriptionFld = wsPtFeatureClass.FindField(OutputPointDescriptionField.Name)

            '- Get the Input point theme fields collection
            InputPointNameField = networkFeature.Fields.GetApFieldByTagName("NAME")
            InputPointDescriptionField = networkFeature.Fields.GetApFieldByTagName("DESCRIPTION")
            InputPointSnapOnField = networkFeature.Fields.GetApFieldByTagName("SNAPON")

            '- Get the field objects that are required
            InputPointSourceTypeFld = pointFeatureClass.FindField("SRCTYPE")
            ' Only SRCTYPE is mandatory on the input class. A missing NAME or DESCRIPTION gives
            ' index -1 and is skipped when copying.
            If InputPointSourceTypeFld = -1 Then
                errString = "Could not find an integer field 'Type' to identify inlets and outlets in the layer " & networkFeature.Name & ",Operation cancelled!"
                Dim err1 As New System.ApplicationException(errString)
                Throw err1
            End If

            InputPointSourceNameField = pointFeatureClass.FindField(InputPointNameField.Name)
            InputPointSourceDescriptionField = pointFeatureClass.FindField(InputPointDescriptionField.Name)
            InputPointSnapOnFld = pointFeatureClass.FindField(InputPointSnapOnField.Name)

            m_mousecursor.SetCursor(2)

            ' An empty return string signals success. The call also fills the cursor over the
            ' features to process, their count, the current selection set and reSelect, which is
            ' True when nothing was selected.
            selStr = m_apConfigHydro.GetSelectionFeatureLayer(ptFeatureLayer, inFeatureCursor, count1, selectionSet, reSelect)
            If selStr <> "" Then
                errString = "Could not get the selection set for " & networkFeature.Name & ",Operation cancelled!"
                Dim err1 As New System.ApplicationException(errString)
                Throw err1
            End If

            ' With no selection the cursor covers all features, so the user must confirm. Cancel
            ' returns ApCancel before any edit session exists, leaving nothing to undo.
            If reSelect Then
                msgResult = MsgBox("There are no selected features in the layer " & networkFeature.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, Me.m_caption)
                If msgResult = MsgBoxResult.Cancel Then
                    MultiPointsDelineationWk = ApFramework9.ApErrorCode.ApCancel
                    Exit Function
                End If
            End If
            'now find number of received features that were selected and loop or just do all
            m_mousecursor.SetCursor(2)

            m_app.StatusBar.Message(0) = "Delineating from multiple inlets and outlets..."
            Dim dataset As IDataset
            dataset = wsPtFeatureClass
            workspace = dataset.Workspace

            ' The WatershedPoint class is prepared for versioned editing before the session starts
            ' on its workspace.
            m_utilsGen.Try2RegisterAsVersioned(dataset, True)

            ' The edit session is opened on the workspace of the output point class. The new points
            ' and the polygon are created inside this one operation.
            ApConfig.Editor.StartEditing(workspace)
            ' Set right after StartEditing, so a failure in StartOperation or later still triggers
            ' the abort in the catch.
            startedEditing = True
            ApConfig.Editor.StartOperation()

            'Snap points to stream, then delineate;
            Dim enviProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
            enviProps = CType(flowDirLayer, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
            ' The larger of the mean X and Y cell sizes is used, so non-square cells get the wider
            ' dimension. Example: cells of 30 by 25 give 30.
            nCellSize = CDbl(IIf(enviProps.MeanCellSize.X > enviProps.MeanCellSize.Y, enviProps.MeanCellSize.X, enviProps.MeanCellSize.Y))
            Dim pointHydroID As Long

            ' Search radius in map units. Example: with cell size 30 and the default of 6 cells, a
            ' point may move up to 180 units.
            buffer = nCellSize * m_snapToleranceNumCells

            ' Each feature from the cursor produces exactly one WatershedPoint row.
            newFeature = inFeatureCursor.NextFeature()
            While Not newFeature Is Nothing
                ' inRec is reset for each point and becomes 1 only when the identify finds data
                ' under it; its final value is stored in ONRIVER.
                inRec = 0
                ligneOnPoint = CType(newFeature.Shape, IPoint)
                ExtractPoint = ligneOnPoint
                ' Identify runs on a copy of the shape against the StreamGrid layer, and the first
                ' result's MapTip text is compared with NoData.
                pResultArray = flowDirRasterIdentify.Identify(newFeature.ShapeCopy)
                If Not pResultArray Is Nothing Then
                    pRasterIdentifyObj = pResultArray.Element(0)
                    ''if cell location is noDATA then the value = 0, else value = 1
                    If pRasterIdentifyObj.MapTip <> "NoData" Then
                        inRec = 1
                    End If
                End If

                ' Snapping to a stream cell happens only for points on NoData whose SNAPON is 1;
                ' points already on data, or with snapping off, keep their location. inRec is
                ' handed to SnapToGrid as well, so ONRIVER takes whatever value it holds
                ' afterwards.
                If inRec = 0 And newFeature.Value(InputPointSnapOnFld) = 1 Then ' point on NoData with snapping switched on
                    ExtractPoint = ApFunctions.SnapToGrid(ligneOnPoint, snapGrid, buffer, inRec)
                End If
                ' Every point, snapped or not, is then moved to the center of its StreamGrid cell,
                ' so its position matches a single cell when the points are rasterized.
                ExtractPoint = ApConfig.apProgMgr.pUtils.SnapToCellCenter(ExtractPoint, CType(snapGrid, ESRI.ArcGIS.Geodatabase.IRaster))

                newPointFeature = wsPtFeatureClass.CreateFeature
                newPointFeature.Shape = ExtractPoint

                ' Concatenating with an empty string turns a Null name into an empty string before
                ' assignment.
                If OutputPointNameFld > -1 And InputPointSourceNameField > -1 Then newPointFeature.Value(OutputPointNameFld) = "" & newFeature.Value(InputPointSourceNameField)

                '- Copies the SOURCE POINT DESCRIPTION Values to the output DESCRIPTION fields
                If OutputPointDescriptionFld > -1 And InputPointSourceDescriptionField > -1 Then
                    newPointFeature.Value(OutputPointDescriptionFld) = "" & newFeature.Value(InputPointSourceDescriptionField)
                End If
                newPointFeature.Value(newPointFeature.Fields.FindField(OutputPointOnRiverField.Name)) = inRec
                ' Following stores the type of point it was
                sourceType = "" & newFeature.Value(InputPointSourceTypeFld)
                ' A Null or text SRCTYPE is not numeric and is stored as 0; Null arrives here as
                ' an empty string through the concatenation above. A numeric value is copied as it
                ' is.
                If IsNumeric(sourceType) Then
                    newPointFeature.Value(newPointFeature.Fields.FindField(OutputPointSourceType.Name)) = newFeature.Value(InputPointSourceTypeFld)
                Else
                    newPointFeature.Value(newPointFeature.Fields.FindField(OutputPointSourceType.Name)) = 0
                End If
                ' -99 marks points written in this run that still need a watershed. Both later
                ' queries select on it, and the final loop replaces it.
                newPointFeature.Value(newPointFeature.Fields.FindField(OutputPointDrainIDField.Name)) = -99
                newPointFeature.Store()

                newFeature = inFeatureCursor.NextFeature()
            End While
            ' The cursor is released and cleared so the Finally block does not release it a second
            ' time; the variable is reused for the update loop below.
            If Not inFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(inFeatureCursor)
                inFeatureCursor = Nothing
            End If
            'Create all the delineation points for junction and outlet points only and then outlet points
            Dim snapPoints As ESRI.APWR.ApHydro.ArcHydroOp
            snapPoints = New ESRI.APWR.ApHydro.ArcHydroOp
            Dim extractOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp
            extractOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOpClass
            Dim pQf As IQueryFilter
            pQf = New QueryFilter
            ' This first query is only a guard: at least one new point must have the outlet source
            ' type, otherwise the run aborts and the session is discarded.
            pQf.WhereClause = "SRCTYPE = " & CType(ApFramework9.ApSrcTypeConstants.apOutlet, Integer) & " and DRAINID = -99 "
            Dim fcDescriptor1 As ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor
            fcDescriptor1 = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor
            ' The descriptor exposes the filtered points as a geodataset whose values come from
            ' SRCTYPE.
            fcDescriptor1.Create(wsPtFeatureClass, pQf, "SRCTYPE")
            If fcDescriptor1.FeatureClass.FeatureCount(pQf) < 1 Then
                errString = "No outlet points found (SrcType=0)!"
                Dim ex1 As New System.ApplicationException(errString)
                Throw ex1
            End If

            ' The second descriptor includes every -99 point, inlets and outlets alike, and that
            ' set is what the delineation receives.
            pQf.WhereClause = "DRAINID = -99 "
            fcDescriptor1 = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor
            fcDescriptor1.Create(wsPtFeatureClass, pQf, "SRCTYPE")
            Dim wsPointMasked As IGeoDataset
            wsPointMasked = CType(fcDescriptor1, IGeoDataset)
            Dim deLine As IArray
            Dim pGeomPt As IGeometry
            'Now get geometry of the points on stream cells and create Watershed
            pGeomPt = snapPoints.WatershedDelineateForPoints(workspace, wsPointMasked, flowDirLayer, retStr)
            ' The descriptor's COM object is released as soon as the delineation returns.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(fcDescriptor1)
            fcDescriptor1 = Nothing
            ' A Nothing geometry aborts the run, and the catch discards the points already created
            ' in this session.
            If pGeomPt Is Nothing Then
                errString = "Watershed could not be delineated from the outlet points!"
                Dim ex1 As New System.ApplicationException(errString)
                Throw ex1
            End If

            resultG = pGeomPt
            'First, create a Watershed polygon
            wsFeature = wsFeatureClass.CreateFeature
            ' One polygon is created for the whole run, however many inlets and outlets were
            ' given.
            wsFeature.Shape = resultG
            wsFeature.Store()

            'Now loop through each point to write the watershed HydroID to DRAINID
            pQf = New QueryFilter
            ' The same -99 marker finds the rows created above, and each gets the stored polygon's
            ' HYDROID. Example: if the polygon holds HYDROID 512 after Store, each new point's
            ' DRAINID changes from -99 to 512.
            pQf.WhereClause = "DRAINID = -99 "
            inFeatureCursor = wsPtFeatureClass.Search(pQf, False)
            newPointFeature = inFeatureCursor.NextFeature
            While Not newPointFeature Is Nothing
                newPointFeature.Value(newPointFeature.Fields.FindField(OutputPointDrainIDField.Name)) = wsFeature.Value(wsFeature.Fields.FindField("HYDROID"))
                newPointFeature.Store()
                newPointFeature = inFeatureCursor.NextFeature
            End While


            ' Released before the session is saved, so no cursor from this function is still open
            ' on the edited class when StopEditing runs.
            If Not inFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(inFeatureCursor)
                inFeatureCursor = Nothing
            End If
            ' Closing the operation and saving commits the points, the polygon and the DRAINID
            ' updates together.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            ' When the user had a selection, it is handed back to the layer afterwards; when all
            ' features were processed, there is no selection to restore.
            If Not reSelect Then
                m_apConfigHydro.ReAssignSelectionSet(m_map, ptFeatureLayer, selectionSet)
            End If

            ' Returned through the ByRef parameter so the caller can show it.
            msgReturn = "Watershed delineated from inlet and outlet point(s)" ''db tools return string
            wsEnv = resultG.Envelope
            ' With asRatio True, the envelope is scaled by 1.2 about its center. Example: a 1000
            ' by 500 extent becomes 1200 by 600, leaving a margin around the polygon.
            wsEnv.Expand(1.2, 1.2, True)
            m_activeview.Extent = wsEnv
            m_activeview.Refresh() ''refresh map

        Catch ex As System.Exception

            ' Only a session this call opened and that is still in the editing state is aborted;
            ' StopEditing(False) discards every edit of the run.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The code is set before the rethrow, but callers receive the exception rather than
            ' this value.
            MultiPointsDelineationWk = ApFramework9.ApErrorCode.ApUnknownError
            Throw ex
        Finally
            ' Runs on success, cancel and failure, and releases any cursor still open, such as one
            ' interrupted during the DRAINID loop.
            m_activeview.Refresh()
            If Not inFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(inFeatureCursor)
                inFeatureCursor = Nothing
            End If
        End Try
    End Function

End Class

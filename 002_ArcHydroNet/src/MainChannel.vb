' Adds an ArcMap command that traces a main flow path on the flow direction grid for each selected
' watershed polygon and stores it as a polyline in the MainFlowPath feature class. OnClick checks
' the document and the license, then calls MainChannelWp, which declares the required layers and
' fields, lets the framework match them to map layers, and passes the matched set to
' MainChannelWk. MainChannelWk walks the drainage line network upstream to place a head point and
' grids the watershed of that point. It then hands that watershed to ComputeLFPUSGSMethod, which
' picks start cells on the watershed boundary and returns the longest cost-path polyline chosen by
' GetLongestGeometry. The fields m_app, m_map, m_activeview and m_mousecursor are set in OnCreate
' and OnClick and are read by the later steps. Edits are saved after each stored path, and the
' default raster environment is reset after each watershed.
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
''' <summary>
''' Summary description for MainChannel.
''' </summary>
<ComClass(MainChannel.ClassId, MainChannel.InterfaceId, MainChannel.EventsId)> _
Public Class MainChannel
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed COM identities that the ComClass attribute uses for the class, its default interface
    ''' and its events interface; changing any of them makes ArcMap see a different COM class, so
    ''' existing registrations no longer match.
    ''' </summary>
    Public Const ClassId As String = "774c21a1-a337-4ab5-8770-0e2b3547325c"
    Public Const InterfaceId As String = "7552f50f-ebfa-459a-a291-5d1f5c1de71d"
    Public Const EventsId As String = "3435a840-56c6-46d3-b4b4-2df0c9c110dc"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap command
    ''' category, which is what lets ArcMap offer it as a command.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register and unregister the Class to add the Category to the control's Component Category.
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Runs at COM unregistration and removes the class from the same ArcMap command category,
    ''' undoing Reg.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Register and unregister the Class to add the Category to the control's Component Category.
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
    ''' <summary>
    ''' Host application, set in OnCreate only when the hook is an ArcMap application; the document,
    ''' status bar, window handle and help context are all reached through it.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Re-read from m_app on each click, so a document opened after OnCreate is the one processed.
    ''' </summary>
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Focus map at click time; its name goes to the layer-matching step and it is used to put the
    ''' watershed selection back afterwards.
    ''' </summary>
    Private m_map As IMap
    ''' <summary>
    ''' Same object as m_map seen as an active view, refreshed once processing ends.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created on each click; cursor 2 is set again before long steps because other code may change
    ''' the cursor in between.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Hydro configuration helper built in OnCreate; it supplies the watershed features to process
    ''' and puts the original selection back afterwards.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' General framework utilities, used here to try to register the MainFlowPath dataset as
    ''' versioned before editing starts.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Help topic path built in OnCreate and handed to the layer-matching dialog.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' Nothing is built here; all setup waits for OnCreate, where the hook is known.
    ''' </summary>
    Public Sub New()

        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap calls this with the application as hook. Only an IMxApplication hook sets m_app, the
    ''' configuration helper and the command texts; any other hook leaves them unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As System.Object)
        Try
            If TypeOf (hook) Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                m_caption = "Main Flow Path"
                m_category = "ArcHydroNet"
                m_message = "Main Flow Path"
                m_toolTip = "Main Flow Path"
                m_name = "Main Flow Path"
                m_helpFile = ApConfig.helpFileName
                m_helpID = 210
                ' Reads the help topic from the MainFlowPath section of the configuration, using
                ' the resource key for help topics.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MainFlowPath", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
                ' An empty configured topic falls back to the caption.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Turns the topic into a path inside the help file by trimming it and replacing
                ' spaces with underscores; the caption "Main Flow Path" gives
                ' "::/ARCHYDRO_rtf/Main_Flow_Path".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Entry point when the user clicks the command: refreshes the map references, stops unless the
    ''' document is saved, checks the Spatial Analyst license and runs the workflow with messages
    ''' shown.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' Document and map are taken fresh on each click because the user may have switched
            ' documents or focus maps since OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' The utility gets the prompt and the caption to show; a False result ends the click
            ' before any layer is touched.
            If (ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False)) = False Then Return

            ' Checked before any layer work, because the computation depends on Spatial Analyst
            ' hydrology, distance and surface tools.
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Zero means not silent, so MainChannelWp shows the message returned by the
            ' computation.
            MainChannelWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Declares every layer and field the computation needs, lets the framework match them to map
    ''' layers, then runs MainChannelWk on the matched set. When silent is zero, a non-empty message
    ''' from MainChannelWk is shown; errors raised here are shown in a box titled with this method's
    ''' name.
    ''' </summary>
    Private Sub MainChannelWp(ByVal silent As Integer)
        Dim msgReturn As String
        Dim bRT As Long
        Dim apReFormatTheme As ApFramework9.ApLayers
        Dim aField As ApFramework9.ApField
        Dim aFields As ApFramework9.ApFields
        Dim dlAFs As ApFramework9.dCollection
        Dim apLayers As ApFramework9.ApLayers
        Dim apLayer As ApFramework9.ApLayer
        Dim tempStr As String
        Try

            ' Every later step goes through the shared program manager, so without it nothing can
            ' run.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return
            End If
            ' Each requirement is stored under its tag name; MainChannelWk later looks up layers
            ' and fields by these same tags, so renaming a tag here breaks that lookup.
            apLayers = New ApFramework9.ApLayers
            apLayer = apLayers.Create("Watershed", True, , , , esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple)

            apLayers.Add(apLayer, apLayer.TagName)
            aFields = apLayer.Fields
            ' Fields marked apMustExist must already exist in the layer the user matches.
            aField = aFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)

            apLayer = apLayers.Create("WatershedPoint", True, , , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)

            apLayers.Add(apLayer, apLayer.TagName)
            aFields = apLayer.Fields
            aField = aFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)

            ' DrainageLine carries the network attributes: FROM_NODE and TO_NODE link reaches at
            ' junctions, and DRAINAREA ranks them during the upstream walk.
            apLayer = apLayers.Create("DrainageLine", True, , ApFramework9.ApLayerCreation.apCanAppendToFC, , esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple)

            apLayers.Add(apLayer, apLayer.TagName)
            aFields = apLayer.Fields
            aField = aFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)
            aField = aFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)
            aField = aFields.Create("FROM_NODE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)
            aField = aFields.Create("TO_NODE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)
            aField = aFields.Create("DRAINAREA", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble)
            aFields.Add(aField, aField.TagName)

            apLayer = apLayers.Create("Catchment", True, , , , esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple)

            apLayers.Add(apLayer, apLayer.TagName)
            aFields = apLayer.Fields
            ' The catchment HYDROID is declared AddIfNotExists rather than apMustExist.
            aField = aFields.Create("HYDROID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)

            ' The raw DEM, flow direction and flow accumulation grids are declared as raster
            ' layers; MainChannelWk reads each one's raster as a geodataset.
            apLayer = apLayers.Create("RawDEM", True, ApFramework9.ApLayerType.apRasterLayer, , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("FlowDirGrid", True, ApFramework9.ApLayerType.apRasterLayer, , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("FlowAccGrid", True, ApFramework9.ApLayerType.apRasterLayer, , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)

            ' MainFlowPath must already exist as a polyline layer. Its HYDROID and DRAINID fields
            ' are declared with AddIfNotExists.
            apLayer = apLayers.Create("MainFlowPath", False, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apCanAppendToFC, , esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.TagName)
            aFields = apLayer.Fields
            aField = aFields.Create("HYDROID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)
            aField = aFields.Create("DRAINID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger)
            aFields.Add(aField, aField.TagName)

            ' Settings for the layer-matching step, each stored under a resource-string key:
            ' dialog title, help file and topic, a verify flag, map name and config node.
            dlAFs = New ApFramework9.dCollection
            dlAFs.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            dlAFs.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            dlAFs.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            dlAFs.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            dlAFs.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            dlAFs.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))
            ' The framework matches the declared layers to the map using these settings. The
            ' returned collection holds the matched ApLayers at index 0 and, when that is missing,
            ' an ApError at index 1.
            dlAFs = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dlAFs)
            If dlAFs Is Nothing Then
                tempStr = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(tempStr)
            End If
            apReFormatTheme = dlAFs.GetValue(0)
            If apReFormatTheme Is Nothing Then ' there was an error in reformatting the theme
                Dim returnApError As ApFramework9.ApError
                returnApError = dlAFs.GetValue(1)
                If Not returnApError Is Nothing Then
                    tempStr = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel ends quietly; any other error is put in front of the message
                    ' and raised to the handler below.
                    If returnApError.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        tempStr = returnApError.toString & " " & tempStr
                        Throw New ApplicationException(tempStr)
                    End If
                    Return
                End If
            Else ' continue with theme reformatted
                ' A matched set with no layers is treated as an error instead of being run.
                If apReFormatTheme.Count = 0 Then
                    tempStr = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(tempStr)
                End If
                ' The numeric result is not used here; only msgReturn decides what the user sees.
                bRT = MainChannelWk(apReFormatTheme, m_caption, msgReturn)
                If msgReturn <> "" And silent = 0 Then
                    MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "MainChannelWp")
        End Try
    End Sub

    ''' <summary>
    ''' Computes and stores one MainFlowPath feature per watershed, keyed by DRAINID, for the
    ''' selected watersheds or, if the user confirms, for all of them. It returns 20003 when the
    ''' raster environment cannot be set up and Nothing (zero) otherwise. The outcome reaches the
    ''' caller through msgReturn, which holds a success text, an error text, or an empty string
    ''' after a cancel.
    ''' </summary>
    Public Function MainChannelWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim pWorkspace As IWorkspace
        Dim pFeature As IFeature
        Dim pQueryFilter As IQueryFilter
        Dim pFeatureCursor As IFeatureCursor
        Dim pWatershedFeature As IFeature
        Dim pCatchmentFeature As IFeature
        Dim pPolygon As IPolygon
        Dim P20point As IPoint
        Dim pGeo As IGeometry
        Dim bHasBigNode As Boolean
        Dim iHydroID As Object
        Dim DrainID As Object
        Dim vDrainArea As Object
        Dim iFromJunction As Object
        Dim pMainflowPath As IFeatureClass
        Dim pMainflowPathFeatureLayer As IFeatureLayer
        Dim pWatershedFeatureLayer As IFeatureLayer
        Dim bSelSetMade As Boolean, pFrm As frmMainFlowPath
        Dim pSelSet As ISelectionSet
        Dim iSelectNum As Long
        Dim strSmallStreamThreshold As String
        Dim dCellSize As Double
        Dim pEnv As IRasterAnalysisEnvironment
        Dim pMFPCursor As IFeatureCursor
        Dim pQueryCursor As IFeatureCursor
        Dim pUpstreamCursor As IFeatureCursor
        Dim pDrainageFeatureCursor As IFeatureCursor
        Dim pDescriptor As IFeatureClassDescriptor
        Dim dSmallestDrAreaLnk As Double
        Dim lSmallestDrAreaLnk As Long
        Dim pFromPoint As IPoint
        Dim pLeftToRight As Boolean
        Dim dDistanceAlong As Double
        Dim dDistFromPoint As Double
        Dim bCommitEdits As Boolean
        ' Set only after StartEditing is called, so the Finally block never stops an edit session
        ' this method did not start.
        Dim startedEditing As Boolean = False
        Dim bLStatus As Boolean
        Dim bReturnSS As Boolean
        Dim rasterHelperClass As New RasterHelper
        Dim pGDBHelper As New GDBHelper
        ' Counts the reaches read from the current upstream query; it is reset to zero each time
        ' the walk moves one junction up.
        Dim iSameStreamID As Object = 0
        Dim pArcHydroOp As New ArcHydroOp


        Try
            Dim pWatershedLayer As ApFramework9.ApLayer
            Dim pWatershedsFC As IFeatureClass
            Dim pWatershedPointLayer As ApFramework9.ApLayer
            Dim pWatershedPointFeatureLayer As IFeatureLayer
            Dim pWatershedPointFC As IFeatureClass
            Dim pWatershedPointFeature As IFeature
            Dim pSelectionLayer As ApFramework9.ApLayer
            Dim pDrainageLineFeatureLayer As IFeatureLayer
            Dim pDrainageLineFC As IFeatureClass
            Dim pCatchmentLayer As ApFramework9.ApLayer
            Dim pCatchmentFeatureLayer As IFeatureLayer
            Dim pCatchmentFC As IFeatureClass
            Dim pMainflowPathLayer As ApFramework9.ApLayer
            Dim pRawDEMLayer As ApFramework9.ApLayer
            Dim pRawDEMRasterLayer As IRasterLayer
            Dim pRawDEMGeoDataset As IGeoDataset
            Dim pFlowDirLayer As ApFramework9.ApLayer
            Dim pFlowDirRasterLayer As IRasterLayer
            Dim pGeoFlowDir As IGeoDataset
            Dim pFlowAccLayer As ApFramework9.ApLayer
            Dim pFlowAccRasterLayer As IRasterLayer
            Dim pGeoFlowAcc As IGeoDataset
            Dim iFldDrainageLineFromNode, iFldDrainageLineToNode, iFldDrainageLineDrainArea, iFldDrainageLineDrainID As Long
            Dim sFldDrnFromNodeName, sFldDrnToNodeName As String
            Dim iFldWatershedPointDrainID, iFldWatershedHydroID, iFldMFPDrainID As Long
            Dim strFldWatershedPointDrainID, strFldCatchHydroID, strFldMFPDrainID As String
            Dim strSelResult As String
            Dim pTrackCancel As ITrackCancel

            ' Stays False until every watershed has finished; the Finally block passes it to
            ' StopEditing.
            bCommitEdits = False

            pWatershedLayer = apLayers.GetApLayerByTagName("Watershed")
            pWatershedFeatureLayer = pWatershedLayer.pLayer
            pWatershedsFC = pWatershedFeatureLayer.FeatureClass
            ' Field indexes are refreshed against the actual feature class so the index values
            ' read below point at the right columns.
            pWatershedLayer.Fields.UpdateFieldsIndex(pWatershedsFC)
            pWatershedPointLayer = apLayers.GetApLayerByTagName("WatershedPoint")
            pWatershedPointFeatureLayer = pWatershedPointLayer.pLayer
            pWatershedPointFC = pWatershedPointFeatureLayer.FeatureClass
            pWatershedPointLayer.Fields.UpdateFieldsIndex(pWatershedPointFC)


            ' The DrainageLine layer is held in pSelectionLayer; its FROM_NODE, TO_NODE, DRAINAREA
            ' and DRAINID fields drive the upstream walk.
            pSelectionLayer = apLayers.GetApLayerByTagName("DrainageLine")
            pDrainageLineFeatureLayer = pSelectionLayer.pLayer
            pDrainageLineFC = pDrainageLineFeatureLayer.FeatureClass
            pSelectionLayer.Fields.UpdateFieldsIndex(pDrainageLineFC)
            iFldDrainageLineFromNode = pSelectionLayer.Fields.GetApFieldByTagName("FROM_NODE").index
            ' The node fields' names are kept as well as their indexes, because the names go into
            ' where clauses.
            sFldDrnFromNodeName = pSelectionLayer.Fields.GetApFieldByTagName("FROM_NODE").Name
            iFldDrainageLineToNode = pSelectionLayer.Fields.GetApFieldByTagName("TO_NODE").index
            sFldDrnToNodeName = pSelectionLayer.Fields.GetApFieldByTagName("TO_NODE").Name
            iFldDrainageLineDrainArea = pSelectionLayer.Fields.GetApFieldByTagName("DRAINAREA").index

            pCatchmentLayer = apLayers.GetApLayerByTagName("Catchment")
            pCatchmentFeatureLayer = pCatchmentLayer.pLayer
            ' Catchment fields are not re-indexed; only the HYDROID field name is used, in a where
            ' clause.
            pCatchmentFC = pCatchmentFeatureLayer.FeatureClass

            pMainflowPathLayer = apLayers.GetApLayerByTagName("MainFlowPath")
            pMainflowPathFeatureLayer = pMainflowPathLayer.pLayer
            pMainflowPath = pMainflowPathFeatureLayer.FeatureClass
            pMainflowPathLayer.Fields.UpdateFieldsIndex(pMainflowPath)

            pRawDEMLayer = apLayers.GetApLayerByTagName("RawDEM")
            pRawDEMRasterLayer = pRawDEMLayer.pLayer
            ' Each raster layer's raster is used as a geodataset for the Spatial Analyst
            ' operations.
            pRawDEMGeoDataset = pRawDEMRasterLayer.Raster

            pFlowDirLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            pFlowDirRasterLayer = pFlowDirLayer.pLayer
            pGeoFlowDir = pFlowDirRasterLayer.Raster

            pFlowAccLayer = apLayers.GetApLayerByTagName("FlowAccGrid")
            pFlowAccRasterLayer = pFlowAccLayer.pLayer
            pGeoFlowAcc = pFlowAccRasterLayer.Raster

            ' Keys that link the layers: a watershed's HYDROID equals the DRAINID of its watershed
            ' point and of its MainFlowPath features, and a drainage line's DRAINID is matched to
            ' a catchment's HYDROID.
            iFldWatershedPointDrainID = pWatershedPointLayer.Fields.GetApFieldByTagName("DRAINID").index
            strFldWatershedPointDrainID = pWatershedPointLayer.Fields.GetApFieldByTagName("DRAINID").Name
            iFldWatershedHydroID = pWatershedLayer.Fields.GetApFieldByTagName("HYDROID").index
            iFldDrainageLineDrainID = pSelectionLayer.Fields.GetApFieldByTagName("DRAINID").index
            strFldCatchHydroID = pCatchmentLayer.Fields.GetApFieldByTagName("HYDROID").Name
            iFldMFPDrainID = pMainflowPathLayer.Fields.GetApFieldByTagName("DRAINID").index
            strFldMFPDrainID = pMainflowPathLayer.Fields.GetApFieldByTagName("DRAINID").Name

            ' Checked once per watershed, so a cancel takes effect between watersheds, not during
            ' the raster steps.
            pTrackCancel = New CancelTracker

            m_mousecursor.SetCursor(2)
            ' Get Selected Features
            Dim pStatusBar As IStatusBar = m_app.StatusBar

            ' Returns a non-empty string on failure. Otherwise it yields a cursor over the
            ' features to process, their count, the current selection set, and bSelSetMade, which
            ' is True when the layer had no selection.
            strSelResult = m_apConfigHydro.GetSelectionFeatureLayer(pWatershedFeatureLayer, pFeatureCursor, iSelectNum, pSelSet, bSelSetMade)

            If strSelResult <> "" Then
                msgReturn = "Could not get the selection set for " & pWatershedLayer.Name & ",Operation cancelled!"
                Return Nothing
            End If
            If bSelSetMade = True Then
                Dim iResponse As Long
                iResponse = MsgBox("There are no selected features in the layer " & pWatershedLayer.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                ' 2 is the Cancel result of MsgBox; choosing it returns with an empty message, so
                ' nothing is shown.
                If iResponse = 2 Then 'User selected Cancel
                    msgReturn = ""
                    Return Nothing
                End If
            End If

            ' Threshold, in cells, of flow accumulation that counts as a stream, read from the
            ' MainFlowPath section of the configuration.
            strSmallStreamThreshold = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MainFlowPath", "SmallStreamThresholdNumCells")
            ' An empty or non-numeric stored value becomes 450; IIf returns an Object, so the
            ' number is stored back into the string as "450".
            strSmallStreamThreshold = IIf(strSmallStreamThreshold = "", 450, strSmallStreamThreshold)
            strSmallStreamThreshold = IIf(IsNumeric(strSmallStreamThreshold), strSmallStreamThreshold, 450)

            'Get extent
            pEnv = RasterHelper.SetNewDefaultEnvironment(pGeoFlowDir, msgReturn)
            ' A setup error returns 20003; the Finally block still runs, and the message reaches
            ' the caller.
            If Not (msgReturn = "") Then
                Return 20003
            End If

            ' Mean cell size of the flow direction grid; it scales the search buffer, the head
            ' point offset and the minimum path length below.
            dCellSize = RasterHelper.GetMeanCellSize(pGeoFlowDir, msgReturn)

            If Not (msgReturn = "") Then
                Return 20003
            End If
            Dim pSR As ISpatialReference = pGeoFlowDir.SpatialReference

            ' The form is given the threshold, the grid's spatial reference and the cell size, and
            ' is kept in a shared slot so it can be reached through ApConfigHydro.
            pFrm = New frmMainFlowPath(strSmallStreamThreshold, pSR, dCellSize)
            ApConfigHydro.FRM_MAINFLOWPATH = pFrm

            ' The dialog is modal, so the loop starts only after it closes. A cleared shared
            ' reference or the form's cancel flag ends the run with no message.
            ApConfigHydro.FRM_MAINFLOWPATH.ShowDialog()
            If (ApConfigHydro.FRM_MAINFLOWPATH Is Nothing) Then
                Return Nothing
            End If
            If (ApConfigHydro.FRM_MAINFLOWPATH.bCancel) Then
                Return Nothing
            End If

            ' The text entered on the form replaces the threshold and is written back to the
            ' configuration as the new default; it is converted to a number only when each
            ' watershed is computed.
            strSmallStreamThreshold = ApConfigHydro.FRM_MAINFLOWPATH.txtSmallThreshold.Text

            bReturnSS = ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MainFlowPath", "SmallStreamThresholdNumCells", strSmallStreamThreshold)

            Dim pDataset As IDataset


            m_mousecursor.SetCursor(2)
            ' Progress text is shown through the program manager; it is updated per feature inside
            ' the loop.
            ApConfig.apProgMgr.SetMsg("Computing main flow path...")
            ' Edits go to the workspace that holds the MainFlowPath feature class.
            pDataset = pMainflowPath
            Dim pTemporaryWorkspace As IWorkspace ' In this workspace all intermediate files are generated
            pWorkspace = pDataset.Workspace
            ' Check to see if dataset is versioned
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ' One edit session and one operation are opened before the loop; after each path is
            ' stored they are closed with saving and opened again.
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()

            Dim ifeatCount As Long
            ifeatCount = 0

            ' The first feature is fetched before the temporary workspace is built; the loop
            ' fetches the next one at its end.
            pWatershedFeature = pFeatureCursor.NextFeature

            Dim tmpPath As String
            tmpPath = System.IO.Path.GetTempPath()

            ' Intermediate outputs go into AHNetTemp.gdb in the user's temp folder, opened if
            ' present and created otherwise.
            pTemporaryWorkspace = ApConfig.apProgMgr.pUtils.Try2OpenOrCreateFileGDB(tmpPath, "AHNetTemp.gdb", m_app.hWnd, bLStatus)
            Dim pTemporaryFeatureDataset As IFeatureDataset
            ' A feature dataset named Layers holds the temporary classes; it is created when
            ' absent.
            pTemporaryFeatureDataset = ApConfig.apProgMgr.pUtils.GetDatasetByName(, , , "Layers", esriDatasetType.esriDTFeatureDataset, pTemporaryWorkspace)
            If pTemporaryFeatureDataset Is Nothing Then pTemporaryFeatureDataset = ApConfig.apProgMgr.pUtils.CreateDataset("Layers", pTemporaryWorkspace)
            Dim pHeadPointFC As IFeatureClass
            Dim sUniqueHeadPointName As String
            ' Unique names keep runs that share the temporary geodatabase from clashing. HeadPoint
            ' receives one point per watershed, used as the pour point for the grid watershed.
            sUniqueHeadPointName = ApConfig.apProgMgr.pUtils.GetUniqueFeatureClassName(pTemporaryFeatureDataset.Workspace, "HeadPoint")
            pHeadPointFC = ApConfig.apProgMgr.pUtils.CreateDatasetFeatureClass(pTemporaryFeatureDataset, sUniqueHeadPointName, pWatershedPointFC.FeatureType, esriGeometryType.esriGeometryPoint)
            Dim pBLfc As IFeatureClass
            Dim sUniqueBLName As String
            sUniqueBLName = ApConfig.apProgMgr.pUtils.GetUniqueFeatureClassName(pTemporaryFeatureDataset.Workspace, "BL")
            ' BL receives one boundary polyline per watershed, which ComputeLFPUSGSMethod turns
            ' into a grid.
            pBLfc = ApConfig.apProgMgr.pUtils.CreateDatasetFeatureClass(pTemporaryFeatureDataset, sUniqueBLName, esriFeatureType.esriFTSimple, esriGeometryType.esriGeometryPolyline)

            ' For each watershed: remove its old paths, find the head point by walking the
            ' drainage lines upstream, set the raster extent, grid the watershed of the head
            ' point, trace the path, cut it at the watershed point and save.
            Do While Not pWatershedFeature Is Nothing
                ' Reset per watershed: bHasBigNode starts True and is cleared when no drainage
                ' line touches the point; -999 in iHydroID means no catchment key is known.
                bHasBigNode = True
                iHydroID = -999
                pCatchmentFeature = Nothing
                ifeatCount = ifeatCount + 1
                m_mousecursor.SetCursor(2)
                ' The count shown is the running feature number out of the count returned with the
                ' selection.
                ApConfig.apProgMgr.SetMsg("Generating main flow path for feature " & ifeatCount & " of " & iSelectNum & "...")
                ' A cancel ends the run with an empty message; the Finally block stops editing
                ' without saving the current operation, while paths already saved for earlier
                ' watersheds stay.
                If Not pTrackCancel.Continue() Then
                    msgReturn = ""
                    Return Nothing
                End If

                ' The watershed's HYDROID is this watershed's key; a null value stops the whole
                ' run, not just this feature.
                DrainID = pWatershedFeature.Value(iFldWatershedHydroID)
                If IsDBNull(DrainID) Then
                    msgReturn = "HydroID is not assigned to the drainage feature!"
                    Return Nothing
                End If

                ' Remove the existing main flow paths for this drain id
                Dim pDrnQueryFilter As IQueryFilter
                pDrnQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                ' Deleting prior paths with the same DRAINID first means a rerun replaces paths
                ' instead of adding copies.
                pDrnQueryFilter.WhereClause = strFldMFPDrainID & " = " & DrainID & ""
                pMFPCursor = pMainflowPath.Search(pDrnQueryFilter, False)
                Dim pMFPFeature As IFeature
                pMFPFeature = pMFPCursor.NextFeature
                Do While Not (pMFPFeature Is Nothing)
                    pMFPFeature.Delete()
                    pMFPFeature = pMFPCursor.NextFeature
                Loop

                If Not pMFPCursor Is Nothing Then
                    Marshal.ReleaseComObject(pMFPCursor)
                    pMFPCursor = Nothing
                End If

                Dim pDrainageLineQueryFilter As IQueryFilter
                pDrainageLineQueryFilter = New QueryFilter
                ' Get the watershed point with the same drain id
                pDrainageLineQueryFilter.WhereClause = strFldWatershedPointDrainID & " = " & DrainID

                ' Only the first matching point is read; it is both the buffer centre below and
                ' the point where the finished path is cut.
                pQueryCursor = pWatershedPointFC.Search(pDrainageLineQueryFilter, False)
                pWatershedPointFeature = pQueryCursor.NextFeature

                ' Each cursor is released as soon as it is done rather than left to garbage
                ' collection.
                Marshal.ReleaseComObject(pQueryCursor)
                pQueryCursor = Nothing

                Dim pSpaFilter As ISpatialFilter
                Dim dBigBuffer As Double
                Dim pTopological As ITopologicalOperator
                Dim pDrainPoint As IPoint

                ' A half-cell buffer around the point catches drainage lines that reach it; with
                ' 30-unit cells the search radius is 15.
                dBigBuffer = 0.5 * dCellSize
                pSpaFilter = New SpatialFilter
                pTopological = pWatershedPointFeature.ShapeCopy
                pGeo = pTopological.Buffer(dBigBuffer)
                With pSpaFilter
                    .Geometry = pGeo
                    .GeometryField = "SHAPE"
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With

                pDrainageFeatureCursor = pDrainageLineFC.Search(pSpaFilter, False)
                pFeature = pDrainageFeatureCursor.NextFeature
                ' -999 marks that no drainage line was found. The loop keeps the OID and DRAINAREA
                ' of the line with the largest DRAINAREA; with areas 5, 12 and 8, the OID of the
                ' 12 line is kept.
                lSmallestDrAreaLnk = -999
                If Not pFeature Is Nothing Then
                    lSmallestDrAreaLnk = pFeature.OID
                    dSmallestDrAreaLnk = pFeature.Value(iFldDrainageLineDrainArea)
                End If
                Do While Not (pFeature Is Nothing)
                    vDrainArea = pFeature.Value(iFldDrainageLineDrainArea)
                    If CDbl(vDrainArea) > dSmallestDrAreaLnk Then
                        lSmallestDrAreaLnk = pFeature.OID
                        dSmallestDrAreaLnk = CDbl(vDrainArea)
                    End If
                    pFeature = pDrainageFeatureCursor.NextFeature()
                Loop
                If Not (pDrainageFeatureCursor Is Nothing) Then
                    Marshal.ReleaseComObject(pDrainageFeatureCursor)
                    pDrainageFeatureCursor = Nothing
                End If

                ' No drainage line near the point: bHasBigNode is cleared and the head point is a
                ' copy of the watershed point's coordinates.
                If lSmallestDrAreaLnk = -999 Then
                    bHasBigNode = False
                    pDrainPoint = pWatershedPointFeature.ShapeCopy
                    P20point = New PointClass()
                    P20point.PutCoords(pDrainPoint.X, pDrainPoint.Y)
                Else 'Link with the largest drainage area HAS been found
                    Dim pCurve As ICurve
                    ' The chosen line is read again by OID; its FROM_NODE starts the upstream
                    ' walk, and its DRAINID is the catchment key if no reach lies upstream.
                    pFeature = pDrainageLineFC.GetFeature(lSmallestDrAreaLnk)
                    iFromJunction = pFeature.Value(iFldDrainageLineFromNode)
                    iHydroID = pFeature.Value(iFldDrainageLineDrainID)
                    pCurve = pFeature.ShapeCopy

                    'Get all of the drainage lines draining to the from node of this link
                    pDrainageLineQueryFilter = New QueryFilter
                    ' Lines whose TO_NODE equals this FROM_NODE are the reaches flowing into the
                    ' chosen line.
                    pDrainageLineQueryFilter.WhereClause = sFldDrnToNodeName & " = " & iFromJunction

                    pUpstreamCursor = pDrainageLineFC.Search(pDrainageLineQueryFilter, False)

                    pFeature = pUpstreamCursor.NextFeature
                    ' Get, among all the reaches that drain to the big node, the one with the biggest cumulative drainage area
                    dSmallestDrAreaLnk = 0
                    iSameStreamID = 0
                    ' Each pass picks, among the reaches entering the current junction, the one
                    ' with the largest DRAINAREA, then moves to that reach's FROM_NODE and
                    ' repeats. The walk ends at a junction with no entering reach, leaving pCurve,
                    ' iHydroID and iFromJunction on the last reach picked. Example: a junction fed
                    ' by reaches of area 40 and 25 picks the 40 reach; if nothing enters its
                    ' FROM_NODE, that reach is the last.
                    Do While Not (pFeature Is Nothing)
                        iSameStreamID = iSameStreamID + 1
                        vDrainArea = pFeature.Value(iFldDrainageLineDrainArea)
                        ' A null DRAINAREA or FROM_NODE stops the whole run with a message.
                        If IsDBNull(vDrainArea) Then
                            msgReturn = "DrainArea is not populated in the Drainage Line feature class!"
                            Return Nothing
                        ElseIf IsDBNull(iFromJunction) Then
                            msgReturn = "FromNode is not populated in the Drainage Line feature class!"
                            Return Nothing
                        ElseIf iSameStreamID = 1 Then
                            ' The first reach of each set becomes the current best, so later
                            ' reaches in the set have a value to compare against.
                            dSmallestDrAreaLnk = vDrainArea
                            pCurve = pFeature.ShapeCopy
                            iHydroID = pFeature.Value(iFldDrainageLineDrainID)
                            iFromJunction = pFeature.Value(iFldDrainageLineFromNode)
                        ElseIf iSameStreamID > 1 Then
                            If CDbl(vDrainArea) > dSmallestDrAreaLnk Then
                                iFromJunction = pFeature.Value(iFldDrainageLineFromNode)
                                dSmallestDrAreaLnk = vDrainArea
                                iHydroID = pFeature.Value(iFldDrainageLineDrainID)
                                pCurve = pFeature.ShapeCopy
                            End If
                        End If

                        pFeature = pUpstreamCursor.NextFeature()
                        ' Move upstream to the reaches draining to the chosen reach
                        If pFeature Is Nothing Then
                            If Not (pUpstreamCursor Is Nothing) Then
                                Marshal.ReleaseComObject(pUpstreamCursor)
                                pUpstreamCursor = Nothing
                            End If
                            ' The counters are reset so the first reach of the next set again
                            ' becomes the starting value.
                            iSameStreamID = 0
                            dSmallestDrAreaLnk = 0
                            pDrainageLineQueryFilter = New QueryFilter
                            pDrainageLineQueryFilter.WhereClause = sFldDrnToNodeName & " = " & iFromJunction
                            pUpstreamCursor = pDrainageLineFC.Search(pDrainageLineQueryFilter, False)
                            pFeature = pUpstreamCursor.NextFeature
                        End If

                    Loop

                    P20point = New PointClass
                    ' The head point is placed a quarter cell along the last reach from its first
                    ' vertex; with 30-unit cells that is 7.5 units in.
                    pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.25 * dCellSize, False, P20point)
                End If

                ' Set the analysis extent
                If iHydroID = -999 Then
                    ' With no drainage line, the analysis extent is the watershed's envelope,
                    ' aligned to the flow direction grid.
                    pEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pWatershedFeature.Extent.Envelope, pGeoFlowDir)
                    pEnv.SetAsNewDefaultEnvironment()
                Else
                    Dim pQueryFilterBig As IQueryFilter
                    pQueryFilterBig = New QueryFilter
                    ' The DRAINID of the last reach picked is matched to a catchment's HYDROID. A
                    ' found catchment gives the extent and the polygon whose boundary is used
                    ' later.
                    pQueryFilterBig.WhereClause = strFldCatchHydroID & " = " & iHydroID
                    pQueryCursor = pCatchmentFC.Search(pQueryFilterBig, False)
                    pCatchmentFeature = pQueryCursor.NextFeature
                    If Not (pQueryCursor Is Nothing) Then
                        Marshal.ReleaseComObject(pQueryCursor)
                        pQueryCursor = Nothing
                    End If
                    ' When no catchment matches, the extent stays as it was reset at the end of
                    ' the previous pass, and pPolygon is taken from the watershed below.
                    If Not (pCatchmentFeature Is Nothing) Then
                        pEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pCatchmentFeature.Extent.Envelope, pGeoFlowDir)
                        pEnv.SetAsNewDefaultEnvironment()
                        pPolygon = pCatchmentFeature.ShapeCopy
                    End If
                End If

                Dim pFeatureIDX As IFeature
                ' The head point is stored so it can be handed to the raster tools through a
                ' feature class descriptor.
                pFeatureIDX = pHeadPointFC.CreateFeature
                pFeatureIDX.Shape = P20point
                pFeatureIDX.Store()
                'Generate a temp FC based on the feature
                pQueryFilter = New QueryFilter
                ' The filter selects only the point just stored, so head points from earlier
                ' watersheds in the same class are ignored.
                pQueryFilter.WhereClause = pHeadPointFC.OIDFieldName & "=" & pFeatureIDX.OID

                pDescriptor = New FeatureClassDescriptor
                ' The descriptor presents that single point as a geodataset, with its OID as the
                ' value field.
                pDescriptor.Create(pHeadPointFC, pQueryFilter, pHeadPointFC.OIDFieldName)

                Dim pGeoHeadPoint As IGeoDataset
                pGeoHeadPoint = pDescriptor
                Dim pHydrologyOp As IHydrologyOp
                pHydrologyOp = New RasterHydrologyOp
                Dim pGeoBigWatersheds As IGeoDataset 'This is the grid of the big watershed
                ' Grid of every cell draining through the head point, limited to the extent set
                ' above.
                pGeoBigWatersheds = pHydrologyOp.Watershed(pGeoFlowDir, pGeoHeadPoint)
                If Not (pDescriptor Is Nothing) Then
                    Marshal.ReleaseComObject(pDescriptor)
                    pDescriptor = Nothing
                End If

                ' Without a catchment, the watershed polygon supplies the boundary.
                If pCatchmentFeature Is Nothing Then
                    pPolygon = pWatershedFeature.ShapeCopy
                End If

                Dim pMfpGeom As IGeometry
                ' The threshold text is converted here with CLng; text it cannot read raises an
                ' error that ends the run.
                pMfpGeom = ComputeLFPUSGSMethod(pGeoBigWatersheds, pPolygon, pBLfc, pRawDEMGeoDataset, pGeoFlowDir, pGeoFlowAcc, CLng(strSmallStreamThreshold), pTemporaryWorkspace, bHasBigNode)
                If Not pMfpGeom Is Nothing Then
                    Dim pPoint2 As IPoint
                    Dim pCurve As ICurve

                    pCurve = pMfpGeom
                    pPoint2 = pWatershedPointFeature.ShapeCopy
                    pFromPoint = New PointClass

                    ' Finds the position along the path nearest the watershed point and keeps the
                    ' part from the path's start up to there, so the stored path ends at the
                    ' outlet.
                    pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint2, False, pFromPoint, dDistanceAlong, dDistFromPoint, pLeftToRight)
                    Dim pSnappedStreamReach As ICurve
                    pCurve.GetSubcurve(0, dDistanceAlong, False, pSnappedStreamReach)
                    ' A piece shorter than a hundredth of a cell (0.3 for 30-unit cells) is
                    ' dropped, and the feature is then created with no shape.
                    If pSnappedStreamReach.Length < dCellSize / 100 Then
                        pSnappedStreamReach = Nothing
                    End If
                    Dim pGageFeature As IFeature
                    pGageFeature = pMainflowPath.CreateFeature
                    ' The new feature carries the watershed's HYDROID as its DRAINID, so the next
                    ' run can find and replace it.
                    pGageFeature.Value(iFldMFPDrainID) = DrainID
                    pGageFeature.Shape = pSnappedStreamReach
                    pGageFeature.Store()

                    ' Closing and reopening the session saves this watershed's deletes and new
                    ' path before the next watershed starts, so a later failure does not undo
                    ' them.
                    If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                        ApConfig.Editor.StartEditing(pWorkspace)
                        ApConfig.Editor.StartOperation()
                    End If
                End If

                ' Releases the cursor left open by the upstream walk before the next watershed.
                If Not (pUpstreamCursor Is Nothing) Then
                    Marshal.ReleaseComObject(pUpstreamCursor)
                    pUpstreamCursor = Nothing
                End If
                ' The mask is cleared and the default environment is rebuilt from the flow
                ' direction grid, undoing the extent and mask changes made for this watershed.
                If Not pEnv Is Nothing Then
                    pEnv.Mask = Nothing
                    pEnv = ApConfig.apProgMgr.pUtils.SetAnalysisEnvironment(pGeoFlowDir)
                    pEnv.SetAsNewDefaultEnvironment()
                End If

                pWatershedFeature = pFeatureCursor.NextFeature


            Loop

            ' Reached only when every watershed has finished without a cancel or an early return.
            bCommitEdits = True
            msgReturn = "Main Channel computation successfully completed."


        Catch ex As Exception
            ' Any error drops the pending edit operation and returns the full exception text.
            bCommitEdits = False
            msgReturn = ex.ToString
        Finally
            ' Stops only a session this method started that is still open; edits are saved only on
            ' success.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(bCommitEdits)
            End If

            ' When the user had a selection, it is put back on the watershed layer.
            If bSelSetMade = False Then
                m_apConfigHydro.ReAssignSelectionSet(m_map, pWatershedFeatureLayer, pSelSet)
            End If

            m_activeview.Refresh()
            If Not pFrm Is Nothing Then
                pFrm.Dispose()
            End If

            ' Every cursor and the descriptor are released here as well, which covers exits from
            ' the middle of the loop.
            If Not (pMFPCursor Is Nothing) Then
                Marshal.ReleaseComObject(pMFPCursor)
                pMFPCursor = Nothing
            End If
            If Not (pQueryCursor Is Nothing) Then
                Marshal.ReleaseComObject(pQueryCursor)
                pQueryCursor = Nothing
            End If
            If Not (pDescriptor Is Nothing) Then
                Marshal.ReleaseComObject(pDescriptor)
                pDescriptor = Nothing
            End If
            If Not (pUpstreamCursor Is Nothing) Then
                Marshal.ReleaseComObject(pUpstreamCursor)
                pUpstreamCursor = Nothing
            End If
            If Not (pDrainageFeatureCursor Is Nothing) Then
                Marshal.ReleaseComObject(pDrainageFeatureCursor)
                pUpstreamCursor = Nothing
            End If
            If Not (pFeatureCursor Is Nothing) Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' The environment leaves with no mask and is set as the default once more before it is
            ' released.
            If Not (pEnv Is Nothing) Then
                pEnv.Mask = Nothing
                pEnv.SetAsNewDefaultEnvironment()
                Marshal.ReleaseComObject(pEnv)
                pEnv = Nothing
            End If
        End Try

        ' Success and handled stops both return zero; msgReturn carries the outcome.
        Return Nothing

    End Function


    ''' <summary>
    ''' Traces the main flow path of one watershed on the grids. An error in any step is passed on
    ''' to the caller. It changes the default raster environment, so the caller must restore it afterwards.
    ''' </summary>
    Private Function ComputeLFPUSGSMethod(ByVal pGeoBigWatersheds As IGeoDataset, ByVal pPolygon As IPolygon, ByVal BoundaryLineFC As IFeatureClass, ByVal pGeoRawDEM As IGeoDataset, ByVal pGeoFlowDir As IGeoDataset, ByVal pGeoFlowAcc As IGeoDataset, ByVal lSmallThreshold As Long, ByVal pws As IWorkspace, Optional ByVal bHasBigNode As Boolean = False) As IGeometry
        Dim pLineDescriptor As IFeatureClassDescriptor
        Dim pFeatureCursor As IFeatureCursor
        Dim pMfpGeometry As IGeometry
        Dim RasterWorkspace As IWorkspace
        Dim pFeature As IFeature
        Dim pWeightedFlowLenDS As IGeoDataset
        Dim pInletsDS As IGeoDataset
        Dim pMinimumFLComputedUsingWeightedFlowLenDS As IGeoDataset
        Dim pBigSHDS As IGeoDataset
        Dim pBigHydrologyOp As IHydrologyOp
        Dim pCurvatureDS As IGeoDataset
        Dim pFocalMeanDS As IGeoDataset
        Dim pGeoTemp As IGeoDataset
        Dim pGeoRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim pGeoNewDEM As IGeoDataset
        Dim pFlowDirCutDS As IGeoDataset
        Dim pFlowAccCutDS As IGeoDataset
        Dim pRasterZonal As IZonalOp
        Dim pRasterMath As IMathOp
        Dim pRasMathOps As IMathOp
        Dim pRasterLogical As ILogicalOp
        Dim pRasterConditional As IConditionalOp
        Dim pRasterNeighborhoodOp As INeighborhoodOp
        Dim pFeatureToRasterOp As IConversionOp
        Dim pConversionOp As IConversionOp
        Dim pLineFeature As IFeature
        Dim pLineFCQueryFilter As IQueryFilter
        Dim pGeoMaskDS As IGeoDataset
        Dim pGeoSelectDS As IGeoDataset
        Dim pGeoSelect2DS As IGeoDataset
        Dim pFlowLenDS As IGeoDataset
        Dim pMaxFlowLenDS1 As IGeoDataset
        Dim dLowerLimit As Double
        Dim dUpperLimit As Double
        Dim pLowerLimitDS As IGeoDataset
        Dim pUpperLimitDS As IGeoDataset
        Dim pFocalMeanDSCon1 As IGeoDataset
        Dim pFocalMeanDSCon2 As IGeoDataset
        Dim pRasterBandCol As IRasterBandCollection
        Dim pRasterBand As IRasterBand
        Dim pRasterStats As IRasterStatistics
        Dim pReclassOp As IReclassOp
        Dim pBigSHReclassGrid As IGeoDataset
        Dim pRasterMakerOp As IRasterMakerOp
        Dim pMultipoint As IPointCollection
        Dim pDistanceOp As IDistanceOp
        Dim pRasterSurfaceOp As ISurfaceOp
        Dim pRasterNeighborhood As IRasterNeighborhood
        Dim pGeomCol As IGeometryCollection
        Try

            Dim lNumBigWshds As Long
            Dim lprogval As Long
            lprogval = 0
            lNumBigWshds = 0
            ' The environment is built from the watershed grid and masked by it, so later
            ' operations produce values only inside the watershed.
            pGeoRasterAnalysisEnv = ApConfig.apProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds)
            pGeoRasterAnalysisEnv.Mask = pGeoBigWatersheds
            pGeoRasterAnalysisEnv.SetAsNewDefaultEnvironment()
            pBigHydrologyOp = New RasterHydrologyOp
            pRasterZonal = New RasterZonalOp
            pRasterConditional = New RasterConditionalOp
            pRasterLogical = New RasterMathOps
            pFeatureToRasterOp = New RasterConversionOp
            pDistanceOp = New RasterDistanceOp
            pRasterMakerOp = New RasterMakerOp
            pRasterSurfaceOp = New RasterSurfaceOp
            pReclassOp = New RasterReclassOp

            lprogval = 10
            pRasterMath = New RasterMathOps
            ' The watershed minus itself is 0 inside and NoData outside; adding it to a grid clips
            ' that grid to the watershed and keeps its values.
            pGeoTemp = pRasterMath.Minus(pGeoBigWatersheds, pGeoBigWatersheds)
            pGeoNewDEM = pRasterMath.Plus(pGeoTemp, pGeoRawDEM)
            If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pGeoNewDEM, "pGeoHydroDEMCut")
            pFlowDirCutDS = pRasterMath.Plus(pGeoTemp, pGeoFlowDir)
            If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pFlowDirCutDS, "FlowDirCut")
            pFlowAccCutDS = pRasterMath.Plus(pGeoTemp, pGeoFlowAcc)
            If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pFlowAccCutDS, "FlowAccCut")


            lprogval = 30

            Dim pTopologicalOperator As ITopologicalOperator
            Dim pBoundaryLine As IPolyline
            pTopologicalOperator = pPolygon
            ' The boundary of the catchment or watershed polygon is stored as a line and gridded,
            ' so start cells can be looked for along it.
            pBoundaryLine = pTopologicalOperator.Boundary

            lprogval = 40
            pLineDescriptor = New FeatureClassDescriptor
            lprogval = 60

            pLineFeature = BoundaryLineFC.CreateFeature
            pLineFeature.Shape = pBoundaryLine
            pLineFeature.Store()
            lprogval = 70
            pLineFCQueryFilter = New QueryFilter
            ' The filter selects only the boundary just stored, so older BL features are left out.
            pLineFCQueryFilter.WhereClause = BoundaryLineFC.OIDFieldName & "=" & pLineFeature.OID

            lprogval = 80
            pLineDescriptor = New FeatureClassDescriptor
            lprogval = 81
            pLineDescriptor.Create(BoundaryLineFC, pLineFCQueryFilter, BoundaryLineFC.OIDFieldName)


            Dim sRasterFolderName, uname As String


            lprogval = 82
            sRasterFolderName = System.IO.Path.GetTempPath()

            lprogval = 83
            RasterWorkspace = ApConfig.apUtilsGen.OpenRasterWorkspace(sRasterFolderName)

            lprogval = 84
            pConversionOp = New RasterConversionOp

            lprogval = 85
            'If the BL already exists in the workspace, remove it
            ApConfig.apProgMgr.pUtils.try2RemoveTempRasters(RasterWorkspace, "BL")
            lprogval = 86
            ' GetUniqueName gives a free raster name in the temp folder for the GRID output.
            uname = ApConfig.apProgMgr.pUtils.GetUniqueName("BL", sRasterFolderName)
            lprogval = 87
            ' pGeoTemp now holds the gridded boundary instead of the clip grid; later steps use it
            ' as the zone raster and as a mask.
            pGeoTemp = pConversionOp.ToRasterDataset(pLineDescriptor, "GRID", RasterWorkspace, uname)
            lprogval = 90
            pRasterMakerOp = New RasterMakerOp
            pRasterConditional = New RasterConditionalOp
            pRasterNeighborhoodOp = New RasterNeighborhoodOp
            pRasterLogical = New RasterMathOps
            pRasterNeighborhood = New RasterNeighborhood
            lprogval = 10
            If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pGeoBigWatersheds, "BigWatersheds")
            'Compute for each big watershed
            If bHasBigNode Then

                Dim pBigCostPathemp As IGeoDataset 'This is to compute the big cost path separately
                ' With a drainage line found, the start is narrowed in stages: the boundary cells
                ' with the longest downstream flow length, the path from them, the most upstream
                ' stream cell on that path, and the area draining to that cell.
                pFlowLenDS = pBigHydrologyOp.FlowLength(pFlowDirCutDS, True, Nothing)
                ' Maximum downstream flow length over the boundary zone; comparing back with
                ' NotEqual and SetNull keeps only the boundary cells that hold that maximum.
                pGeoSelectDS = pRasterZonal.ZonalStatistics(pGeoTemp, pFlowLenDS, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                pGeoMaskDS = pRasterLogical.NotEqual(pFlowLenDS, pGeoSelectDS)
                pGeoSelect2DS = pRasterConditional.SetNull(pGeoMaskDS, pGeoSelectDS)

                ' Traces from those cells down the clipped flow direction grid, used as both cost
                ' and backlink, one path per start cell.
                pBigCostPathemp = pDistanceOp.CostPath(pGeoSelect2DS, pFlowDirCutDS, pFlowDirCutDS, esriGeoAnalysisPathEnum.esriGeoAnalysisPathForEachCell)
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pBigCostPathemp, "First CostPaths")
                Dim pMakeConsSmallStream As IGeoDataset
                ' Constant grid of the threshold; cells whose flow accumulation reaches it count
                ' as stream. With 450, a cell at 600 passes and one at 300 does not.
                pMakeConsSmallStream = pRasterMakerOp.MakeConstant(CDbl(lSmallThreshold), True)
                Dim pSmallStream As IGeoDataset
                pSmallStream = pRasterLogical.GreaterThanEqual(pFlowAccCutDS, pMakeConsSmallStream)
                ' Con keeps the stream test only on path cells; BooleanNot and SetNull then leave
                ' just the path cells that are streams, with value 1.
                pSmallStream = pRasterConditional.Con(pBigCostPathemp, pSmallStream)
                pGeoMaskDS = pRasterLogical.BooleanNot(pSmallStream)
                pSmallStream = pRasterConditional.SetNull(pGeoMaskDS, pSmallStream)

                ' Those cells take the watershed's value, so they form a single zone.
                pSmallStream = pRasterConditional.Con(pSmallStream, pGeoBigWatersheds)
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pSmallStream, "SmallStream")
                'small watershed now
                pGeoSelectDS = pRasterZonal.ZonalStatistics(pSmallStream, pFlowAccCutDS, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
                pGeoMaskDS = pRasterLogical.NotEqual(pGeoSelectDS, pFlowAccCutDS) 'true where it is not the minimum
                pInletsDS = pRasterConditional.SetNull(pGeoMaskDS, pFlowAccCutDS)  'set null those true
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pInletsDS, "SmallStream Nodes")

                ' The area draining to that cell becomes the new mask, so the weighting steps
                ' below only cover it.
                pBigSHDS = pBigHydrologyOp.Watershed(pFlowDirCutDS, pInletsDS)
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pBigSHDS, "SmallWatersheds")

                pGeoRasterAnalysisEnv.Mask = pBigSHDS
                pGeoRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                pBigHydrologyOp = New RasterHydrologyOp
                pRasterConditional = New RasterConditionalOp
                pRasterLogical = New RasterMathOps
                pRasterMakerOp = New RasterMakerOp
                pRasterSurfaceOp = New RasterSurfaceOp
                pRasterNeighborhoodOp = New RasterNeighborhoodOp
                pRasterNeighborhood = New RasterNeighborhood
                pReclassOp = New RasterReclassOp

                ' Curvature of the clipped DEM, smoothed by the focal mean below.
                pCurvatureDS = pRasterSurfaceOp.Curvature(pGeoNewDEM, False, False)
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pCurvatureDS, "Curvature")
                ' The circle radius of 2 is in cells, not map units.
                pRasterNeighborhood.SetCircle(2, esriGeoAnalysisUnitsEnum.esriUnitsCells)
                pFocalMeanDS = pRasterNeighborhoodOp.FocalStatistics(pCurvatureDS, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMean, pRasterNeighborhood, True)
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pFocalMeanDS, "FocalMean")
                pRasterBandCol = pFocalMeanDS
                pRasterBand = pRasterBandCol.Item(0)
                ' The mean and standard deviation of the smoothed curvature set the clamp limits.
                pRasterStats = pRasterBand.Statistics

                ' Values beyond two standard deviations are clamped; a mean of 0 and a deviation
                ' of 0.5 give limits -1 and 1, so 1.7 becomes 1.
                dLowerLimit = pRasterStats.Mean - 2 * pRasterStats.StandardDeviation
                dUpperLimit = pRasterStats.Mean + 2 * pRasterStats.StandardDeviation


                pLowerLimitDS = pRasterMakerOp.MakeConstant(dLowerLimit, False)
                pUpperLimitDS = pRasterMakerOp.MakeConstant(dUpperLimit, False)


                lprogval = 20
                pFocalMeanDSCon1 = pRasterLogical.LessThanEqual(pFocalMeanDS, pLowerLimitDS)

                lprogval = 30
                pFocalMeanDSCon2 = pRasterLogical.GreaterThanEqual(pFocalMeanDS, pUpperLimitDS)
                lprogval = 40
                pFocalMeanDS = pRasterConditional.Con(pFocalMeanDSCon1, pLowerLimitDS, pFocalMeanDS)
                lprogval = 50
                pFocalMeanDS = pRasterConditional.Con(pFocalMeanDSCon2, pUpperLimitDS, pFocalMeanDS)
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pFocalMeanDS, "FocalMeanStretch")
                lprogval = 60
                Try
                    ' The clamped curvature is cut into 100 equal-interval classes that serve as
                    ' weights; clamping keeps a few extreme cells from widening every interval.
                    pBigSHReclassGrid = pReclassOp.Slice(pFocalMeanDS, esriGeoAnalysisSliceEnum.esriGeoAnalysisSliceEqualInterval, 100)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pBigSHReclassGrid, "Slice")
                    lprogval = 70
                    ' Downstream flow length with each cell's step weighted by its class.
                    pWeightedFlowLenDS = pBigHydrologyOp.FlowLength(pFlowDirCutDS, True, pBigSHReclassGrid)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pWeightedFlowLenDS, "WeightedFlowLength")

                    lprogval = 800
                    ' Reset, then mask by the boundary grid, so the zonal results stay on boundary
                    ' cells.
                    pGeoRasterAnalysisEnv.Reset()
                    lprogval = 801
                    pGeoRasterAnalysisEnv.Mask = pGeoTemp
                    lprogval = 802
                    pGeoRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                    lprogval = 803
                    pRasMathOps = New RasterMathOps
                    lprogval = 804
                    ' Boundary plus small watershed leaves only the boundary cells inside the
                    ' small watershed.
                    pGeoTemp = pRasMathOps.Plus(pGeoTemp, pBigSHDS)
                    lprogval = 805

                    pRasterZonal = New RasterZonalOp
                    pRasterLogical = New RasterMathOps
                    pRasterConditional = New RasterConditionalOp

                    lprogval = 90
                    ' Minimum weighted length over those cells; NotEqual and SetNull keep the
                    ' cells that hold it, and these become the start cells.
                    pMaxFlowLenDS1 = pRasterZonal.ZonalStatistics(pGeoTemp, pWeightedFlowLenDS, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
                    pGeoMaskDS = pRasterLogical.NotEqual(pWeightedFlowLenDS, pMaxFlowLenDS1)
                    pMinimumFLComputedUsingWeightedFlowLenDS = pRasterConditional.SetNull(pGeoMaskDS, pWeightedFlowLenDS)

                    If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pMinimumFLComputedUsingWeightedFlowLenDS, "InletsMinimum")
                    ' The mask goes back to the clipped flow direction grid.
                    pGeoRasterAnalysisEnv.Mask = pFlowDirCutDS
                    pGeoRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                    pDistanceOp = New RasterDistanceOp


                Catch ex As Exception

                    lprogval = 100
                    ' If any weighted step fails, the start cells fall back to the boundary cells
                    ' with the longest unweighted flow length, carrying that length as their
                    ' value.
                    pFlowLenDS = pBigHydrologyOp.FlowLength(pFlowDirCutDS, True, Nothing)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pFlowLenDS, "FlowLength")

                    pMaxFlowLenDS1 = pRasterZonal.ZonalStatistics(pGeoTemp, pFlowLenDS, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pMaxFlowLenDS1, "MaxFlowLength")

                    pGeoMaskDS = pRasterLogical.NotEqual(pFlowLenDS, pMaxFlowLenDS1)
                    pMinimumFLComputedUsingWeightedFlowLenDS = pRasterConditional.SetNull(pGeoMaskDS, pMaxFlowLenDS1)

                End Try
            Else
                ' No drainage line: the start cells are the boundary cells with the longest
                ' downstream flow length.
                pFlowLenDS = pBigHydrologyOp.FlowLength(pFlowDirCutDS, True, Nothing)
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pFlowLenDS, "FlowLength")
                pMaxFlowLenDS1 = pRasterZonal.ZonalStatistics(pGeoTemp, pFlowLenDS, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                If ApConfig.apProgMgr.iProgDebug > 0 Then Call ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, pMaxFlowLenDS1, "MaxFlowLength")
                pGeoMaskDS = pRasterLogical.NotEqual(pFlowLenDS, pMaxFlowLenDS1)
                pMinimumFLComputedUsingWeightedFlowLenDS = pRasterConditional.SetNull(pGeoMaskDS, pMaxFlowLenDS1)

            End If


            lprogval = 105

            Dim sUniqueName As String
            ' Start cells are written as points into a uniquely named class in the temporary
            ' workspace.
            sUniqueName = ApConfig.apProgMgr.pUtils.GetUniqueFeatureClassName(pws, "TempInlets")

            lprogval = 101

            Dim pDataset As IDataset
            Dim pFeatureClass As IFeatureClass
            Dim pInletsGeoDS As IGeoDataset

            ' Each cell that is not NoData becomes one point.
            pInletsGeoDS = pFeatureToRasterOp.RasterDataToPointFeatureData(pMinimumFLComputedUsingWeightedFlowLenDS, pws, sUniqueName)

            lprogval = 102
            pFeatureClass = pInletsGeoDS

            lprogval = 103
            pFeatureCursor = pFeatureClass.Search(Nothing, False)

            lprogval = 104
            pFeature = pFeatureCursor.NextFeature

            lprogval = 105
            ' All start points go into one multipoint, so a single call traces every path.
            pMultipoint = New Multipoint
            lprogval = 106
            Do While Not pFeature Is Nothing
                pMultipoint.AddPoint(pFeature.ShapeCopy)
                pFeature = pFeatureCursor.NextFeature
            Loop
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            lprogval = 107
            ' The mask is widened to the full flow direction grid so the traced paths are not cut
            ' off by earlier masks.
            pGeoRasterAnalysisEnv.Mask = pGeoFlowDir
            pGeoRasterAnalysisEnv.SetAsNewDefaultEnvironment()

            ' One polyline per start point down the flow direction grid; the longest is returned
            ' as the main flow path.
            pGeomCol = pDistanceOp.CostPathAsPolyline(pMultipoint, pGeoFlowDir, pGeoFlowDir)
            pMfpGeometry = GetLongestGeometry(pGeomCol)

            pDataset = pFeatureClass
            ' The temporary points are removed once the paths exist; a class that cannot be
            ' deleted is left in place.
            If pDataset.CanDelete Then pDataset.Delete()

        Catch ex As Exception
            ' Errors go up to MainChannelWk, whose handler reports them.
            Throw

        Finally
            If Not pLineDescriptor Is Nothing Then
                Marshal.ReleaseComObject(pLineDescriptor)
                pLineDescriptor = Nothing
            End If

            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' BL rasters in the temp folder are removed on both success and failure.
            If Not RasterWorkspace Is Nothing Then
                ApConfig.apProgMgr.pUtils.try2RemoveTempRasters(RasterWorkspace, "BL")
            End If
        End Try

        ' Nothing when GetLongestGeometry finds no geometry.
        Return pMfpGeometry
    End Function

    ''' <summary>
    ''' Returns the longest member of a geometry collection by curve length. An empty collection
    ''' gives Nothing because the loop never runs, and any error, such as a member that cannot be
    ''' read as a point collection, also gives Nothing.
    ''' </summary>
    Public Function GetLongestGeometry(ByVal pGeomCol As IGeometryCollection) As IGeometry
        Try
            Dim iTotalGeoms As Integer
            ' Last index, so a count of 0 gives -1 and an empty loop.
            iTotalGeoms = pGeomCol.GeometryCount - 1

            Dim iCount As Integer
            Dim pCurve As ICurve
            Dim pTemp As IGeometry
            ' Lengths are held as Double, so they are compared without rounding.
            ' With 120.4 and 120.2, the earlier, longer geometry is kept.
            Dim lMaxLen As Double
            Dim pGeom As IGeometry
            Dim pPntColl As IPointCollection

            For iCount = 0 To iTotalGeoms
                pGeom = pGeomCol.Geometry(iCount)
                pPntColl = New Polyline
                pPntColl = pGeom
                pCurve = pPntColl
                ' The first member sets the starting maximum; later ones replace it only when
                ' strictly longer, so ties keep the earlier one.
                If iCount = 0 Then
                    pTemp = pGeom
                    lMaxLen = pCurve.Length
                ElseIf pCurve.Length > lMaxLen Then
                    lMaxLen = pCurve.Length
                    pTemp = pGeom
                End If
            Next

            Return pTemp
        Catch ex As Exception
            Return Nothing
        End Try


    End Function

End Class

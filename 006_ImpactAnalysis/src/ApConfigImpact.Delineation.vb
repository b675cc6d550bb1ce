' Delineates a watershed for one input point and records the result as new pour point and
' watershed features. The point is projected into the watershed feature class's coordinate system
' when needed, then the per-HUC raster and vector workspaces under DataPath are opened. Next the
' point is snapped to the stream grid, checked against an exclusion layer, and passed with a
' linear reference layer, if one is found, to the raster delineation routine. The resulting
' polygon and outlet are stored, and an optional upstream trace on a geometric network unions
' related upstream watersheds into a second, global polygon. Every outcome, including errors, is
' reported back through the htParams hashtable that the function returns.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ADODB
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ApConfigImpact
    Inherits ApConfig

    ''' <summary>
    ''' Takes the query point and the per-HUC layer set, and returns htParams filled with RETURNMSG,
    ''' the new feature OIDs (K_PNTOID, K_LOID, K_MOID) and feature references (K_OFEATURE,
    ''' K_PFEATURE, K_MFEATURE). Early exits jump to proc_Exit, so callers always get htParams back.
    ''' Because those jumps leave a Try block, the Finally cleanup runs first. No features are
    ''' created before the delineation routine has returned both a polygon and a pour point.
    ''' </summary>
    Public Shared Function doDelineationWork(ByVal ipPoint As IPoint, ByVal pMap As IMap, ByVal cApLayersLocal As ApFramework9.ApLayers, ByVal DataPath As String, _
                                                ByVal HucIndex As String, ByVal fcWatershed As IFeatureClass, ByVal fcWaterPoint As IFeatureClass, ByVal ipGlobalWorkspace As IFeatureWorkspace, ByVal bNeedProjection As System.Boolean, _
                                                ByVal htParams As Hashtable) As Hashtable
        ' Snap radius in grid cells, used only when the point is not already on a snap-stream
        ' cell. With a 30-unit cell, the 6-cell default searches 180 units.
        Const K_DEFAULTSNAPTOLERANCENUMCELLS As Double = 6
        ' Half a cell is the default radius for finding the closest network edge to the pour
        ' point. With a 30-unit cell this is 15 units.
        Const K_DEFAULTSEARCHTOLERANCENUMCELLS As Double = 0.5
        Dim bCheckExclude As Boolean
        ' Starts True and is passed to CheckExcludeZone. A False value combined with a non-empty
        ' warning ends the run before delineation.
        Dim bdelineate As Boolean = True
        Dim bIsProjection As Boolean = False
        Dim checkLinearRef As Boolean
        Dim pNetworkLayers As ApFramework9.ApLayers
        Dim lCleanupThresholdAreaSqMeter As Double
        Dim dClosestFeatureDistanceMeters As Double
        Dim todWshd As ApFramework9.dCollection
        Dim dMeasureFieldValue As Double
        ' Start time in ticks, passed to the timed write2Log calls so each debug message can
        ' report elapsed time for its step.
        Dim lTimer As Long = Date.Now.Ticks
        Dim lSnapToleranceMeters As Double
        Dim lLinearRefTolerance As Double
        Dim dSnapTolerance As Double
        Dim pFeatureClass As IFeatureClass
        Dim pHucEdgeFeatClass As IFeatureClass
        Dim pHucJunctFeatClass As IFeatureClass
        Dim pLinearRefFeatClass As ESRI.ArcGIS.Geodatabase.FeatureClass
        Dim pIFeatureClass As IFeatureClass
        Dim pHashtableTemp As Hashtable
        Dim diDebugLevel As Integer
        Dim lExcludeCode As Integer
        Dim iExcludeCode, iExcludeReasonField As Integer
        Dim iLinearRefCodeField As Long
        Dim lKeepOutletRasterCell As Integer
        Dim diReturnCode As Integer
        Dim pSourceSR, pLinearRefSR, pDestinationSR, ModelSR, CatchmentSR, pProjSR As ISpatialReference2
        Dim iMOID As Integer
        Dim lHydroID As Long
        ' Zero unless htParams supplies a value, which makes the cleanup area threshold zero as
        ' well.
        Dim lCleanupThresholdNumCells As Long = 0
        Dim numCells As Integer
        Dim lCellSize As Long
        Dim dLinearRefSearchToleranceNumCells As Double
        Dim dSearchToleranceNumCells As Double = K_DEFAULTSEARCHTOLERANCENUMCELLS
        Dim dSnapToleranceNumCells As Double = K_DEFAULTSNAPTOLERANCENUMCELLS
        Dim pError As System.ApplicationException
        Dim apWshd, sExcludeEdit, sExcludeReason, sReachCodeField As ApFramework9.ApField
        Dim apMouthDesc, apMouthDrainID, apMouthHydroID, apLat, apLon, apMouthName, apLinearRef, apMeasure As ApFramework9.ApField
        Dim apRelatedOIDs, apWshdDesc, apWshdDrainID, apEdited, apExcludeCode, apGlobalWshd, apHydroID, apWshdName, apWarningMessage As ApFramework9.ApField
        Dim cApLayer, cGlobalMouthPnts, cGlobalWshdLayer, cLinearRefLayer As ApFramework9.ApLayer
        Dim iLOID As Integer
        Dim fcWshdEdge As IFeatureClass
        Dim pProgMgr As ApFramework9.ApProgWorkMgr
        Dim dCursor As IFeatureCursor
        Dim pCatchFeatClass As IFeatureClass
        Dim pFeat As IFeature
        Dim pWshdPoly As IPolygon
        Dim pLinearRefPoint As IPoint
        Dim pDataset As IDataset
        Dim pEnumNetEID, pEnumNetEID2 As IEnumNetEID
        Dim pRasterAnalEnv As IRasterAnalysisEnvironment
        Dim pExcludeLayer As IFeatureLayer
        Dim pRasterDatasetFdr As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pTraverseFeature As IFeature
        Dim ipHashtableTemp As ApFramework9.dCollection
        Dim pGWshdFeature As IFeature
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pNetPolyLayer As IFeatureLayer
        Dim baseRasterLayer As IRasterLayer
        Dim pGeoDataset, apGeoDataset, pFdrGeoDataset As IGeoDataset
        Dim pTempGeometry As IGeometry
        Dim pNetwork As IGeometricNetwork
        Dim pClosestFeature As IFeature
        Dim pIDArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pFdrIdentify As IIdentify
        Dim pLayer As ILayer
        Dim pLinearRefFeature As IFeature
        Dim pLinearRefLayer As IFeatureLayer
        Dim pFeatureWorkspace2 As IFeatureWorkspace
        Dim pGeometry2 As IGeometry
        Dim pQPoint As IPoint
        Dim pWorkspace2 As IWorkspace2
        Dim pMergedGeometry As IGeometry
        Dim pDelinPnt As IFeature
        Dim pPourPoint As IGeometry
        Dim pFromPoint As ESRI.ArcGIS.Geometry.Point
        Dim aRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim pRasterWorkspace As ESRI.ArcGIS.Geodatabase.IRasterWorkspace2
        Dim pRasterDatasetDem As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pRasterIdentifyObj As IRasterIdentifyObj
        Dim pRowSubtypes As IRowSubtypes
        Dim pOutlet As IPoint
        Dim pRasterDatasetSnapStrm As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pRasLayerSnapStreamGrid As IRasterLayer
        Dim pRasterDatasetStrm As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pRasLayerStreamGrid As IRasterLayer
        Dim pTopo As ITopologicalOperator
        Dim cPointID As ApUniqueIDMgr.IApUIDGen
        Dim pTempWorkspace As IWorkspace
        Dim pWorkspace As IWorkspace
        Dim pDelinWshd As IFeature
        Dim pWshdGeometry As IGeometry
        Dim pNetworkNode As MSXML2.IXMLDOMNode
        Dim sTemp, sWarningDelineation, sFdrPath, sNewHucDName, sProjectionFileName, sLinearRefFeatClassName, sNetworkName As String
        Dim sExcludeReasonOut, sHucIdValue, sVectorPath2, sRasterPath, AsReachCodeFieldValue, sPId, sRelatedOIDs, sVectorPath, sReturnMessage, sTempPath As String
        Dim vvalue As Object
        Dim pQueryFilt As ISpatialFilter
        Dim pGdbWorkspace As IWorkspace2
        Dim pSpatalRefFactory As ISpatialReferenceFactory
        Dim ssLat, ssLon As String
        Dim pMouthGeom As IGeometry
        Dim pMouthPoint As IPoint
        Dim pFromGeom As IGeometry
        Dim pToleranceLine As IPolyline
        Dim pToPoint As ESRI.ArcGIS.Geometry.Point
        Dim pToGeom As IGeometry
        Dim lSelectUpstream As Long
        Dim iCounter As Integer
        Dim pFlowDirFeature As IFeature
        Dim pRelClass As IRelationshipClass
        Dim pSet As ESRI.ArcGIS.esriSystem.ISet
        Dim bRightSide As Boolean
        Dim d1, d2 As Double
        Dim pPPolyline As IPolyline
        Dim pQueryPoint, pOutPoint As IPoint
        Dim pGeomBag As IGeometryBag
        Dim pGeomColl As IGeometryCollection
        Dim pEnumGeom As IEnumGeometry
        Dim pCleanPoly As IPolygon
        Dim x As IDictionaryEnumerator
        Dim de As DictionaryEntry

        Try
            ' Stays 0 unless the exclusion check changes it. The value is written to the
            ' EXCLUDECODE field of every watershed polygon created here.
            lExcludeCode = 0
            'read the debug value from the htparams.
            Try
                ' The debug level is used as bit flags: bit 2 turns on step-by-step trace messages
                ' and bit 1 turns on timing messages. A lookup failure silences both.
                diDebugLevel = HashtableGetInteger(htParams, AK_DEBUG, 0)
            Catch ex As Exception
                diDebugLevel = 0
            End Try

            sReturnMessage = ""
            ' The shared progress manager supplies all workspace, layer and value helpers through
            ' its pUtils member.
            pProgMgr = ApConfig.apProgMgr

            'get the global layers and fields
            'the layers used should be in the .apx config file
            'and the fieldnames should match those defined for the layer
            'in the config file.
            cGlobalMouthPnts = HashtableGetValue(htParams, LN_GLOBALWATERSHEDPOINT, Nothing, True)
            ' Both global layers are required entries in htParams. Their ApFields map the tag
            ' names below to real field names and indexes in the target feature classes.
            cGlobalWshdLayer = HashtableGetValue(htParams, LN_GLOBALWATERSHED, Nothing, True)

            'Set the Global Mouth Point fields
            apMouthDrainID = cGlobalMouthPnts.Fields.GetApFieldByTagName(FN_DRAINID)
            apMouthName = cGlobalMouthPnts.Fields.GetApFieldByTagName("NAME")
            apMouthDesc = cGlobalMouthPnts.Fields.GetApFieldByTagName("DESCRIPTION")

            apHydroID = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_HYDROID)
            apWshdDrainID = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_DRAINID)
            apWshdName = cGlobalWshdLayer.Fields.GetApFieldByTagName("NAME")
            apWshdDesc = cGlobalWshdLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            apRelatedOIDs = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_RELATEDOIDS)
            apGlobalWshd = cGlobalWshdLayer.Fields.GetApFieldByTagName("GLOBALWSHD")
            apWarningMessage = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_WARNINGMSG)
            apEdited = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_EDITED)
            apExcludeCode = cGlobalWshdLayer.Fields.GetApFieldByTagName("EXCLUDECODE")

            ' A non-empty projection file name forces projection on, whatever value the caller
            ' passed in bNeedProjection.
            sProjectionFileName = HashtableGetString(htParams, "FromProjectionFileName", "")
            If sProjectionFileName <> "" Then
                bNeedProjection = True
            End If
            If (diDebugLevel And 2) = 2 Then
                write2Log("in dodelineationwork: before projection, Need Projection= " & bNeedProjection, False, -1, True)
            End If
            ' The watershed feature class's spatial reference is the target system for the input
            ' point.
            pGeoDataset = fcWatershed
            pProjSR = pGeoDataset.SpatialReference
            ' If the .prj file cannot be read, pSourceSR stays Nothing and the map's spatial
            ' reference is used as the source instead.
            If sProjectionFileName <> "" Then
                Try
                    pSpatalRefFactory = New SpatialReferenceEnvironment
                    pSourceSR = pSpatalRefFactory.CreateESRISpatialReferenceFromPRJ(sProjectionFileName)
                Catch ex As Exception
                    pSourceSR = Nothing
                End Try
            End If

            If pSourceSR Is Nothing Then
                If Not pMap Is Nothing Then
                    pSourceSR = pMap.SpatialReference
                End If
            End If
            If bNeedProjection Then
                If (Not (pSourceSR Is Nothing)) And (Not (pProjSR Is Nothing)) Then
                    ' Spatial references are compared only by name, so two systems with the same
                    ' name are treated as identical and the point is left unprojected.
                    If pSourceSR.Name <> pProjSR.Name Then
                        ipPoint = doProjection(ipPoint, pProjSR, pSourceSR, _
                            HashtableGetString(htParams, "FromProjectionFileName", ""), _
                            HashtableGetString(htParams, "FromProjectionFileName", ""))
                    End If
                End If
            End If
            If (diDebugLevel And 2) = 2 Then
                write2Log("in dodelineationwork: after doprojection", False, -1, True)
            End If

            'if the DataPath ends with a "\" don't add another
            DataPath = IIf(Right(DataPath, 1) = "\", DataPath, DataPath & "\")
            sRasterPath = DataPath & HucIndex
            sVectorPath = DataPath & HucIndex & "\" & HucIndex & ".gdb"
            If (diDebugLevel And 2) = 2 Then
                write2Log("sRasterPath " & sRasterPath, False, -1, True)
                write2Log("sVectorPath  " & sVectorPath, False, -1, True)
            End If

            ' A file geodatabase is tried first. When it cannot be opened, a personal geodatabase
            ' with the same base name and an .mdb extension is used.
            pGdbWorkspace = pProgMgr.pUtils.Try2OpenFileGDB(sVectorPath, 0)
            If pGdbWorkspace Is Nothing Then
                sVectorPath = DataPath & HucIndex & "\" & HucIndex & ".mdb"
                pFeatureWorkspace = pProgMgr.pUtils.OpenAccessWorkSpace(sVectorPath, 0)
            Else
                pFeatureWorkspace = pGdbWorkspace
            End If
            ' This log line is written whatever the debug level. It ends with True when the
            ' feature workspace failed to open.
            write2Log("sVectorPath  " & sVectorPath & (pFeatureWorkspace Is Nothing), False, -1, True)
            pRasterWorkspace = pProgMgr.pUtils.OpenRasterWorkspace(sRasterPath)
            pWorkspace = pRasterWorkspace
            ' Both workspaces must open. The message begins as a single space so the code can tell
            ' whether a raster message was already added and join the two with a line break if so.
            If (pFeatureWorkspace Is Nothing) Or (pRasterWorkspace Is Nothing) Then
                If (diDebugLevel And 2) = 2 Then
                    write2Log("pFeatureWorkspace Is Nothing " & (pFeatureWorkspace Is Nothing) & " or pRasterWorkspace Is Nothing " & (pRasterWorkspace Is Nothing), False, -1, True)
                End If
                sTemp = " "
                If pRasterWorkspace Is Nothing Then sTemp = "Raster workspace " & sRasterPath & " does not exist."
                If pFeatureWorkspace Is Nothing Then
                    If sTemp = " " Then
                        sTemp = "Feature workspace " & sVectorPath & " does not exist."
                    Else
                        sTemp = sTemp & vbCrLf & "Feature workspace " & sVectorPath & " does not exist."
                    End If
                End If

                HashtableAddValue(htParams, "RETURNMSG", sTemp, True)
                ' Leaves without throwing, so RETURNMSG holds only the workspace message and not
                ' the "Delineation Error" prefix.
                GoTo proc_Exit
            End If

            ' The flow direction grid is required. Any failure, including one inside the helper,
            ' is replaced by the same generic message, so the original exception text is not kept.
            Try
                'set up the flow direction grid for the catchment
                cApLayer = cApLayersLocal.GetApLayerByTagName(LN_FLOWDIRGRID)
                pRasterDatasetFdr = _
                    pProgMgr.pUtils.OpenRasterDataset(Trim(cApLayer.Name), pWorkspace.PathName, pRasterWorkspace)
                If (diDebugLevel And 2) = 2 AndAlso Not cApLayer Is Nothing Then
                    write2Log(cApLayer.Name & " " & pWorkspace.PathName, False, -1, True)
                    write2Log("pFdrDataset Is Nothing " & (pRasterDatasetFdr Is Nothing), False, -1, True)
                End If
                If pRasterDatasetFdr Is Nothing Then
                    pError = New System.ApplicationException("Problem with:FlowDirGrid")
                    Throw pError
                End If
            Catch ex As Exception
                pError = New System.ApplicationException("Problem with:FlowDirGrid")
                Throw pError
            End Try

            Try
                cApLayer = cApLayersLocal.GetApLayerByTagName(LN_STREAMGRID)
                pRasterDatasetStrm = _
                    pProgMgr.pUtils.OpenRasterDataset(Trim(cApLayer.Name), pWorkspace.PathName, pRasterWorkspace)

                If pRasterDatasetStrm Is Nothing Then
                    pError = New System.ApplicationException("Problem with:StreamGrid")
                    Throw pError
                End If
            Catch ex As Exception
                pError = New System.ApplicationException("Problem with:StreamGrid")
                Throw pError
            End Try

            ' The snap stream grid is optional. If it is missing or fails to open, snapping uses
            ' the ordinary stream grid instead.
            Try
                cApLayer = cApLayersLocal.GetApLayerByTagName(LN_SNAPSTREAMGRID)
                pRasterDatasetSnapStrm = _
                    pProgMgr.pUtils.OpenRasterDataset(Trim(cApLayer.Name), pWorkspace.PathName, pRasterWorkspace)

                If pRasterDatasetSnapStrm Is Nothing Then
                    pRasterDatasetSnapStrm = pRasterDatasetStrm
                End If
            Catch ex As Exception
                pRasterDatasetSnapStrm = pRasterDatasetStrm
            End Try

            ' A failure to open the raw DEM stops the run with its own message.
            Try
                cApLayer = cApLayersLocal.GetApLayerByTagName(LN_RAWDEM)
                pRasterDatasetDem = _
                    pProgMgr.pUtils.OpenRasterDataset(Trim(cApLayer.Name), pWorkspace.PathName, pRasterWorkspace)
            Catch ex As Exception
                pError = New System.ApplicationException("Problem with:DEM")
                Throw pError
            End Try
            ' From here pWorkspace refers to the HUC vector workspace. It is replaced again by the
            ' watershed class's workspace before delineation.
            pWorkspace = pFeatureWorkspace
            Try
                cApLayer = cApLayersLocal.GetApLayerByTagName(LN_CATCHMENT)
                pCatchFeatClass = pProgMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(cApLayer.Name))
            Catch ex As Exception
                pError = New System.ApplicationException("Problem with:Catchment")
                Throw pError
            End Try
            Try
                cApLayer = cApLayersLocal.GetApLayerByTagName(LN_ADJOINTCATCHMENT)
                fcWshdEdge = pProgMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(cApLayer.Name))
            Catch ex As Exception
                pError = New System.ApplicationException("Problem with:AdjointCatchment")
                Throw pError
            End Try

            'identify objects are based on the stream grids and the flow direction grid
            'so they have the same grid coverages as the rest of the workflow
            pRasLayerStreamGrid = New RasterLayer
            ' Raster layers are built so the grids can be queried through IIdentify at a point.
            pRasLayerStreamGrid.CreateFromDataset(pRasterDatasetStrm)

            pRasLayerSnapStreamGrid = New RasterLayer
            pRasLayerSnapStreamGrid.CreateFromDataset(pRasterDatasetSnapStrm)

            If Not pRasterDatasetFdr Is Nothing Then
                ' The default raster of the flow direction dataset acts as the geodataset for cell
                ' size, analysis extent and delineation.
                pFdrGeoDataset = pRasterDatasetFdr.CreateDefaultRaster
                baseRasterLayer = New RasterLayer
                baseRasterLayer.CreateFromDataset(pRasterDatasetFdr)
                pFdrIdentify = baseRasterLayer
            Else
                pError = New System.ApplicationException("Problem with flowdirection layer.")
                Throw pError
            End If
            ' Identify returns Nothing when the point lies outside the flow direction raster, and
            ' the run then stops with the point's coordinates.
            pIDArray = pFdrIdentify.Identify(ipPoint)
            If pIDArray Is Nothing Then
                pError = New System.ApplicationException("Point: x = " & _
                    ipPoint.X & ", y = " & ipPoint.Y & " is outside of available data!")
                Throw pError
            End If
            If (diDebugLevel And 2) = 2 Then
                write2Log("Check whether point is on river", False, -1, True)
            End If
            Try
                ' The default passed in is the current value of 6. Only an exception restores the
                ' constant, and a value missing from htParams keeps the default.
                dSnapToleranceNumCells = HashtableGetInteger(htParams, K_SNAPTOLERANCENUMCELLS, CInt(dSnapToleranceNumCells))
            Catch ex As Exception
                dSnapToleranceNumCells = K_DEFAULTSNAPTOLERANCENUMCELLS
            End Try

            ' If the point already falls on a non-NoData snap-stream cell, numCells becomes 0 and
            ' no snapping happens. If it falls on NoData or outside the grid, the configured cell
            ' count is used.
            pFdrIdentify = pRasLayerSnapStreamGrid
            pIDArray = pFdrIdentify.Identify(ipPoint)

            If Not pIDArray Is Nothing Then
                pRasterIdentifyObj = pIDArray.Element(0)
                'Check Result
                If pRasterIdentifyObj.MapTip = "NoData" Then
                    numCells = CInt(dSnapToleranceNumCells)
                Else
                    numCells = 0
                End If
            Else
                numCells = CInt(dSnapToleranceNumCells)
            End If

            aRasterProps = pFdrGeoDataset
            ' The mean cell width is rounded to a whole number by CLng, so a cell size of 10.4
            ' gives 10. For example, 30 × 6 cells gives a snap tolerance of 180.
            lCellSize = CLng(aRasterProps.MeanCellSize.X)
            dSnapTolerance = lCellSize * numCells

            sTempPath = ApConfig.apProgMgr.pUtils.pUtilsSup.ReturnTempPath
            sTempPath = IIf(Right(sTempPath, 1) = "\", sTempPath, sTempPath & "\")
            ' The temp vector workspace is used only by SnapToGrid and is released in the Finally
            ' block.
            pTempWorkspace = pProgMgr.pUtils.OpenVectorWorkSpace(sTempPath, 0)

            'perform the snap before delineating
            If dSnapTolerance = 0 Then
                pOutlet = ipPoint
            Else
                ' SnapToGrid moves the point within dSnapTolerance onto the snap stream grid. From
                ' here the snapped outlet replaces the input point.
                pOutlet = SnapToGrid(pProgMgr, ipPoint, pRasterDatasetSnapStrm, dSnapTolerance, pTempWorkspace, diReturnCode)
            End If

            'reset the return value to the snapped point
            ipPoint = pOutlet

            'get workspace from a layer
            pDataset = fcWatershed
            ' The watershed class's workspace receives the delineation output, and HydroIDs are
            ' generated in it.
            pWorkspace = pDataset.Workspace
            'the feature class may not be in a feature dataset
            Try
                ' Reading FeatureDataset throws when the watershed class sits directly in the
                ' workspace, and the empty name covers that case.
                sNewHucDName = fcWatershed.FeatureDataset.Name
            Catch ex As Exception
                sNewHucDName = ""
            End Try

            'Test whether the pour point is on the stream grid
            pFdrIdentify = pRasLayerStreamGrid
            ' The snapped outlet is tested against the ordinary stream grid, not the snap grid.
            ' Only a non-NoData cell sets lKeepOutletRasterCell to 1, and that flag is passed to
            ' the delineation routine.
            pIDArray = pFdrIdentify.Identify(pOutlet)

            If Not pIDArray Is Nothing Then
                pRasterIdentifyObj = pIDArray.Element(0)
                'Check Result
                If pRasterIdentifyObj.MapTip = "NoData" Then
                    lKeepOutletRasterCell = 0
                Else
                    lKeepOutletRasterCell = 1
                End If
            Else
                lKeepOutletRasterCell = 0
            End If

            '******check exclude zone before delineation*****
            If (diDebugLevel And 2) = 2 Then
                write2Log("in dodelineationwork: check exclude zone", False, -1, True)
            End If
            ' The exclusion check runs only if the exclude layer is in htParams, is found in the
            ' map by name or alias, is valid, and has both the code and reason fields.
            bCheckExclude = False

            cApLayer = HashtableGetValue(htParams, LN_EXCLUDEPOLY, Nothing, True)
            If Not cApLayer Is Nothing Then
                pLayer = pProgMgr.pUtils.GetpLayerByName(pMap, cApLayer.Name, False)
                If pLayer Is Nothing Then
                    pLayer = pProgMgr.pUtils.GetpLayerByName(pMap, cApLayer.Alias, False)
                End If
                'get the exclude code information
                If Not (pLayer Is Nothing) Then
                    If pLayer.Valid Then
                        pExcludeLayer = pLayer
                        pFeatureClass = pExcludeLayer.FeatureClass
                        'initialize the index values
                        cApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
                        sExcludeEdit = cApLayer.Fields.GetApFieldByName("EXCLUDECODE")
                        sExcludeReason = cApLayer.Fields.GetApFieldByName(FN_EXCLUDEREASONFIELD)
                        If Not (sExcludeEdit Is Nothing) And Not (sExcludeReason Is Nothing) Then
                            iExcludeCode = sExcludeEdit.index
                            iExcludeReasonField = sExcludeReason.index
                            If iExcludeCode > -1 And iExcludeReasonField > -1 Then
                                bCheckExclude = True
                            End If
                        End If
                    End If
                End If
                If (diDebugLevel And 2) = 2 Then
                    write2Log("in dodelineationwork: bCheckExclude= " & bCheckExclude, False, -1, True)
                End If
                If bCheckExclude Then
                    ' The returned warning text is kept in sWarningDelineation. It is later
                    ' written, possibly truncated, into the warning field of the watershed
                    ' polygons.
                    sWarningDelineation = CheckExcludeZone(pOutlet, pFeatureClass, iExcludeReasonField, iExcludeCode, bdelineate, lExcludeCode)
                End If
            End If
            If (diDebugLevel And 2) = 2 Then
                write2Log("in dodelineationwork: bdelineate = " & bdelineate, False, -1, True)
            End If
            ' Semicolons separate warnings. For example, "A;B" becomes "A ' + '\n    - B" after
            ' the prefix, giving a bulleted, quote-concatenated message. A refused delineation
            ' with no warning text does not exit and carries on to delineate.
            If bdelineate Then
                If Trim(sWarningDelineation) <> "" Then
                    ' The raw, unformatted warning is kept separately under KR_WARNINGDEL.
                    HashtableAddValue(htParams, KR_WARNINGDEL, sWarningDelineation, False)
                    sReturnMessage = Replace(sWarningDelineation, ";", " ' + '\n    - ")
                    sReturnMessage = "The delineation was completed successfully with the following warning(s): ' + '\n    - " & sReturnMessage
                    HashtableAddValue(htParams, "RETURNMSG", sReturnMessage, False)
                End If
            ElseIf Trim(sWarningDelineation) <> "" Then
                sReturnMessage = Replace(sWarningDelineation, ";", " ' + '\n    - ")
                sReturnMessage = "The delineation was not processed with the following warning(s): ' + '\n    - " & sReturnMessage
                HashtableAddValue(htParams, "RETURNMSG", sReturnMessage, False)
                GoTo proc_Exit
            End If
            '**********end checking exclude zone***********

            'check linear reference files
            'first check direct linearRef network from lookup table
            'then any linearRef layer available in the display
            sNetworkName = HashtableGetValue(htParams, K_LINEARREFNETWORKNAME, sTemp, True)
            ' A named linear reference network takes its layers from the config node with that
            ' TagName. Without a name, any linear reference layer passed in htParams is looked for
            ' in the map or the HUC workspace.
            If sNetworkName <> "" Then
                'find the network
                pNetworkNode = pProgMgr.GetFunctionParamNode(ApConfig.configNodeName, K_NHDTRACE, ApConfig.K_LayersNode & "[@TagName='" & sNetworkName & "']", "")

                ' The XPath selects the layers node whose TagName matches the network name. A
                ' missing node ends the run with a message.
                If pNetworkNode Is Nothing Then
                    HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sNetworkName & " not found.", False)
                    GoTo proc_Exit
                End If
                'get the layers associated with this network
                pNetworkLayers = ApConfig.apProgMgr.GetApLayers(pNetworkNode, "TagName")

                ' The linear reference layer and its name are published into htParams so that
                ' later steps working from the same hashtable can find them.
                cLinearRefLayer = pNetworkLayers.GetApLayerByTagName(LN_LINEARREFLAYER)
                If Not cLinearRefLayer Is Nothing Then
                    sLinearRefFeatClassName = cLinearRefLayer.Name
                    HashtableAddValue(htParams, K_LINEARREFLAYERNAME, cLinearRefLayer.Name, False)
                    HashtableAddValue(htParams, LN_LINEARREFLAYER, cLinearRefLayer, False)
                End If

                ' The network polygon layer is found in the map by dataset name. It locates the
                ' HUC whose polygon contains the outlet, and that HUC id selects the workspace
                ' holding the linear reference data.
                cApLayer = pNetworkLayers.GetApLayerByTagName(LN_NETWORKPOLY)
                If Not cApLayer Is Nothing Then
                    sTemp = cApLayer.Name
                    pNetPolyLayer = pProgMgr.pUtils.GetpLayerByDatasetName(pMap, sTemp, "")
                    If Not pNetPolyLayer Is Nothing Then
                        If pNetPolyLayer.Valid Then
                            Try
                                ' Retreive the feature class and update the field index values
                                pIFeatureClass = pNetPolyLayer.FeatureClass
                                cApLayer.Fields.UpdateFieldsIndex(pIFeatureClass)
                                apWshd = cApLayer.Fields.GetApFieldByTagName("NAME")
                                If apWshd Is Nothing Then
                                    write2Log("NAME field not found in " & pIFeatureClass.AliasName & ".", False, -1, True)
                                End If
                                If Not (pIFeatureClass Is Nothing) Then
                                    pGeoDataset = pIFeatureClass
                                    ' pGeometry2 and pQPoint are the same object, so projecting
                                    ' pGeometry2 moves pQPoint. When the names match, pQPoint
                                    ' stays Nothing and the outlet is used as it is.
                                    If Not (pOutlet.SpatialReference Is Nothing) And Not (pGeoDataset.SpatialReference Is Nothing) Then
                                        CatchmentSR = pOutlet.SpatialReference
                                        ModelSR = pGeoDataset.SpatialReference
                                        If CatchmentSR.Name <> ModelSR.Name Then
                                            pQPoint = New ESRI.ArcGIS.Geometry.Point
                                            pQPoint.PutCoords(pOutlet.X, pOutlet.Y)
                                            pGeometry2 = pQPoint
                                            pGeometry2.SpatialReference = CatchmentSR
                                            pGeometry2.Project(ModelSR)
                                        End If
                                    End If
                                    If pQPoint Is Nothing Then pQPoint = pOutlet
                                    ' If the NAME field was not found, apWshd is Nothing. The
                                    ' resulting exception is logged below and sHucIdValue stays
                                    ' empty.
                                    sHucIdValue = getHucIndex(pQPoint, pIFeatureClass, apWshd.index)
                                End If

                            Catch ex As Exception
                                write2Log("doDelineationWork: " & ex.ToString, False, -1, True)
                            End Try
                        End If
                    End If
                End If
                'if found hucID of catchment sHucIDValue
                If sHucIdValue <> "" Then
                    'use this value to find the workspace of the linear reference layer
                    sFdrPath = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, K_NHDTRACE, ApConfig.K_LayersNode & "[@TagName='" & sNetworkName & "']/DataPath", "")
                    'if the path ends with a "\" don't add another
                    sFdrPath = IIf(Right(sFdrPath, 1) = "\", sFdrPath, sFdrPath & "\")
                    ' The HUC folder comes from the DataPath of the network's config node, and the
                    ' same .gdb-then-.mdb fallback is used as for the main vector workspace.
                    sVectorPath2 = sFdrPath & sHucIdValue & "\" & sHucIdValue & ".gdb"
                    pWorkspace2 = pProgMgr.pUtils.Try2OpenFileGDB(sVectorPath2, 0)

                    If pWorkspace2 Is Nothing Then
                        sVectorPath2 = sFdrPath & sHucIdValue & "\" & sHucIdValue & ".mdb"
                        pFeatureWorkspace2 = pProgMgr.pUtils.OpenAccessWorkSpace(sVectorPath2, 0)
                    Else
                        pFeatureWorkspace2 = pWorkspace2
                    End If

                    ' A failure here is only logged. pLinearRefFeatClass then stays Nothing and
                    ' checkLinearRef stays False.
                    Try
                        'open the feature class
                        pLinearRefFeatClass = pProgMgr.pUtils.OpenFeatureClass(pFeatureWorkspace2, Trim(sLinearRefFeatClassName))
                    Catch ex As Exception
                        write2Log("GetLinearRefCodeAndMeasure: " & ex.ToString, False, -1, True)
                    End Try
                    'end loading the linear reference file for the catchment
                ElseIf Not cLinearRefLayer Is Nothing Then
                    ' If no HUC id was found, the layer is looked up in the map. When it is found
                    ' only by alias, the alias also replaces the layer name in htParams.
                    pLayer = pProgMgr.pUtils.GetpLayerByName(pMap, cLinearRefLayer.Name, False)
                    If pLayer Is Nothing Then
                        pLayer = pProgMgr.pUtils.GetpLayerByName(pMap, cLinearRefLayer.Alias, False)
                        HashtableAddValue(htParams, K_LINEARREFLAYERNAME, cLinearRefLayer.Alias, True)
                        sLinearRefFeatClassName = cLinearRefLayer.Alias
                    End If
                    If Not (pLayer Is Nothing) Then
                        If pLayer.Valid Then
                            pLinearRefLayer = pLayer
                            pLinearRefFeatClass = pLinearRefLayer.FeatureClass
                        End If
                    End If
                End If
            Else
                ' Without a named network, the linear reference check is on only if the fields
                ' test below succeeds.
                checkLinearRef = False
                'find any available linearRef layer in the display
                cLinearRefLayer = HashtableGetValue(htParams, LN_LINEARREFLAYER, Nothing, True)

                If Not cLinearRefLayer Is Nothing Then
                    pLayer = pProgMgr.pUtils.GetpLayerByName(pMap, cLinearRefLayer.Name, False)
                    If pLayer Is Nothing Then
                        pLayer = pProgMgr.pUtils.GetpLayerByName(pMap, cLinearRefLayer.Alias, False)
                    End If
                    ' If the layer is not in the map, the class is opened by name from the HUC
                    ' vector workspace. A map layer that is present but invalid leaves the class
                    ' unset.
                    If pLayer Is Nothing Then
                        'open the feature class
                        pLinearRefFeatClass = pProgMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(cLinearRefLayer.Name))
                    ElseIf pLayer.Valid Then
                        pLinearRefLayer = pLayer
                        pLinearRefFeatClass = pLinearRefLayer.FeatureClass
                    End If
                End If
            End If

            'Check if concerned fields exist in featureclass
            If Not (pLinearRefFeatClass Is Nothing) Then
                ' The reach code field must exist (index above -1) before checkLinearRef is
                ' switched on.
                cLinearRefLayer.Fields.UpdateFieldsIndex(pLinearRefFeatClass)
                sReachCodeField = cLinearRefLayer.Fields.GetApFieldByTagName(FN_LINEARREFCODEFIELD)
                If Not sReachCodeField Is Nothing Then
                    iLinearRefCodeField = sReachCodeField.index
                    If iLinearRefCodeField > -1 Then
                        checkLinearRef = True
                    End If
                End If
            End If

            If (diDebugLevel And 2) = 2 Then
                write2Log("checkLinearRef= " & checkLinearRef, False, -1, True)
            End If

            Try
                ' A missing key gives 0 cells. Only an exception during the lookup gives the
                ' fallback of 10.
                dLinearRefSearchToleranceNumCells = HashtableGetDouble(htParams, K_LINEARREFSEARCHTOLERANCENUMCELLS, 0)
            Catch ex As Exception
                dLinearRefSearchToleranceNumCells = 10
            End Try

            If checkLinearRef Then
                ' The tolerance is in the grid's map units. For example, a 30-unit cell × 10 cells
                ' gives 300.
                lLinearRefTolerance = lCellSize * dLinearRefSearchToleranceNumCells
                apGeoDataset = pLinearRefFeatClass
                'check the coordinate system of the dataset
                pDestinationSR = pMap.SpatialReference
                pLinearRefSR = apGeoDataset.SpatialReference
            End If

            ' Finds the catchment that contains the outlet. The first match's envelope limits the
            ' raster analysis extent over the flow direction grid. With no match, the environment
            ' is left unset.
            pQueryFilt = New SpatialFilter
            With pQueryFilt
                .Geometry = pOutlet
                .GeometryField = pCatchFeatClass.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With

            dCursor = pCatchFeatClass.Search(pQueryFilt, False)

            pFeat = dCursor.NextFeature
            If Not pFeat Is Nothing Then
                pWshdPoly = pFeat.Shape
                pRasterAnalEnv = pProgMgr.pUtils.SetAnalysisEnvironment(pFdrGeoDataset, pWshdPoly.Envelope)
            End If
            'release the cursor
            If Not dCursor Is Nothing Then
                ' The cursor is released at once so it does not hold a lock on the catchment class
                ' during delineation.
                Runtime.InteropServices.Marshal.ReleaseComObject(dCursor)
                dCursor = Nothing
            End If

            Try
                lCleanupThresholdNumCells = HashtableGetInteger(htParams, K_CLEANUPTHRESHOLDNUMCELLS, CInt(lCleanupThresholdNumCells))
            Catch ex As Exception
                lCleanupThresholdNumCells = 0
            End Try

            ' Converts cells to area. For example, 100 cells at a 30-unit cell size gives 100 × 30
            ' × 30 = 90,000.
            lCleanupThresholdAreaSqMeter = lCleanupThresholdNumCells * lCellSize * lCellSize

            ' The returned collection carries the watershed polygon under K_POURWSh and the pour
            ' point under K_POURPNT. GRIDID links catchment and adjoint catchment features, and
            ' the cleanup area is passed through.
            todWshd = WshDelineateFromPointAndAggWsh(pProgMgr, pWorkspace, sNewHucDName, pFdrGeoDataset, _
                                                     pRasterDatasetStrm, pOutlet, Nothing, pCatchFeatClass, fcWshdEdge, _
                                                     "GRIDID", "GRIDID", 0, lKeepOutletRasterCell, sExcludeReasonOut, lCleanupThresholdAreaSqMeter)

            ' A missing result collection, watershed or pour point aborts the run before any
            ' feature is created.
            If todWshd Is Nothing OrElse todWshd.GetValue(K_POURWSh) Is Nothing Then
                pError = New System.ApplicationException("The delineation did not return any shape.")
                Throw pError
            End If

            'watershed polygon
            pWshdGeometry = todWshd.GetValue(K_POURWSh)

            'pourpoint
            pPourPoint = todWshd.GetValue(K_POURPNT)

            ' A missing pour point is an error even when a polygon was returned.
            If pPourPoint Is Nothing Then
                pError = New System.ApplicationException("The delineation did not return any point.")
                Throw pError
            End If

            ' "T" plus a timestamp serves as the shared NAME of the new pour point and watershed
            ' polygons, which ties the features of one run together.
            sPId = "T" & getDateTimeAsString(Date.Now, False, 0, 0, 0, 0, 0, 0, 0)

            'add feature to water point
            pDelinPnt = fcWaterPoint.CreateFeature
            ' The stored pour point is the one returned by delineation, not the snapped outlet.
            pDelinPnt.Shape = pPourPoint

            'Fill in values for waterpoints
            'use tagnames to find the field indexes
            apMouthDrainID = cGlobalMouthPnts.Fields.GetApFieldByTagName(FN_DRAINID)
            apMouthName = cGlobalMouthPnts.Fields.GetApFieldByTagName("NAME")
            apMouthHydroID = cGlobalMouthPnts.Fields.GetApFieldByTagName(FN_HYDROID)
            apMouthDesc = cGlobalMouthPnts.Fields.GetApFieldByTagName("DESCRIPTION")
            apLinearRef = cGlobalMouthPnts.Fields.GetApFieldByTagName("REACHCODE")
            apMeasure = cGlobalMouthPnts.Fields.GetApFieldByTagName(FN_MEASURE)
            apLat = cGlobalMouthPnts.Fields.GetApFieldByTagName(FN_LAT)
            apLon = cGlobalMouthPnts.Fields.GetApFieldByTagName(FN_LON)

            'Lat and lon is added to the water point only.
            If Not (apLat Is Nothing) And Not (apLon Is Nothing) Then
                ' Latitude and longitude are written only when both fields exist.
                ' ComputeLatLonFromPoint returns the hashtable that replaces htParams from here
                ' on.
                If apLat.index > -1 And apLon.index > -1 Then
                    htParams = ComputeLatLonFromPoint(pMap, pDelinPnt.ShapeCopy, fcWaterPoint, htParams)
                    ssLat = "" & HashtableGetValue(htParams, K_LAT, Nothing, True)
                    ssLon = "" & HashtableGetValue(htParams, K_LON, Nothing, True)

                    If IsNumeric(ssLat) And IsNumeric(ssLon) Then
                        ' Values are rounded and formatted to four decimals. For example,
                        ' 41.123456 becomes "41.1235". Non-numeric results leave both fields
                        ' empty.
                        pProgMgr.pUtils.SetValue(pDelinPnt, apLat.Name, FormatNumber(Math.Round(CDbl(ssLat), 4), 4))
                        pProgMgr.pUtils.SetValue(pDelinPnt, apLon.Name, FormatNumber(Math.Round(CDbl(ssLon), 4), 4))
                    End If
                End If
            End If

            'Fill in the global watershed fields
            apHydroID = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_HYDROID)
            apWshdDrainID = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_DRAINID)
            apWshdName = cGlobalWshdLayer.Fields.GetApFieldByTagName("NAME")
            apWshdDesc = cGlobalWshdLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            apRelatedOIDs = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_RELATEDOIDS)
            apGlobalWshd = cGlobalWshdLayer.Fields.GetApFieldByTagName("GLOBALWSHD")
            apWarningMessage = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_WARNINGMSG)
            apEdited = cGlobalWshdLayer.Fields.GetApFieldByTagName(FN_EDITED)
            apExcludeCode = cGlobalWshdLayer.Fields.GetApFieldByTagName("EXCLUDECODE")

            If apMouthDesc.index >= 0 Then
                ' Point descriptions are "P" plus the HUC index. Watershed descriptions use "W"
                ' and merged ones use "GW".
                pDelinPnt.Value(apMouthDesc.index) = "P" & HucIndex
            End If
            If apMouthName.index > 0 Then
                pDelinPnt.Value(apMouthName.index) = sPId
            End If

            pProgMgr.pUtils.SetValue(pDelinPnt, FN_HUCIDFIELD, HucIndex)

            ' A new ID generator is created each call. HydroIDs are drawn from the watershed
            ' class's workspace so point and polygon IDs come from the same sequence.
            cPointID = New ApUniqueIDMgr.ApUIDGen
            If (WebDebug And 2) = 2 Then
                write2Log("(pWorkspace)=" & pWorkspace.PathName, False, -1, True)
                write2Log("(pUniqueIDGen is nothing)=" & (cPointID Is Nothing), False, -1, True)
            End If
            ' The point takes this ID and the local watershed takes one less. For example, 502
            ' gives point 502 and polygon 501.
            lHydroID = cPointID.GetNextID(pWorkspace, FN_HYDROID, 2)
            If apMouthHydroID.index >= 0 Then
                pDelinPnt.Value(apMouthHydroID.index) = lHydroID
            End If

            If checkLinearRef Then
                'check the spatial reference of the linear reference data
                If Not (pProjSR Is Nothing) And Not (pLinearRefSR Is Nothing) Then
                    ' Projection of the tolerance is needed only when the watershed system and the
                    ' linear reference system differ by name.
                    If pProjSR.Name <> pLinearRefSR.Name Then
                        bIsProjection = True
                    End If
                End If
                pMouthPoint = pDelinPnt.ShapeCopy
                pFromPoint = New ESRI.ArcGIS.Geometry.Point
                pMouthGeom = pMouthPoint
                pFromPoint.PutCoords(pMouthPoint.X, pMouthPoint.Y)
                If bIsProjection Then
                    'create line from point to measure the tolerance in the linear reference projection
                    pFromGeom = pFromPoint
                    pFromGeom.SpatialReference = pProjSR
                    pFromGeom.Project(pLinearRefSR)
                    pToPoint = New ESRI.ArcGIS.Geometry.Point
                    ' The end point is offset east of the outlet by the tolerance in grid units.
                    ' For example, 30 × 10 puts it 300 units away. The line's length after
                    ' projection is the tolerance in the linear reference system's units.
                    pToPoint.PutCoords(pOutlet.X + lCellSize * dLinearRefSearchToleranceNumCells, pOutlet.Y)
                    pToGeom = pToPoint
                    pToGeom.SpatialReference = pProjSR
                    pToGeom.Project(pLinearRefSR)
                    pToleranceLine = New ESRI.ArcGIS.Geometry.Polyline
                    pToleranceLine.SpatialReference = pLinearRefSR
                    pToleranceLine.FromPoint = pFromPoint
                    pToleranceLine.ToPoint = pToPoint
                    lLinearRefTolerance = pToleranceLine.Length
                End If
                ' Reach code and measure are published as WSHDREACHCODE and WSHDMEASURE, and
                ' written to the point, only when a linear reference feature is set.
                If Not pLinearRefFeature Is Nothing Then
                    AsReachCodeFieldValue = pLinearRefFeature.Value(CInt(iLinearRefCodeField))
                    dMeasureFieldValue = pLinearRefPoint.M
                    HashtableAddValue(htParams, "WSHDREACHCODE", AsReachCodeFieldValue, False)
                    HashtableAddValue(htParams, "WSHDMEASURE", dMeasureFieldValue, False)
                End If
                'Save the reach ID and the measure to the outlet
                If Not pLinearRefFeature Is Nothing Then
                    pProgMgr.pUtils.SetValue(pDelinPnt, apLinearRef.Name, AsReachCodeFieldValue)
                    ' A NaN measure prints as "NaN", so after uppercasing the string comparison
                    ' skips writing it.
                    If UCase(dMeasureFieldValue.ToString) <> "NAN" Then
                        pProgMgr.pUtils.SetValue(pDelinPnt, apMeasure.Name, dMeasureFieldValue)
                    End If
                End If
            End If

            pRowSubtypes = pDelinPnt
            ' Subtype default values are initialized before the first Store. The point is stored
            ' now so it has an OID before the watershed is created.
            pRowSubtypes.InitDefaultValues()
            pDelinPnt.Store()

            pDelinWshd = fcWatershed.CreateFeature()
            ' The local watershed polygon is the delineated geometry, stored in the same class
            ' that later receives any merged global polygon.
            pDelinWshd.Shape = pWshdGeometry

            If apWshdName.index >= 0 Then
                pDelinWshd.Value(apWshdName.index) = sPId
            End If
            If apWshdDesc.index >= 0 Then
                pDelinWshd.Value(apWshdDesc.index) = "W" & HucIndex
            End If

            pProgMgr.pUtils.SetValue(pDelinWshd, FN_HUCIDFIELD, HucIndex)

            'poly id is one less than the point id
            lHydroID = lHydroID - 1
            If apHydroID.index >= 0 Then
                pDelinWshd.Value(apHydroID.index) = lHydroID
            End If

            ' The local watershed is marked as the global one for now. If a merged upstream
            ' polygon is created, the flag moves to that polygon and this one is set to 0.
            If apGlobalWshd.index >= 0 Then
                pDelinWshd.Value(apGlobalWshd.index) = 1
            End If

            If Not apEdited Is Nothing Then
                If apEdited.index >= 0 Then
                    pDelinWshd.Value(apEdited.index) = 0
                End If
            End If

            If Trim(sWarningDelineation) <> "" Then
                If Not apWarningMessage Is Nothing Then
                    If apWarningMessage.index >= 0 Then
                        ' Warnings longer than the field are cut to the field width. For example,
                        ' a 300-character text in a 254-wide field keeps its first 254 characters.
                        If Len(sWarningDelineation) > apWarningMessage.FieldWidth Then
                            pDelinWshd.Value(apWarningMessage.index) = Left(sWarningDelineation, apWarningMessage.FieldWidth)
                        Else
                            pDelinWshd.Value(apWarningMessage.index) = sWarningDelineation
                        End If
                    End If
                End If
            End If

            If Not apExcludeCode Is Nothing Then
                If apExcludeCode.index >= 0 Then
                    pDelinWshd.Value(apExcludeCode.index) = lExcludeCode
                End If
            End If

            'store the changes for the polygon
            pDelinWshd.Store()

            ' The drain ID is copied from the HydroID read back after the first Store, which is
            ' why a second Store follows.
            If apHydroID.index >= 0 Then
                vvalue = pDelinWshd.Value(apHydroID.index)
                If apWshdDrainID.index >= 0 Then
                    pDelinWshd.Value(apWshdDrainID.index) = vvalue
                End If
            End If

            pDelinWshd.Store()

            ' The local watershed's OID marks a successful store. It is used for K_LOID, as the
            ' merged polygon's related ID, and as the fallback merged ID.
            iLOID = pDelinWshd.OID

            'fill the drain id of the point with the hydroid of the watershed
            If apMouthDrainID.index >= 0 And apHydroID.index > 0 Then
                pDelinPnt.Value(apMouthDrainID.index) = pDelinWshd.Value(apHydroID.index)
            End If

            pDelinPnt.Store()

            HashtableAddValue(htParams, K_PNTOID, pDelinPnt.OID, True)
            HashtableAddValue(htParams, K_LOID, pDelinWshd.OID, True)

            ' The HUC junction and edge classes come from the global workspace passed in, not from
            ' the per-HUC workspace.
            cApLayer = HashtableGetValue(htParams, LN_HUCJUNCTION, Nothing, True)
            If Not cApLayer Is Nothing Then
                pHucJunctFeatClass = pProgMgr.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(cApLayer.Name))
            End If
            cApLayer = HashtableGetValue(htParams, LN_HUCEDGE, Nothing, True)
            If Not cApLayer Is Nothing Then
                pHucEdgeFeatClass = pProgMgr.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(cApLayer.Name))
            End If

            ' -1 means no merged polygon was made. In that case the local watershed's OID is
            ' reported as the merged OID at the end.
            iMOID = -1
            If Not (pHucEdgeFeatClass Is Nothing) Then

                ' The geometric network is looked up by the name in K_NETWORKNAME. If it is
                ' absent, no closest edge is searched and no trace runs.
                sTemp = HashtableGetString(htParams, K_NETWORKNAME, "")
                pDataset = ApConfig.GetpDataset(ipGlobalWorkspace, sTemp, esriDatasetType.esriDTAny)
                If pDataset IsNot Nothing Then
                    pNetwork = pDataset
                    pTopo = pPourPoint
                    Try
                        dSearchToleranceNumCells = HashtableGetDouble(htParams, K_SEARCHTOLERANCENUMCELLS, K_DEFAULTSEARCHTOLERANCENUMCELLS)
                    Catch ex As Exception
                        dSearchToleranceNumCells = K_DEFAULTSEARCHTOLERANCENUMCELLS
                    End Try

                    ' The edge search radius in map units. For example, 0.5 cells × 30 gives 15.
                    lSnapToleranceMeters = dSearchToleranceNumCells * lCellSize
                    ' Returns the HUC edge nearest the pour point within the radius, or Nothing.
                    ' The measured distance goes into dClosestFeatureDistanceMeters.
                    pClosestFeature = ApConfig.GetClosestFeature(pPourPoint, pHucEdgeFeatClass, lSnapToleranceMeters, dClosestFeatureDistanceMeters)
                    If (diDebugLevel And 2) = 2 Then
                        If Not pClosestFeature Is Nothing Then
                            write2Log("doDelineationWork: Closest edge oid " & pClosestFeature.OID, False, -1, True)
                        Else
                            write2Log("doDelineationWork: No closest edge found within search distance ", False, -1, True)
                        End If
                    End If
                End If

                If Not (pHucEdgeFeatClass Is Nothing) Then
                    ipHashtableTemp = New ApFramework9.dCollection
                    If Not pClosestFeature Is Nothing Then
                        ' The relationship class named here links network junctions to the
                        ' watershed polygons that get merged. An empty name skips the trace and
                        ' only logs.
                        sTemp = htParams("RelationshipName")

                        'This does the actual trace.
                        'All the features on the network upstream of the edge closest
                        'to the pour point are selected and their related
                        'watersheds are merged with the delineated one.
                        If sTemp <> "" Then
                            ' iCounter decides whether a comma comes before each related OID as
                            ' the list is built.
                            iCounter = 1
                            pDataset = ApConfig.GetpDataset(ipGlobalWorkspace, sTemp, esriDatasetType.esriDTAny)
                            pRelClass = pDataset
                            If Not (pRelClass Is Nothing) Then
                                ' The pour point is copied into a fresh point so the query does
                                ' not change the stored shape.
                                pQueryPoint = New ESRI.ArcGIS.Geometry.Point
                                pOutPoint = pPourPoint
                                pQueryPoint.X = pOutPoint.X
                                pQueryPoint.Y = pOutPoint.Y
                                pOutPoint = New ESRI.ArcGIS.Geometry.Point
                                pPPolyline = pClosestFeature.Shape
                                ' Finds the nearest point on the closest edge without extending
                                ' its ends. d1 is returned as a fraction of the edge length and d2
                                ' is the offset distance. The trace starts from that on-edge
                                ' point.
                                pPPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pQueryPoint, True, pOutPoint, d1, d2, bRightSide)
                                If (diDebugLevel And 2) = 2 Then
                                    write2Log("QueryPoint:" & pQueryPoint.X & ", " & pQueryPoint.Y & ": " & pOutPoint.X & "," & _
                                              pOutPoint.Y & ", " & d1 & ", " & d2, True, lTimer, True)
                                End If
                                ' The returned count is the number of upstream elements selected,
                                ' and pEnumNetEID holds the junction element IDs that are read
                                ' below.
                                lSelectUpstream = _
                                    TraceUpstream(pNetwork, pOutPoint, pMap, esriFlowMethod.esriFMConnected, esriFlowElements.esriFEJunctions, lSnapToleranceMeters, pEnumNetEID, pEnumNetEID2, True)
                                HashtableAddValue(htParams, "SelectUpstream.Count", lSelectUpstream, False)

                                If lSelectUpstream > 0 Then

                                    If (diDebugLevel And 1) = 1 Then
                                        write2Log("doDelineationWork: before merge with upstream hucs lSelectUpstream= " & lSelectUpstream, True, lTimer, True)
                                    End If
                                    ' The bag starts with the local watershed and then gets every
                                    ' related upstream polygon. It uses the local watershed's
                                    ' spatial reference so the union runs in one system.
                                    pGeomBag = New ESRI.ArcGIS.Geometry.GeometryBag
                                    pGeomBag.SpatialReference = pDelinWshd.ShapeCopy.SpatialReference
                                    pGeomColl = pGeomBag
                                    pGeomColl.AddGeometry(pDelinWshd.ShapeCopy)
                                    'Loop through all the polygons selected upstream and union the delineated polygon with them.
                                    pHashtableTemp = GetNetFeatures(pNetwork, pEnumNetEID, pHucJunctFeatClass, True)
                                    x = pHashtableTemp.GetEnumerator
                                    Do While x.MoveNext
                                        de = CType(x.Current, DictionaryEntry)
                                        pTraverseFeature = CType(de.Value, IFeature)
                                        ' Each junction's related polygons are added to the bag.
                                        ' Their OIDs build a comma list such as "12,15,40".
                                        pSet = pRelClass.GetObjectsRelatedToObject(pTraverseFeature)
                                        pSet.Reset()
                                        If pSet.Count > 0 Then
                                            pFlowDirFeature = pSet.Next
                                            Do Until pFlowDirFeature Is Nothing
                                                pTempGeometry = pFlowDirFeature.ShapeCopy
                                                pGeomColl.AddGeometry(pTempGeometry)
                                                If iCounter = 1 Then
                                                    sRelatedOIDs = pFlowDirFeature.OID
                                                Else
                                                    sRelatedOIDs = sRelatedOIDs & "," & pFlowDirFeature.OID
                                                End If
                                                iCounter = iCounter + 1
                                                pFlowDirFeature = pSet.Next
                                            Loop
                                        End If
                                    Loop
                                    If (diDebugLevel And 1) = 1 Then
                                        write2Log("doDelineationWork: merge with upstream hucs before union", True, lTimer, True)
                                    End If
                                    If Not (pGeomColl Is Nothing) Then
                                        ' A union is made only when at least one upstream polygon
                                        ' was added. Otherwise pMergedGeometry stays Nothing and
                                        ' no global feature is created.
                                        If pGeomColl.GeometryCount > 1 Then
                                            pEnumGeom = pGeomBag
                                            pTopo = New ESRI.ArcGIS.Geometry.Polygon
                                            pTopo.ConstructUnion(pEnumGeom)
                                            pMergedGeometry = pTopo
                                        End If
                                    End If
                                    If (diDebugLevel And 1) = 1 Then
                                        write2Log("doDelineationWork: merge with upstream hucs after union", True, lTimer, True)
                                    End If
                                    If Not (apRelatedOIDs Is Nothing) Then
                                        If apRelatedOIDs.index >= 0 Then
                                            ' The related OID list is written to the local
                                            ' watershed and also published under ROIDS.
                                            pDelinWshd.Value(apRelatedOIDs.index) = sRelatedOIDs
                                            pDelinWshd.Store()
                                        End If
                                    End If
                                    HashtableAddValue(htParams, "ROIDS", sRelatedOIDs, False)
                                    If (diDebugLevel And 1) = 1 Then
                                        write2Log("doDelineationWork: before first simplify", True, lTimer, True)
                                    End If
                                    If Not (pMergedGeometry Is Nothing) Then
                                        'This polygon will be put on the watershed layer.
                                        pGWshdFeature = fcWatershed.CreateFeature()
                                        Try
                                        Catch ex As Exception
                                            write2Log("Simplify Merged Polygon: " & ex.ToString, True, -1, True)
                                        End Try
                                        Try
                                            pCleanPoly = pMergedGeometry
                                            If (diDebugLevel And 1) = 1 Then
                                                write2Log("doDelineationWork: before polygon cleanup", True, lTimer, True)
                                            End If
                                            ' Cleanup uses the same area threshold as delineation.
                                            ' If it throws, the raw union is kept.
                                            pCleanPoly = polygonCleanUpWithThreshold(pCleanPoly, lCleanupThresholdAreaSqMeter)
                                            If (diDebugLevel And 1) = 1 Then
                                                write2Log("doDelineationWork: after polygon cleanup", True, lTimer, True)
                                            End If
                                        Catch ex As Exception
                                            pCleanPoly = pMergedGeometry
                                        End Try
                                        If (diDebugLevel And 1) = 1 Then
                                            write2Log("doDelineationWork: after cleanup", True, lTimer, True)
                                        End If
                                        pGWshdFeature.Shape = pCleanPoly

                                        If Not (apRelatedOIDs Is Nothing) Then
                                            If apRelatedOIDs.index > 0 Then
                                                ' On the merged polygon, this field holds the local
                                                ' watershed's OID instead of an OID list.
                                                pGWshdFeature.Value(apRelatedOIDs.index) = iLOID
                                            End If
                                        End If
                                        ' Name and description are written without index checks,
                                        ' so missing fields make this throw into the outer
                                        ' handler.
                                        pGWshdFeature.Value(apWshdName.index) = sPId
                                        pGWshdFeature.Value(apWshdDesc.index) = "GW" & HucIndex
                                        If Not (apGlobalWshd Is Nothing) Then
                                            If apGlobalWshd.index >= 0 Then
                                                pGWshdFeature.Value(apGlobalWshd.index) = 1
                                                ' Exactly one of the two polygons keeps the global
                                                ' flag. Here it moves to the merged polygon.
                                                pDelinWshd.Value(apGlobalWshd.index) = 0
                                            End If
                                        End If
                                        If Not (apEdited Is Nothing) Then
                                            If apEdited.index >= 0 Then
                                                pGWshdFeature.Value(apEdited.index) = 0
                                            End If
                                        End If
                                        If Trim(sWarningDelineation) <> "" Then
                                            If Not (apWarningMessage Is Nothing) Then
                                                If apWarningMessage.index >= 0 Then
                                                    If Len(sWarningDelineation) > apWarningMessage.FieldWidth Then
                                                        pGWshdFeature.Value(apWarningMessage.index) = Left(sWarningDelineation, apWarningMessage.FieldWidth)
                                                    Else
                                                        pGWshdFeature.Value(apWarningMessage.index) = sWarningDelineation
                                                    End If
                                                End If
                                            End If
                                        End If
                                        If Not apExcludeCode Is Nothing Then
                                            If apExcludeCode.index >= 0 Then
                                                pGWshdFeature.Value(apExcludeCode.index) = lExcludeCode
                                            End If
                                        End If
                                        ' The merged polygon takes a new HydroID from the same
                                        ' generator and workspace used for the point.
                                        lHydroID = cPointID.GetNextID(pWorkspace, FN_HYDROID, 2)
                                        pGWshdFeature.Value(apHydroID.index) = lHydroID
                                        pRowSubtypes = pGWshdFeature
                                        pRowSubtypes.InitDefaultValues()
                                        pGWshdFeature.Store()

                                        'store the changes for the polygon
                                        pRowSubtypes = pDelinWshd
                                        pRowSubtypes.InitDefaultValues()
                                        pDelinWshd.Store()

                                        iMOID = pGWshdFeature.OID

                                        ' Both polygons take the merged polygon's HydroID as their
                                        ' drain ID. If this block is skipped, vvalue still holds
                                        ' the local watershed's HydroID from earlier.
                                        If apHydroID.index >= 0 And apWshdDrainID.index >= 0 Then
                                            vvalue = pGWshdFeature.Value(apHydroID.index)
                                            pGWshdFeature.Value(apWshdDrainID.index) = vvalue
                                            pDelinWshd.Value(apWshdDrainID.index) = vvalue
                                        End If
                                        pProgMgr.pUtils.SetValue(pGWshdFeature, FN_HUCIDFIELD, HucIndex)

                                        pGWshdFeature.Store()

                                        'store the changes for the polygon
                                        pDelinWshd.Store()

                                        If apMouthDrainID.index >= 0 Then
                                            ' The pour point's drain ID now points at the merged
                                            ' polygon instead of the local one.
                                            pDelinPnt.Value(apMouthDrainID.index) = vvalue
                                        End If

                                        pDelinPnt.Store()
                                    End If
                                End If
                            Else
                                write2Log("Relationship: " & sTemp & " is not found in global workspace.", False, -1, True)
                            End If
                        Else
                            write2Log("No relationshipClass provided.", False, -1, True)
                        End If
                    End If
                End If
            Else
                write2Log("HUCEdge is not found.", True, -1, True)
            End If

            ' Output features are published only after a local watershed was stored. K_MFEATURE is
            ' the merged polygon when one exists and the local polygon otherwise.
            If iLOID > 0 Then
                HashtableAddValue(htParams, K_OFEATURE, pDelinWshd, False)
                HashtableAddValue(htParams, K_PFEATURE, pDelinPnt, False)
                If iMOID < 0 Then
                    iMOID = iLOID
                    HashtableAddValue(htParams, K_MFEATURE, pDelinWshd, False)
                Else
                    HashtableAddValue(htParams, K_MFEATURE, pGWshdFeature, False)
                End If
            End If

            If (diDebugLevel And 2) = 2 Then
                write2Log("MOID=" & iMOID & ", LOID=" & iLOID & ", PntOID=" & HashtableGetString(htParams, K_PNTOID, ""), False, -1, True)
            End If
            ' K_MOID is written on every successful path, either as the merged OID or as the local
            ' OID fallback.
            HashtableAddValue(htParams, K_MOID, iMOID, True)

        Catch ex As Exception
            ' Any error message is appended directly after an earlier RETURNMSG with no separator.
            ' For example, "X" becomes "XDelineation Error: …".
            If htParams Is Nothing Then htParams = New Hashtable
            If Not htParams Is Nothing Then
                sTemp = HashtableGetString(htParams, "RETURNMSG", "")
                If sTemp = "" Then
                    HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & ex.Message, False)
                Else
                    HashtableAddValue(htParams, "RETURNMSG", sTemp & "Delineation Error: " & ex.Message, True)
                End If
            End If
            write2Log("ERR: ApHydroServer.ApHydroFunctions.doDelineationWork" & ex.ToString, True, -1, True)
            ' Features already stored before the error are not removed, and Finally runs before
            ' proc_Exit.
            GoTo proc_Exit
        Finally

            ' A single timed entry covers the whole call when bit 1 of the debug level is set.
            If (diDebugLevel And 1) = 1 Then
                write2Log("ds_doDelineationWork:", True, lTimer, True)
            End If

            ' COM objects that hold files or locks are released explicitly. Reset returns the
            ' raster analysis environment to its defaults.
            If Not aRasterProps Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(aRasterProps)
                aRasterProps = Nothing
            End If
            If Not pTempWorkspace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pTempWorkspace)
                pTempWorkspace = Nothing
            End If
            If Not dCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(dCursor)
                dCursor = Nothing
            End If
            If Not pRasterAnalEnv Is Nothing Then
                pRasterAnalEnv.Reset()
            End If
            If Not pRasterWorkspace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pRasterWorkspace)
                pRasterWorkspace = Nothing
            End If
            If Not pNetwork Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pNetwork)
                pNetwork = Nothing
            End If
            If Not pFeatureWorkspace2 Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureWorkspace2)
                pFeatureWorkspace2 = Nothing
            End If

            ' A forced collection finalizes any remaining COM wrappers so workspace locks are
            ' freed before returning.
            GC.Collect()

        End Try

' The single exit point, reached both normally and through the early jumps. It returns htParams,
' which may be the table that replaced the caller's during the latitude and longitude step.
proc_Exit:
        Return htParams
    End Function
End Class

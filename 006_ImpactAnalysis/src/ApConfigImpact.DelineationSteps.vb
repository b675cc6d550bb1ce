' Shared helpers for the delineation steps. They snap a point to the nearest cell of a raster
' grid, trace a geometric network from a point, and turn the traced element IDs into features.
' They also test a point against exclusion polygons, drop small parts from a polygon, and compute
' NAD83 and NAD27 latitude and longitude for a point. TraceUpstream fills IEnumNetEID enumerations
' by reference, which is the form GetNetFeatures takes along with the matching feature class and
' junction/edge flag. SnapToGrid pushes a new default raster analysis environment and writes a
' temporary point feature class into the given workspace; its Finally block deletes that dataset
' and restores the previous environment.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Diagnostics
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Output
Imports System.Security.Permissions

Partial Public Class ApConfigImpact
    Inherits ApConfig
    ''' <summary>
    ''' Returns the grid cell point closest to pInputPoint within dSnapDistance and sets iOnRiver to
    ''' 1, or returns pInputPoint itself with iOnRiver 0 when no cell point lies closer than
    ''' dSnapDistance. Only the part of the raster near the point is converted to points, so the
    ''' work grows with the snap distance rather than with the grid size.
    ''' </summary>
    Public Shared Function SnapToGrid(ByVal pProgmgr As ApFramework9.ApProgWorkMgr, ByVal pInputPoint As IPoint, ByVal pGridGeo As IGeoDataset, ByVal dSnapDistance As Double, _
                                      ByVal pWorkspace As IWorkspace, ByRef iOnRiver As Integer) As IPoint
        Dim pBuffergeo As IGeometry = Nothing
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim pFeature1 As IFeature = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pNearPnt As IPoint = Nothing
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim ltickstart As Long
        Dim dTempdis As Double
        Dim dNeardist As Double
        Dim pRasterToPointConvOp As IConversionOp
        Dim pDataset As IDataset
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pNearPoint As IPoint
        Dim pOutVectorExtent As IGeoDataset
        Dim pOutPoint As IPoint
        Dim pPoint1 As IPoint
        Dim pProximityOp As IProximityOperator
        Dim pSpatialFilter As ISpatialFilter
        Dim pTopoOp As ITopologicalOperator
        Dim strTempOutDataset As String
        ltickstart = Date.Now.Ticks
        Try
            'create a buffer around pinputpoint
            pRasterToPointConvOp = New RasterConversionOp
            pRasterAnalysisEnv = pRasterToPointConvOp
            pTopoOp = pInputPoint
            ' The clip buffer is twice the snap radius, so its envelope fully contains the later
            ' search buffer. For example, a snap distance of 100 gives a radius-200 buffer and a
            ' 400 by 400 envelope centred on the point.
            pBuffergeo = pTopoOp.Buffer((2 * dSnapDistance))
            'clip pGridGeo with the pBuffergeo
            apProgMgr.pUtils.SetAnalysisEnvironment(pGridGeo, pBuffergeo.Envelope)
            pRasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pBuffergeo.Envelope, pGridGeo)

            ' The clipped extent becomes the default environment so the conversion operator
            ' created next works only on that window; RestoreToPreviousDefaultEnvironment in
            ' Finally undoes this even after an error.
            pRasterAnalysisEnv.SetAsNewDefaultEnvironment()
            pRasterToPointConvOp = New RasterConversionOp
            ' The tick count makes the temporary name differ between calls, so separate runs do
            ' not reuse one dataset name.
            strTempOutDataset = "StrPt" & Date.Now.Ticks
            pFeatureWorkspace = pWorkspace
            pOutVectorExtent = pProgmgr.pUtils.GetDatasetByName(0, pWorkspace.PathName, "*", strTempOutDataset, esriDatasetType.esriDTFeatureClass, pFeatureWorkspace)
            ' A leftover dataset with the same name is deleted, with temp-file removal as the
            ' fallback when deletion throws; if it cannot be deleted, a unique name is generated
            ' instead.
            If Not pOutVectorExtent Is Nothing Then
                pDataset = pOutVectorExtent
                If pDataset.CanDelete Then
                    Try
                        pDataset.Delete()
                    Catch ex As Exception
                        apProgMgr.pUtils.try2RemoveTempFiles(pWorkspace.PathName, strTempOutDataset)
                    End Try
                Else
                    strTempOutDataset = pProgmgr.pUtils.GetUniqueFeatureClassName(pFeatureWorkspace, strTempOutDataset)
                End If

            End If
            Try
                ' Each raster cell inside the clipped extent becomes one point feature in the
                ' temporary class.
                pOutVectorExtent = pRasterToPointConvOp.RasterDataToPointFeatureData(pGridGeo, pWorkspace, strTempOutDataset)

                pNearPoint = New PointClass
                ' Starting the best distance at dSnapDistance means only points strictly closer
                ' than the snap distance can be chosen.
                dNeardist = dSnapDistance
                pProximityOp = pInputPoint
                pFeatureClass = pOutVectorExtent
                pTopoOp = pInputPoint
                pSpatialFilter = New SpatialFilterClass
                ' The search buffer uses the plain snap distance, so only cell points within that
                ' radius are examined in the loop.
                pBuffergeo = pTopoOp.Buffer(dSnapDistance)
                With pSpatialFilter
                    .Geometry = pBuffergeo
                    .GeometryField = pFeatureClass.ShapeFieldName
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With
                'select grid point within specified distance of the stream
                pFeatureCursor = pFeatureClass.Search(pSpatialFilter, False)
                pOutVectorExtent = Nothing
                pFeature1 = pFeatureCursor.NextFeature
                pPoint1 = New PointClass
                Do Until pFeature1 Is Nothing
                    If Not pFeature1.Shape.IsEmpty Then
                        pNearPnt = pFeature1.Shape
                        pPoint1.X = pNearPnt.X
                        pPoint1.Y = pNearPnt.Y
                        dTempdis = pProximityOp.ReturnDistance(pPoint1)
                        ' The strict comparison keeps the first point met when two points are
                        ' equally close.
                        If dTempdis < dNeardist Then
                            dNeardist = dTempdis
                            pOutPoint = pFeature1.Shape
                        End If
                    End If
                    pFeature1 = pFeatureCursor.NextFeature
                Loop


            Catch ex As Exception
                write2Log("SnapToGrid " & ex.ToString, True, -1, True)
            End Try
            ' An error inside the conversion or search is logged above and falls through to here,
            ' so the caller still gets a point and an iOnRiver value.
            If pOutPoint Is Nothing Then
                pOutPoint = pInputPoint
                iOnRiver = 0
            Else
                iOnRiver = 1
            End If
        Catch ex As Exception
            write2Log("SnapToGrid " & ex.ToString, True, -1, True)
        Finally
            ' COM objects are released explicitly so the geodatabase cursor and feature do not
            ' hold locks on the temporary dataset before it is deleted.
            If Not pBuffergeo Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pBuffergeo)
                pBuffergeo = Nothing
            End If
            If Not pFeature1 Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeature1)
                pFeature1 = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' The temporary point class is deleted here, and any files left behind are then
            ' removed by name.
            If Not pFeatureClass Is Nothing Then
                pDataset = pFeatureClass
                If pDataset.CanDelete Then
                    pDataset.Delete()
                End If
            End If

            If Not pWorkspace Is Nothing Then
                apProgMgr.pUtils.try2RemoveTempFiles(pWorkspace.PathName, strTempOutDataset)
            End If
            If (WebDebug And 1) = 1 Then
                write2Log("SnapToGrid: ", False, ltickstart, True)
            End If
            ' pRasterAnalysisEnv is only set once the Try has begun, so the restore is skipped
            ' when the failure came earlier.
            If Not pRasterAnalysisEnv Is Nothing Then
                pRasterAnalysisEnv.RestoreToPreviousDefaultEnvironment()
            End If
        End Try
        Return pOutPoint
    End Function


    ''' <summary>
    ''' Maps network element IDs to features of one feature class, keyed by object ID. bIsJunction
    ''' chooses whether each EID is read as a junction or as an edge, so it must match the kind of
    ''' enumeration passed in. Errors are logged, and whatever was collected so far is returned.
    ''' </summary>
    Public Shared Function GetNetFeatures(ByVal pGeoNet As IGeometricNetwork, ByVal pEnumNetEID As IEnumNetEID, ByVal pFeatureClass As IFeatureClass, ByVal bIsJunction As Boolean) As Hashtable
        Dim pNetElements As INetElements
        Dim lCount As Long
        Dim pNetFeature As INetworkFeature
        Dim QueryIDs As Long
        Dim ClassID As Long
        Dim SubID As Long
        Dim lEID As Long
        Dim iCount As Integer
        Dim htNetFeatures As New Hashtable
        Try
            'IGeometricNetwork enumerating all juntion features in Pipes Geometric Network
            pNetElements = pGeoNet.Network
            lCount = 0
            lEID = pEnumNetEID.Next()
            iCount = pFeatureClass.FeatureClassID
            ' The enumeration returns 0 once it is exhausted, which ends the loop.
            Do Until lEID = 0
                lCount = lCount + 1
                If bIsJunction Then ' junction
                    pNetElements.QueryIDs(lEID, esriElementType.esriETJunction, ClassID, QueryIDs, SubID)
                Else 'edge

                    pNetElements.QueryIDs(lEID, esriElementType.esriETEdge, ClassID, QueryIDs, SubID)
                End If
                ' Elements belonging to other feature classes in the network are skipped; only
                ' those whose class ID equals this class's FeatureClassID are fetched.
                If ClassID = iCount Then
                    pNetFeature = pFeatureClass.GetFeature(QueryIDs)
                    ' QueryIDs holds the element's object ID here, so features are keyed by object
                    ' ID.
                    HashtableAddValue(htNetFeatures, QueryIDs, pNetFeature, False)
                End If
                lEID = pEnumNetEID.Next()
            Loop
        Catch ex As Exception
            write2Log("GetNetFeatures:" & ex.ToString, True, -1, True)
        Finally
            write2Log("EndD of GetNetFeatures", True, -1, True)
        End Try
        Return htNetFeatures
    End Function
    ''' <summary>
    ''' Traces the network from the element nearest pPoint, using FlowMethod and FlowElements, and
    ''' fills pJunctionEIDs and pEdgeEIDs. The return value is the number of junctions plus edges
    ''' found; for example, 5 junctions and 4 edges give 9. It returns 0 when no element lies within
    ''' dSnapDist and -1 when an exception occurs.
    ''' </summary>
    Public Shared Function TraceUpstream(ByVal pGeoNet As IGeometricNetwork, ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal FlowMethod As esriFlowMethod, _
                    FlowElements As esriFlowElements, ByVal dSnapDist As Double, ByRef pJunctionEIDs As IEnumNetEID, ByRef pEdgeEIDs As IEnumNetEID, Optional ByVal CheckJunction As Boolean = True) As Long
        'This function does a find upstream down from the starting point
        'user must provide the map and the flow method or direction for the trace such as "upstream" or "downstream"
        'user must also provide an array of the element types they want to return from the trace
        'two enumNetEIDs are returned from the function
        Dim ltickstart As Long
        ltickstart = Date.Now.Ticks
        ' Get the trace flow solver
        Dim iCount As Integer
        Dim pEdgeFlagArr(1) As IEdgeFlag
        Dim pTmpGeom As IGeometry
        Dim lJuncEID As Long
        Dim lEID As Long
        Dim pJunctionFlagArr(1) As IJunctionFlag
        Dim pJunctionFlag As INetFlag
        Dim pNetSolver As INetSolver
        Dim pNetwork As INetwork
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pPointToEid As IPointToEID


        ' Perform the trace.
        ' Create an array of NetFlags.

        lJuncEID = 0
        Try
            pNetwork = pGeoNet.Network
            pTraceFlowSolver = New TraceFlowSolver
            pNetSolver = pTraceFlowSolver
            pNetSolver.SourceNetwork = pNetwork
            Dim pNetElements As INetElements
            pNetElements = pNetwork
            'Get the nearest edge to the input point and set it in the Network analysis
            pPointToEid = New PointToEID
            With pPointToEid
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist
            End With
            If (WebDebug And 2) = 2 Then
                write2Log("Trace upstream: snap distance = " & dSnapDist, False, -1, True)
            End If
            Dim psearchpoint As IPoint
            Dim pnearestJuncPoint As IPoint
            ' A fresh point carrying only the X and Y values is used for the nearest-element
            ' searches.
            psearchpoint = New PointClass
            psearchpoint.X = pPoint.X
            psearchpoint.Y = pPoint.Y

            write2Log("psearchpoint " & psearchpoint.X & " " & psearchpoint.Y, False, -1, True)
            pnearestJuncPoint = New PointClass
            ' A junction origin is tried first; lJuncEID starts at 0, so turning CheckJunction off
            ' or finding no junction within the tolerance both lead to the edge search below.
            If CheckJunction Then
                pPointToEid.GetNearestJunction(psearchpoint, lJuncEID, pnearestJuncPoint)
                If (WebDebug And 2) = 2 Then
                    write2Log("Trace upstream: junction lEID = " & lJuncEID, False, -1, True)
                End If
                If lJuncEID > 0 Then
                    Dim UserClassID, UserID, UserSubID As Integer
                    pNetElements.QueryIDs(lJuncEID, esriElementType.esriETJunction, UserClassID, UserID, UserSubID)
                    pJunctionFlag = New JunctionFlag
                    With pJunctionFlag
                        .UserClassID = UserClassID
                        .UserID = UserID
                        .UserSubID = UserSubID
                        .Label = "Junction"
                    End With
                    pJunctionFlagArr(0) = pJunctionFlag
                    pTraceFlowSolver.PutJunctionOrigins(1, pJunctionFlagArr(0))
                End If
            End If
            ' The edge origin is used only when no junction origin was set, so the solver never
            ' gets both kinds of origin from this method.
            If lJuncEID <= 0 Then ' use edge
                Dim pEdgeFlag As INetFlag
                Dim dSearchDist As Double
                Dim UserClassID, UserID, UserSubID As Integer

                pPointToEid.GetNearestEdge(psearchpoint, lEID, pTmpGeom, dSearchDist)
                If (WebDebug And 2) = 2 Then
                    write2Log("Trace upstream: edge lEID = " & lEID, False, -1, True)
                End If
                If lEID > 0 Then
                    pNetElements.QueryIDs(lEID, esriElementType.esriETEdge, UserClassID, UserID, UserSubID)
                    pEdgeFlag = New EdgeFlag
                    With pEdgeFlag
                        .UserClassID = UserClassID
                        .UserID = UserID
                        .UserSubID = UserSubID
                        .Label = "Edge"
                    End With
                    pEdgeFlagArr(0) = pEdgeFlag
                    ' Put the elements in the flag array into the trace solver as the edge origins.
                    pTraceFlowSolver.PutEdgeOrigins(1, pEdgeFlagArr(0))
                    write2Log("trace upstream first try leid " & lEID, False, -1, True)
                Else
                    write2Log("TraceUpstream:No nearby network element is found.", False, -1, True)
                End If

            End If
            ' Keep some statistics on the elements that are found upstream.
            If lEID > 0 OrElse lJuncEID > 0 Then
                ' Find the upstream elements and put the results into objects passed by reference
                ' from the function call.
                pTraceFlowSolver.FindFlowElements(FlowMethod, FlowElements, pJunctionEIDs, pEdgeEIDs)

                ' Get the number of junctions found.
                If Not pJunctionEIDs Is Nothing Then
                    ' Each enumeration is checked separately because the solver may return only
                    ' one of them, depending on FlowElements.
                    iCount = pJunctionEIDs.Count
                End If


                ' Get the number of edges found.
                If Not pEdgeEIDs Is Nothing Then
                    iCount = iCount + pEdgeEIDs.Count

                End If
            Else
                ' With no element found, pTmpGeom refers to the caller's point object, so Project
                ' changes pPoint in place into the network's spatial reference.
                pTmpGeom = pPoint
                pTmpGeom.Project(CType(pGeoNet, IGeoDataset).SpatialReference)
                psearchpoint = pTmpGeom
            End If

        Catch ex As Exception
            write2Log("TraceUpstream: " & ex.ToString, False, -1, True)
            ' -1 lets callers tell a failed trace apart from a trace that found nothing (0).
            iCount = -1
        Finally
            If (WebDebug And 1) = 1 Then
                write2Log("TraceUpstream: ", False, ltickstart, True)
            End If
        End Try
        Return iCount
    End Function


    ''' <summary>
    ''' Finds every exclusion polygon that intersects pPoint and returns their reasons joined with
    ''' semicolons. bDelineate ends False if any of them has code 1. iExcludeCode receives the last
    ''' non-null code when that code is numeric. With no intersecting polygon, the result is an
    ''' empty string and bDelineate is True.
    ''' </summary>
    Public Shared Function CheckExcludeZone(ByVal pPoint As IPoint, ByVal pExcludePolyFC As IFeatureClass, ByVal ExcludeReasonFieldIndex As Integer, ByVal ExcludeCodeFieldIndex As Integer, _
                                            ByRef bDelineate As Boolean, ByRef iExcludeCode As Integer) As String
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim exludeReason As String = ""
        Dim ltickstart As Long
        Dim pSpatialCriteria As ISpatialFilter
        Dim sCode As String
        Dim sReasons As String

        ltickstart = Date.Now.Ticks
        Try
            sCode = ""
            exludeReason = ""
            sReasons = ""
            ' Delineation is allowed unless an intersecting polygon forbids it.
            bDelineate = True
            pSpatialCriteria = New SpatialFilter
            pSpatialCriteria.Geometry = pPoint
            pSpatialCriteria.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSpatialCriteria.GeometryField = pExcludePolyFC.ShapeFieldName
            pFeatureCursor = pExcludePolyFC.Search(pSpatialCriteria, False)
            pFeature = pFeatureCursor.NextFeature
            Do Until pFeature Is Nothing
                ' Reasons are joined in cursor order; for example, polygons with reasons "A" and
                ' "B" give "A;B".
                If sReasons <> "" Then
                    sReasons = sReasons & ";" & pFeature.Value(ExcludeReasonFieldIndex)
                Else
                    sReasons = pFeature.Value(ExcludeReasonFieldIndex)
                End If
                If Not IsDBNull(pFeature.Value(ExcludeCodeFieldIndex)) Then
                    ' Each later non-null code overwrites the earlier one, so only the last
                    ' polygon's code survives.
                    sCode = pFeature.Value(ExcludeCodeFieldIndex)
                End If
                ' Null codes are tested first so the comparison with 1 runs only on real values.
                If Not IsDBNull(pFeature.Value(ExcludeCodeFieldIndex)) AndAlso pFeature.Value(ExcludeCodeFieldIndex) = 1 Then
                    bDelineate = False
                End If
                pFeature = pFeatureCursor.NextFeature
            Loop
            exludeReason = sReasons
            ' A non-numeric or empty code leaves iExcludeCode at whatever value the caller passed
            ' in.
            If IsNumeric(sCode) Then
                iExcludeCode = sCode
            End If
        Catch ex As Exception
            write2Log("CheckExcludeZone: " & ex.ToString, True, -1, True)
            ' On error the point is treated as excluded: delineation is blocked and the reason
            ' text carries the error message.
            exludeReason = "The exclusion zones could not be checked: " & ex.Message
            iExcludeCode = 0
            bDelineate = False
        Finally
            If Not pFeature Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If (WebDebug And 1) = 1 Then
                write2Log("CheckExcludeZone: ", False, ltickstart, True)
            End If
        End Try
        Return exludeReason
    End Function

    ''' <summary>
    ''' Removes parts of a multipart polygon whose area is below dthresholdArea and returns the same
    ''' polygon object. With the default threshold of 0, no part has an absolute area below 0, so
    ''' nothing is removed.
    ''' </summary>
    Public Shared Function polygonCleanUpWithThreshold(ByVal pGeom As IGeometry, Optional ByVal dthresholdArea As Double = 0) As IGeometry
        Dim pPoly As IPolygon
        Dim pGeomColl As IGeometryCollection
        Dim lGeom As Integer
        Dim pArea As IArea
        Dim i As Integer
        Try
            i = 0
            pPoly = pGeom
            pGeomColl = pPoly
            ' A single-part polygon is returned unchanged whatever its area.
            If pGeomColl.GeometryCount > 1 Then
                For lGeom = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pArea = pGeomColl.Geometry(lGeom)
                    If pArea.Area < dthresholdArea Then
                        i = i + 1
                    End If
                Next
                ' Parts are removed only if at least one part is above the threshold. For example,
                ' with parts of area 10, 2 and 50 and a threshold of 5, only the 2 is removed; if
                ' all three parts were below 5, none would be removed.
                If i < pGeomColl.GeometryCount Then
                    ' The loop walks backwards so that removing one part does not shift the
                    ' indexes of the parts still to be visited.
                    For lGeom = pGeomColl.GeometryCount - 1 To 0 Step -1
                        pArea = pGeomColl.Geometry(lGeom)
                        If Math.Abs(pArea.Area) < dthresholdArea Then
                            pGeomColl.RemoveGeometries(lGeom, 1)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            pPoly = pGeom
            write2Log("Error in cleanup: " & ex.Message, False, -1, True)
        End Try
        Return pPoly
    End Function
    ''' <summary>
    ''' Writes the point's NAD83 and NAD27 geographic coordinates into htparams and returns that
    ''' same table. The point feature class's spatial reference is passed to doProjection as the
    ''' source alongside each target system.
    ''' </summary>
    Public Shared Function ComputeLatLonFromPoint(ByVal pMap As IMap, ByVal pPoint As IPoint, _
                      ByVal pPointFC As IFeatureClass, ByRef htparams As Hashtable) As Hashtable
        Dim pInputPoint As IPoint
        Dim pSrsForInputFC As ISpatialReference2
        Dim pGCS2 As ISpatialReference2
        Dim pGCS1 As ISpatialReference2
        Dim pSrsFact1 As ISpatialReferenceFactory2
        Dim pSrsFact2 As ISpatialReferenceFactory2
        Dim pGeoDs As IGeoDataset
        Try
            'make a clone 
            pInputPoint = pPoint
            pGeoDs = pPointFC
            pSrsForInputFC = pGeoDs.SpatialReference
            pSrsFact1 = New SpatialReferenceEnvironment
            pGCS1 = pSrsFact1.CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_NAD1983)
            ' The NAD83 result replaces pPoint locally; its Y goes into K_LAT and its X into
            ' K_LON.
            pPoint = doProjection(pPoint, pGCS1, pSrsForInputFC, "", "")
            pSrsFact2 = New SpatialReferenceEnvironment
            pGCS2 = pSrsFact2.CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_NAD1927)
            ' The NAD27 result is kept in pInputPoint so that both projected points are available
            ' when the table is filled.
            pInputPoint = doProjection(pInputPoint, pGCS2, pSrsForInputFC, "", "")
            ' The final True argument is passed to every add, so repeated calls write the same
            ' four keys each time.
            HashtableAddValue(htparams, K_LAT, pPoint.Y, True)
            HashtableAddValue(htparams, K_LON, pPoint.X, True)
            HashtableAddValue(htparams, K_LATNAD27, pInputPoint.Y, True)
            HashtableAddValue(htparams, K_LONNAD27, pInputPoint.X, True)

        Catch ex As Exception
            ' A failure is only logged; keys added before the error remain in htparams and the
            ' rest are absent.
            write2Log(ex.ToString & " in ComputeLatLon", False, -1, True)
        End Try
        Return htparams
    End Function

End Class

' Traces a drawn line to the river network and builds an elevation profile along a polyline, as
' shared methods of ApConfigImpact. GetLine2River finds the river crossing nearest the start of
' the drawn line and returns the part of the line up to that crossing. It hands back the crossing
' point, the crossing set, the reach code and the feature ID through ByRef arguments. doZProfile
' samples a polyline into PointElev records with station distances, and reads elevations from
' per-HUC rasters under the configured global data path when no sampled vertex has a nonzero Z.
' doZProfile reads its inputs from the caller's Hashtable, writes its results, messages and
' intermediate objects into it, and returns that same table.
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.io
Imports ADODB
Imports Microsoft.Office.Interop.Word
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.System
Imports ESRI.ArcGIS.SystemUI
Imports ApFramework9
Imports ApUniqueIDMgr
Imports AHMapExporter
Imports MSXML2

Imports System.Runtime.Serialization.Formatters.Soap


Imports System.Math
Imports System.Data.SqlClient

Partial Public Class ApConfigImpact : Inherits ApConfig

    ''' <summary>
    ''' Works in two passes. The first pass keeps the river features whose end point projects
    ''' nearest the start of pLineCost. The second pass intersects pLineCost with each kept feature
    ''' and picks the crossing nearest the line's start. Returns the subcurve of pLineCost from its
    ''' start to that crossing, or Nothing if no crossing is found. The ByRef outputs are written
    ''' only when a crossing beats the current minimum, so they keep the caller's values otherwise.
    ''' </summary>
    Public Shared Function GetLine2River(ByVal pFCRiver As IFeatureClass, ByVal pLineCost As IPolyline, ByRef pPointIntersect As IPoint, ByRef dMinDist As Double, _
    ByVal iReachCodeFld As Integer, ByRef sReachCode As String, ByRef pPointsIntersect As IPointCollection, Optional ByRef lEdgeID As Integer = -1) As IPolyline
        Dim pQueryEnv As IEnvelope
        Dim pFeatColl As IFeatureCursor = Nothing
        Dim j As Integer
        Dim sCrossingLayer As String
        Dim iCrossingHydroID As Integer
        Dim dFromM As Double
        Dim dToM As Double
        Dim blnHasM As Boolean
        Dim pPolyline As IPolyline
        Dim iStartAdded As Integer
        Dim pFeatLayer2 As IFeatureLayer
        Dim pFeature As IFeature
        Dim pEnumFeature As IEnumFeature
        Dim dDist As Double
        Dim pFromPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim pPoint As IPoint
        Dim dNewDist As Double
        Dim pCrossingPoints As IPointCollection
        Dim dMinDist2 As Double
        Dim pPointIntersect2 As IPoint
        Dim pPolylineOut As IPolyline
        Dim pPointFeatureSP As IPoint
        Dim pPointLineCostSP As IPoint
        Dim pPointFeatureSPCoord As IPoint
        Dim dPointOnSegmentToLineCost As Double
        Dim dPointOnLineCostToLine As Double
        Dim sReachCode2 As String
        Dim ptCol As IPointCollection
        Dim isSmaller As Boolean
        Dim dFeatFromM As Double
        Dim dFeatToM As Double
        Dim pPointIntersect3 As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim cPoint As Integer
        Dim iIntersectPointIndex As Integer

        'locate intersection between drawn line and impact creek
        Dim pFromPoint2 As IPoint = New ESRI.ArcGIS.Geometry.Point
        ' Start time in ticks, handed to the debug log in the Finally block.
        Dim dTimeStart As Double = Date.Now.Ticks

        Try
            ' Double.MaxValue acts as "nothing found yet", so the first real distance always
            ' becomes the minimum.
            dNewDist = Double.MaxValue

            dMinDist2 = Double.MaxValue
            Dim pTopoOp As ITopologicalOperator
            pTopoOp = pLineCost
            dMinDist = Double.MaxValue

            pLineCost.QueryFromPoint(pFromPoint)
            Dim pGeoDs2 As IGeoDataset = pFCRiver
            pFromPoint.Project(pGeoDs2.SpatialReference)

            Dim pQueryFilter As ISpatialFilter

            ' Only river features that intersect the drawn line are returned. The cursor is
            ' non-recycling (False), so each feature stored in the hashtable below stays a
            ' separate object after NextFeature moves on.
            pQueryFilter = New SpatialFilter
            pQueryFilter.Geometry = pLineCost
            pQueryFilter.GeometryField = pFCRiver.ShapeFieldName
            pQueryFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pFeatColl = pFCRiver.Search(pQueryFilter, False)

            Dim pfeature2 As IFeature
            pfeature2 = pFeatColl.NextFeature
            Dim pFromPoint3 As IPoint = New ESRI.ArcGIS.Geometry.Point
            Dim hsReachCodes As New Hashtable
            ' Next hashtable key for features that tie the current minimum; key 1 always holds the
            ' feature that set the minimum.
            Dim dMinDistInt As Integer = 2

            While Not pfeature2 Is Nothing
                Try
                    pPolyline = pfeature2.Shape
                    ' The river's end point is used to rank features before any intersection is
                    ' computed.
                    pPolyline.QueryToPoint(pFromPoint3)

                    ' With asRatio True, dFeatFromM is the position along pLineCost as a fraction
                    ' of its length (0 to 1) of the point nearest the river's end point.
                    pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pFromPoint3, True, pFromPoint2, dFeatFromM, dFeatToM, isSmaller)
                    ' A ratio of exactly 0 is skipped, so a feature whose end point projects onto
                    ' the very start of the line never becomes a candidate.
                    If dFeatFromM > 0 Then
                        If dFeatFromM < dMinDist Then
                            'Need to rematch
                            dMinDist = dFeatFromM
                            ' A strictly smaller ratio discards all earlier candidates and
                            ' restarts the key numbering. Example: ratios 0.5, 0.3, 0.3 leave only
                            ' the two 0.3 features, at keys 1 and 2.
                            hsReachCodes = New Hashtable
                            dMinDistInt = 2
                            ApConfigBasic.HashtableAddValue(hsReachCodes, 1, pfeature2, True)
                        ElseIf dFeatFromM = dMinDist Then
                            ' Equal ratios are kept side by side, so every tied feature gets
                            ' tested for crossings in the second pass.
                            ApConfigBasic.HashtableAddValue(hsReachCodes, dMinDistInt, pfeature2, True)
                            dMinDistInt = dMinDistInt + 1
                        End If

                    End If


                Catch ex As Exception
                    ' A failure on one feature is logged and the loop moves on to the next one.
                    ApConfigBasic.write2Log("GetLine2River:" & ex.ToString, False, -1, True)
                End Try
                pfeature2 = pFeatColl.NextFeature
            End While

            If Not pFeatColl Is Nothing Then
                ' Released here so the cursor is not held during the geometry work; the Finally
                ' block checks again in case an exception skipped this step.
                Marshal.ReleaseComObject(pFeatColl)
                pFeatColl = Nothing
            End If

            ' dMinDist is reused, now holding the ratio along pLineCost of the nearest actual
            ' crossing.
            dMinDist = Double.MaxValue
            Dim psegment As ISegment

            For Each pFeature In hsReachCodes.Values
                Try

                    pPolyline = pFeature.Shape
                    ' Zero-dimension intersection gives the crossing points between the drawn line
                    ' and this river feature.
                    pCrossingPoints = pTopoOp.Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension)

                    cPoint = pCrossingPoints.PointCount

                    If cPoint > 0 Then
                        For j = 0 To cPoint - 1
                            'Output intersection point
                            pPoint = pCrossingPoints.Point(j)
                            'get Distance From start point of line cost
                            pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pFromPoint3, dFeatFromM, dFeatToM, isSmaller)
                            ' Ratios from all candidates' crossings are compared in one pool, so
                            ' the winner is the crossing closest to the start of the drawn line,
                            ' whichever feature it lies on.
                            If dFeatFromM < dMinDist Then
                                dMinDist = dFeatFromM
                                pPointIntersect = pFromPoint3
                                ' lEdgeID keeps the default -1 when no crossing is found.
                                lEdgeID = pFeature.OID

                                ' pPointIntersect3 becomes the point on the river polyline nearest
                                ' the crossing; it replaces pPointIntersect after the loop.
                                pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPointIntersect3, dFeatFromM, dFeatToM, isSmaller)
                                ' The whole crossing set of the winning feature is returned, not
                                ' only the nearest crossing.
                                pPointsIntersect = pCrossingPoints
                                ' This runs only for the candidate with the nearest crossing so
                                ' far. A negative field index leaves sReachCode untouched.
                                If iReachCodeFld >= 0 Then
                                    sReachCode = "" & pFeature.Value(iReachCodeFld)
                                End If
                            End If

                        Next
                    End If


                Catch ex As Exception
                    ' Errors on one candidate are logged and the remaining candidates are still
                    ' tested.
                    ApConfigBasic.write2Log("GetLine2River: 1 " & ex.ToString, False, -1, True)
                End Try
            Next


            ' GetSubcurve with asRatio True cuts from the start to the winning ratio. Example: a
            ' 1000 m line crossed at ratio 0.4 yields its first 400 m.
            If Not pPointIntersect Is Nothing Then
                pPolylineOut = New ESRI.ArcGIS.Geometry.Polyline
                pLineCost.GetSubcurve(0.0, dMinDist, True, pPolylineOut)
            End If
            ' pPointIntersect3 is created at declaration, so it is never Nothing; IsEmpty tells
            ' whether a crossing actually filled it.
            If Not pPointIntersect3 Is Nothing Then
                If Not pPointIntersect3.IsEmpty Then
                    pPointIntersect = pPointIntersect3
                End If
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("GetLine2River: 3" & ex.ToString, False, -1, True)
        Finally
            ' Covers the exit path when an exception skipped the release after the first pass.
            If Not pFeatColl Is Nothing Then
                Marshal.ReleaseComObject(pFeatColl)
                pFeatColl = Nothing
            End If
            ' Timing is logged only when bit 1 of the debug level is set.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("doRaindropTrace: ", True, CLng(dTimeStart), True)
            End If
        End Try
        ' pPolylineOut stays Nothing when nothing was crossed or an exception occurred before the
        ' subcurve step.
        GetLine2River = pPolylineOut
        Exit Function
    End Function

    ''' <summary>
    ''' Builds the profile in stages. It reads settings and spatial references, projects the
    ''' polyline if needed and samples its vertices into PointElev records. When the samples hold no
    ''' nonzero Z, it resolves HUCs, opens each HUC's raster, densifies the points and reads their
    ''' elevations. The result list goes into htParams under K_lPOINTELEV, and failures are reported
    ''' under RETURNMSG. Callers read results from htParams, which is also the return value.
    ''' </summary>
    Public Shared Function doZProfile(ByVal pPolyline As IPolyline, ByVal pMap As IMap, ByVal bNeedProjection As Boolean, ByVal htParams As Hashtable, Optional ByVal hucindex As String = "") As Hashtable
        Dim bIsFirstZM As Boolean, bZAware As Boolean
        Dim sErrMsg As String
        Dim pProjSWMM As IProjectedCoordinateSystem
        Dim pSRMap As ISpatialReference2
        Dim pSRLineTable As ISpatialReference2
        Dim pActiveView As IActiveView
        Dim pEnv As IEnvelope
        Dim i As Integer
        Dim pWorkspace As IFeatureWorkspace
        Dim sLineLayerName As String
        Dim sYName As String
        Dim pPORFeatClass As IFeatureClass
        Dim cPoints As Integer
        Dim cPointLine As Integer
        Dim pSR As ISpatialReference2
        Dim i2 As Integer
        Dim pPointCollection As IPointCollection
        Dim ptTemp As IPoint
        Dim nStep As Integer
        Dim pPointElev As PointElev
        Dim pProjIn As IProjectedCoordinateSystem
        Dim pLinearUnitFrom As ILinearUnit
        Dim pLinearUnitTo As ILinearUnit
        Dim pPointIn As IPoint
        Dim pPointOut As IPoint
        Dim pProjOut As IProjectedCoordinateSystem
        Dim ptPointFromNearest As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim dFromM As Double
        Dim dDistalM As Double
        Dim blisSmaller As Boolean
        Dim ptPointNear As IPoint
        Dim dNear As Double
        Dim dDistal As Double
        Dim pPointProTmp As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim lstPointCollect As List(Of IPointCollection)
        Dim pCUPointsCollect As IPointCollection
        Dim pCUPointCollect2 As IPointCollection

        Dim lstPnt As List(Of PointElev)
        Dim lstPointElev As List(Of PointElev)
        Dim pRasterWorkspace As IRasterWorkspace
        Dim pResFeatCursor As IFeatureCursor
        Try


            ' Defaults in place before configuration and input are read.
            Dim nIntervals As Integer = 5
            Dim bIsUserM As Boolean = False
            Dim bDEMAsZ As Boolean = True
            Dim bHasDEM As Boolean = False
            Dim bDEMProcessed As Boolean = False
            Dim dDEMCS As Double = 1.0
            Dim dmCutSpacing As Double
            Dim sDEMName As String
            Dim pDEMDataset As IRasterDataset
            Dim pDEMRaster As IRaster
            Dim pProjOutWS As ISpatialReference
            Dim pGeoDsDEM As IGeoDataset
            Dim lPointElev As List(Of PointElev)
            Dim sDEMError As String
            Dim dProjOutDEMCS As Double
            Dim dProjInDEMCS As Double
            Dim pProjDEM As IProjectedCoordinateSystem
            Dim pTopoOp As ITopologicalOperator
            Dim pPoint As IPoint
            Dim pPoint2 As IPoint
            Dim pDEMLayer As IRasterLayer
            Dim pResampledDEMRaster As IRaster2
            Dim pRasLayer As IRasterLayer
            Dim pGeoDs As IGeoDataset
            Dim oHUCPoints2 As IPointCollection
            Dim pGeomP As IGeometry
            Dim oHUCPoint As IPoint
            Dim oHUCPointLast As IPoint
            Dim lNearestPointIndex As Integer
            Dim i3 As Integer

            Dim pEnvelope As IEnvelope

            Dim pProgWorkMgr As ApProgWorkMgr
            Dim pApUtilsGen As ApUtilsGen
            Dim sXmlConfig As String
            Dim sCFGName As String
            Dim pFeatWorkspace As IFeatureWorkspace
            Dim pNodes As IXMLDOMNodeList
            Dim pNode As IXMLDOMNode
            Dim pParam As ApParam
            Dim oaLayers As ApLayers
            Dim pFeatClass As IFeatureClass
            Dim oaLayer As ApLayer
            Dim pGeoDataset As IGeoDataset
            Dim oaField As ApField
            Dim pSubRasterLayer As IRasterLayer
            Dim oBandCollection As IRasterBandCollection
            Dim oRasterBand As IRasterBand
            Dim hucindexes As String
            Dim sDataPath As String
            Dim sGlobalDataPath As String
            Dim pNode2 As IXMLDOMNode
            Dim sHUCIndex As String
            Dim pWorkspace2 As IWorkspace
            Dim hucindexes2 As Hashtable
            Dim dtStart As Date
            Dim pQueryEnv As IEnvelope
            Dim dM2Unit As Double
            Dim dM1Unit As Double
            Dim dCUM1Unit As Double
            Dim pLinearUnit1 As ILinearUnit
            Dim pLinearUnit2 As ILinearUnit
            Dim pIdentify As IIdentify
            Dim bElevationsFound As Boolean

            dtStart = Date.Now

            Dim dZMConversionFactor As Double
            Dim dCutLineIntDist As Double

            ' 1.0 factors leave coordinates and Z unchanged when a spatial reference is not
            ' projected.
            dZMConversionFactor = 1.0
            dM2Unit = 1.0
            dM1Unit = 1.0
            dDEMCS = 1.0
            bIsFirstZM = True
            bZAware = False


            ' Relies on the shared apProgMgr being set up before this call; config lookups and
            ' workspace opening go through it.
            pProgWorkMgr = apProgMgr
            pApUtilsGen = pProgWorkMgr.pUtils
            pActiveView = pMap

            pEnv = pActiveView.Extent

            ' The XML config passed in htParams gives the node name used for every
            ' GetFunctionParam lookup below.
            sXmlConfig = ApConfigBasic.HashtableGetString(htParams, ApConfigImpact.K_XMLCONFIG, "")
            sCFGName = configNodeName(sXmlConfig)

            'check for user specified nIntervals

            Try
                ' Out-of-range or unreadable values fall back to 5. Example: 0 or 250 gives 5, and
                ' 200 is kept.
                nIntervals = ApConfigBasic.HashtableGetInteger(htParams, ApConfigImpact.K_nINTERVALS, 5)
                If nIntervals <= 0 Or nIntervals > 200 Then
                    nIntervals = 5
                End If
            Catch ex As Exception
                nIntervals = 5
            End Try

            'Let's CUM to Meters
            If Not pMap Is Nothing Then
                pSRMap = pMap.SpatialReference
            End If
            ' Only a projected map gives a linear unit; dM2Unit stays 1 and sYName stays empty for
            ' geographic or missing references.
            If TypeOf pSRMap Is IProjectedCoordinateSystem Or TypeOf pSRMap Is IProjectedCoordinateSystem2 Or TypeOf pSRMap Is IProjectedCoordinateSystem3 Then
                pProjOut = pSRMap
                pLinearUnit2 = pProjOut.CoordinateUnit
                If Not pLinearUnit2 Is Nothing Then
                    dM2Unit = pLinearUnit2.MetersPerUnit
                    sYName = pProjOut.CoordinateUnit.Name
                End If
            End If

            ' A polyline without a spatial reference is treated as being in the map's reference.
            pSR = pPolyline.SpatialReference
            If pSR Is Nothing And Not pSRMap Is Nothing Then
                pSR = pSRMap
            End If
            ' References are compared by name only; differing names cause the polyline to be
            ' projected at the next step.
            If pSR.Name <> pSRMap.Name Then
               bIsFirstZM = True
            Else
                bIsFirstZM = False
            End If

            If Not bNeedProjection = True Then
                If Not pSRLineTable Is Nothing And Not pSR Is Nothing Then
                    If pSRLineTable.Name <> pSRMap.Name Then
                        bNeedProjection = True
                    End If
                End If
            End If
            Dim pZaware As IZAware
            pZaware = pPolyline
            If pZaware.ZAware = True Then
                bZAware = True
            End If

            ' Z is rescaled from the polyline's unit to the map's unit as a ratio of meters per
            ' unit. Example: feet (0.3048) over meters (1.0) gives 0.3048, so Z 100 becomes 30.48.
            If TypeOf pSR Is IProjectedCoordinateSystem Or TypeOf pSR Is IProjectedCoordinateSystem2 Or TypeOf pSR Is IProjectedCoordinateSystem3 Then
                pProjSWMM = pSR
                pLinearUnit1 = pProjSWMM.CoordinateUnit
                If Not pLinearUnit1 Is Nothing Then
                    dCUM1Unit = pLinearUnit1.MetersPerUnit
                    dZMConversionFactor = pLinearUnit1.ConversionFactor
                End If
                ' The ratio set here replaces the ConversionFactor read just above.
                dZMConversionFactor = dCUM1Unit / dM2Unit
            End If
            If bIsFirstZM = True Then
                pPolyline = doProjection2(pPolyline, pSRMap, pSR, "", "")
            End If

            'Pre Z profile measure conversion
            pPointCollection = pPolyline
            ' The step keeps the sample count near 500 on long lines. Example: 1200 vertices gives
            ' i2 = 2.4, rounded to 2, so the loop runs i = 0 to 599 and takes every second vertex.
            cPoints = pPointCollection.PointCount
            pPointCollection = pPolyline
            lstPointElev = New List(Of PointElev)
            i2 = 1
            If cPoints > 500 Then
                i2 = cPoints / 500
            End If
            ' Each iteration makes one PointElev whose S is the distance along the polyline in its
            ' own units.
            For i = 0 To Int((cPoints - 1) / i2)
                nStep = i * i2
                ' The first sample always has station 0.
                If i = 0 Then
                    pPolyline.QueryFromPoint(pPointProTmp)
                    dFromM = 0
                ElseIf nStep = Int((cPoints - 1) / i2) * i2 Then
                    nStep = cPoints - 1
                    pPolyline.QueryToPoint(pPointProTmp)
                    dFromM = pPolyline.Length
                Else
                    pPointProTmp = pPointCollection.Point(nStep)
                    ' asRatio False makes dFromM an absolute distance along the curve, not a
                    ' fraction.
                    pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointProTmp, False, ptPointFromNearest, dFromM, dDistalM, blisSmaller)
                End If

                ' X, Y and Z always come from the vertex at nStep; the points queried above serve
                ' only to get the station.
                pPointProTmp = pPointCollection.Point(nStep)
                pPointElev = New PointElev
                pPointElev.IsUserPoint = True
                pPointElev.X = pPointProTmp.X
                pPointElev.Y = pPointProTmp.Y
                ' A NaN Z leaves the PointElev default. Any nonzero Z marks the line as already
                ' carrying elevations, which skips the whole raster lookup below.
                If Not Double.IsNaN(pPointProTmp.Z) Then
                    pPointElev.Z = pPointProTmp.Z * dZMConversionFactor
                    If pPointProTmp.Z <> 0 Then
                        bHasDEM = True
                    End If
                End If
                pPointElev.S = dFromM

                lstPointElev.Add(pPointElev)
            Next i
            Dim pPolyline2 As IPolyline

            If Not bHasDEM Then

                ' A cell size of 0 makes the first opened raster supply the real cell size.
                dDEMCS = 0

                'MUST USE GLOBAL GEODATABASE
                sDataPath = pProgWorkMgr.GetFunctionParam(sCFGName, ApConfigImpact.K_GLOBALDELINEATION, ApConfigImpact.K_DATAPATH, "")

                ' A trailing backslash is required because the HUC index is appended directly to
                ' this path when each raster workspace is opened.
                sDataPath = IIf(VB.Right(sDataPath, 1) = "\", sDataPath, sDataPath & "\")

                sGlobalDataPath = sDataPath

                ApConfigBasic.HashtableAddValue(htParams, K_DATAPATH, sDataPath, False)

                sDataPath = pProgWorkMgr.GetFunctionParam(sCFGName, ApConfigImpact.K_GLOBALDELINEATION, K_GLOBALDATAPATH, "")
                pFeatWorkspace = pProgWorkMgr.pUtils.OpenFeatureWorkspace(sDataPath)

                ' Without this workspace no HUC or raster can be resolved. The GoTo leaves the
                ' Try, so the Finally block still runs before LabelEnd, and K_lPOINTELEV is not
                ' written on this path.
                If pFeatWorkspace Is Nothing Then  'Need this to be defined for zprofile to continue
                    ApConfigBasic.HashtableAddValue(htParams, K_GLOBALDATAPATH & "_ERR", "Cannot load global workspace from " & sDataPath, False)
                    write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & sDataPath, True, -1, True)
                    GoTo LabelEnd
                End If

                ApConfigBasic.HashtableAddValue(htParams, K_GLOBALDATAPATH, pFeatWorkspace, False)

                If (WebDebug And 2) = 2 Then
                    write2Log(sDataPath & " is nothing=" & CStr(pFeatWorkspace Is Nothing), False, -1, True)
                End If

                ' oaLayers from DataLayers is overwritten by the GlobalLayers lookup that follows.
                pNode = pProgWorkMgr.GetFunctionParamNode(sCFGName, ApConfigImpact.K_GLOBALDELINEATION, ApConfig.K_LayersNode & "[@TagName='DataLayers']", "")
                If Not pNode Is Nothing Then
                    oaLayers = apProgMgr.GetApLayers(pNode, "TagName")
                Else
                    write2Log("No entry found in " & sCFGName & "/" & ApConfigImpact.K_GLOBALDELINEATION & "/" & ApConfig.K_LayersNode & "[@TagName='DataLayers']", False, -1, True)
                End If

                'Next need the global layers in the configuration
                pNode = pProgWorkMgr.GetFunctionParamNode(sCFGName, ApConfigImpact.K_GLOBALDELINEATION, ApConfig.K_LayersNode & "[@TagName='GlobalLayers']", "")
                If Not pNode Is Nothing Then
                    oaLayers = apProgMgr.GetApLayers(pNode, "TagName")

                    'Find the layer with tag name CUPolygon
                    oaLayer = oaLayers.GetApLayerByTagName(LN_CUPOLYGON)

                    ' The CUPolygon feature class supplies both the HUC polygons and pSRLineTable,
                    ' the reference that the HUC lookup and rasters are worked in.
                    pFeatClass = pProgWorkMgr.pUtils.OpenFeatureClass(pFeatWorkspace, Trim(oaLayer.Name))
                    If pFeatClass Is Nothing Then
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & oaLayer.Name & " from " & sDataPath, False)
                        GoTo LabelEnd
                    Else
                        pGeoDataset = pFeatClass
                        pSRLineTable = pGeoDataset.SpatialReference

                    End If

                    ' Field indexes must be refreshed against the opened class before
                    ' oaField.index is passed to GetHUCControlPoints.
                    oaLayer.Fields.UpdateFieldsIndex(pFeatClass)
                    'Find field that represents the unique ID
                    'Should be HUC8 For NSDI data
                    oaField = oaLayer.Fields.GetApFieldByName("NAME")

                    ApConfigBasic.HashtableAddValue(htParams, LN_CUPOLYGON, pFeatClass, False)

                End If
                If bNeedProjection = False Then
                    If Not pSRLineTable Is Nothing And Not pSRMap Is Nothing Then
                        If pSRLineTable.Name <> pSRMap.Name Then
                            bNeedProjection = True
                        End If
                    End If
                End If

                ' After reprojection the samples are rebuilt exactly as before, so stations and
                ' coordinates are in the HUC reference.
                If bNeedProjection = True Then
                    pPolyline = doProjection2(pPolyline, pSRLineTable, pSRMap, CStr(htParams("FromProjectionFileName")), sErrMsg)
                    lstPointElev = New List(Of PointElev)
                    pPointCollection = pPolyline
                    cPoints = pPointCollection.PointCount
                    pPointCollection = pPolyline
                    i2 = 1
                    If cPoints > 500 Then
                        i2 = cPoints / 500
                    End If
                    For i = 0 To Int((cPoints - 1) / i2)
                        nStep = i * i2
                        If i = 0 Then
                            pPolyline.QueryFromPoint(pPointProTmp)
                            dFromM = 0
                        ElseIf nStep = Int((cPoints - 1) / i2) * i2 Then
                            nStep = cPoints - 1
                            pPolyline.QueryToPoint(pPointProTmp)
                            dFromM = pPolyline.Length
                        Else
                            pPointProTmp = pPointCollection.Point(nStep)
                            pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointProTmp, False, ptPointFromNearest, dFromM, dDistalM, blisSmaller)
                        End If

                        pPointProTmp = pPointCollection.Point(nStep)

                        pPointElev = New PointElev
                        pPointElev.IsUserPoint = True
                        pPointElev.X = pPointProTmp.X
                        pPointElev.Y = pPointProTmp.Y
                        If Not Double.IsNaN(pPointProTmp.Z) Then
                            pPointElev.Z = pPointProTmp.Z * dZMConversionFactor
                            If pPointProTmp.Z <> 0 Then
                                bHasDEM = True
                            End If
                        End If
                        pPointElev.S = dFromM
                        lstPointElev.Add(pPointElev)

                    Next
                End If

                ' A caller-supplied hucindex bypasses the spatial HUC lookup; the list is
                ' comma-separated either way.
                If hucindex = "" Then

                    hucindexes = ApConfigImpact.GetHUCControlPoints(pPolyline, pFeatClass, oaField.index, lstPointCollect, True)
                Else
                    hucindexes = hucindex
                End If

                Dim arryHUC8s() As String

                ApConfigBasic.HashtableAddValue(htParams, ApConfigImpact.K_HUCINDEXES, hucindexes, True)

                arryHUC8s = hucindexes.Split(","c)


                If (ApConfigBasic.ProgDebugLevel And 8) = 8 Then
                    write2Log("Intersected huc polygons: " & hucindexes, False, -1, True)
                End If
                ' Control points are converted in place, each point updated inside its own
                ' collection, before being stored as LSTPOINTS.
                If bNeedProjection = True Then
                    If Not lstPointCollect Is Nothing Then
                        Dim lstPointCollect2 As New List(Of IPointCollection)
                        For i = 0 To lstPointCollect.Count - 1
                            pPointCollection = lstPointCollect(i)
                            For i2 = 0 To pPointCollection.PointCount - 1
                                pPoint = pPointCollection.Point(i2)
                                pPoint = doProjection2(pPoint, pSRMap, pSRLineTable, "", "")
                                pPointCollection.UpdatePoint(i2, pPoint)
                            Next
                            lstPointCollect2.Add(pPointCollection)
                        Next
                        lstPointCollect = lstPointCollect2
                    End If
                End If
                ApConfigBasic.HashtableAddValue(htParams, "LSTPOINTS", lstPointCollect, True)
                'DEM MUST BE CLIPPED TO HUC8 dataset

                Dim bDEMPointsInserted As Boolean = False
                Dim bHasDEMDatasource As Boolean = False
                Dim missingHUCs As String = ""
                ' Each HUC is processed independently. A missing workspace or dataset only adds
                ' that HUC to missingHUCs, and processing goes on with the next HUC.
                For i = 0 To arryHUC8s.Length - 1
                    hucindexes = arryHUC8s(i)
                    If (ApConfigBasic.ProgDebugLevel And 8) = 8 Then
                        write2Log("Processing huc " & arryHUC8s(i), True, dtStart.Ticks, True)
                    End If
                    sHUCIndex = hucindexes

                    'Get path of demraster data
                    sDataPath = sGlobalDataPath & sHUCIndex

                    pRasterWorkspace = pProgWorkMgr.pUtils.OpenRasterWorkspace(sDataPath)
                    pWorkspace2 = pRasterWorkspace

                    If pRasterWorkspace Is Nothing Then
                        If missingHUCs = "" Then
                            missingHUCs = hucindexes
                        Else
                            missingHUCs = missingHUCs & ", " & hucindexes
                        End If

                        If (WebDebug And 2) = 2 Then
                            write2Log("pRasterWorkspace Is Nothing " & CStr(pRasterWorkspace Is Nothing), False, -1, True)
                        End If
                        Continue For
                    End If
                    ' The same fixed dataset name is opened in every HUC folder.
                    pDEMDataset = pProgWorkMgr.pUtils.OpenRasterDataset(Trim("FDR"), pWorkspace2.PathName, pRasterWorkspace)

                    If (WebDebug And 2) = 2 Then
                        write2Log("oaplayer is nothing " & CStr(oaLayer Is Nothing), False, -1, True)
                        If Not oaLayer Is Nothing Then
                            write2Log(oaLayer.Name & " " & pWorkspace2.PathName, False, dtStart.Ticks, True)
                            write2Log("pDEMDataset Is Nothing " & CStr(pDEMDataset Is Nothing), False, -1, True)
                        End If
                    End If

                    If pDEMDataset Is Nothing Then
                        If missingHUCs = "" Then
                            missingHUCs = hucindexes
                        Else
                            missingHUCs = missingHUCs & ", " & hucindexes
                        End If

                        Continue For
                    End If
                    ' One usable raster is enough to count as having a data source, even if other
                    ' HUCs are missing.
                    bHasDEMDatasource = True

                    pDEMRaster = pDEMDataset.CreateDefaultRaster
                    pRasLayer = New RasterLayer
                    pRasLayer.CreateFromDataset(pDEMDataset)

                    ' The cell size is read only from the first raster opened; a failure to read
                    ' it falls back to 10.
                    If dDEMCS = 0.0 Then
                        'Open DEM and get cell size
                        pIdentify = pRasLayer
                        pGeoDs = pDEMRaster
                        Dim pRasterProps As IRasterProps = pGeoDs
                        Try
                            dDEMCS = pRasterProps.MeanCellSize.X
                        Catch ex As Exception
                            dDEMCS = 10.0
                        End Try
                    End If
                    If (ApConfigBasic.ProgDebugLevel And 8) = 8 Then
                        write2Log("before insert point " & lstPointElev.Count, True, dtStart.Ticks, True)
                    End If
                    ' Points are inserted only once, using the first raster's cell size, so later
                    ' HUCs work on the same densified list.
                    If dDEMCS > 0 AndAlso bDEMPointsInserted = False Then


                        lstPointElev = InsertPoints(pPolyline, lstPointElev, nIntervals, dDEMCS)
                        bDEMPointsInserted = True

                    End If
                    ' Each HUC's raster is queried over the full list range, and the result flag
                    ' is overwritten per HUC.
                    bElevationsFound = GetPointElevations(lstPointElev, pRasLayer, 0, lstPointElev.Count - 1, sYName, dM2Unit)

                Next

                ' When no HUC yielded a raster, the missing HUCs are reported, K_lPOINTELEV is set
                ' to Nothing, and the method ends.
                If bHasDEMDatasource = False Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Supporting data not available for HUC(s) " & missingHUCs & ".", True)
                    ApConfigBasic.HashtableAddValue(htParams, ApConfigImpact.K_lPOINTELEV, Nothing, True)
                    GoTo LabelEnd
                End If

                ' Points are returned to the map reference so callers get X and Y in map
                ' coordinates. A point that fails to project keeps its previous coordinates
                ' because the error is swallowed.
                If bNeedProjection = True Then
                    'Project the points back to the map projection
                    For i = 0 To lstPointElev.Count - 1
                        Try
                            pPointElev = lstPointElev.Item(i)
                            pPointIn = New ESRI.ArcGIS.Geometry.Point
                            pPointIn.X = pPointElev.X
                            pPointIn.Y = pPointElev.Y
                            pPointOut = pPointIn
                            pPointOut.SpatialReference = pSRLineTable
                            pPointOut.Project(pSRMap)
                            pPointElev.X = pPointOut.X
                            pPointElev.Y = pPointOut.Y
                        Catch ex As Exception

                        End Try

                    Next i

                End If

            End If

            ' Only the last HUC's workspace and raster are still referenced here, and they are
            ' released explicitly.
            If Not pWorkspace2 Is Nothing Then
                Marshal.ReleaseComObject(pWorkspace2)
                pWorkspace2 = Nothing
            End If
            If Not pDEMRaster Is Nothing Then
                Marshal.ReleaseComObject(pDEMRaster)
                pDEMRaster = Nothing
            End If

            nStep = lstPointElev.Count()
            ' An empty profile is stored as Nothing, not as an empty list.
            If nStep = 0 Then
                lstPointElev = Nothing


            End If
            ApConfigBasic.HashtableAddValue(htParams, ApConfigImpact.K_lPOINTELEV, lstPointElev, True)
        Catch ex As Exception
            ' Any unexpected error is logged, and its message is placed in RETURNMSG for the
            ' caller.
            write2Log("doZProfile: " & ex.ToString(), False, -1, True)
            sErrMsg = ex.Message
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sErrMsg, True)
        Finally
            If Not pResFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pResFeatCursor)
                pResFeatCursor = Nothing
            End If

            If Not pRasterWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pRasterWorkspace)
                pRasterWorkspace = Nothing
            End If
            ' Forces collection so COM wrappers dropped during the run are released promptly.
            GC.Collect()
        End Try


' Reached by normal completion and by each early GoTo; every path returns the same htParams.
LabelEnd:

        doZProfile = htParams

    End Function

End Class

Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase.esriSearchOrder
Imports ESRI.ArcGIS.Geodatabase.esriCursorType

Partial Public Class ApConfigImpact
    Inherits ApConfig

    ''' <summary>
    ''' Return the HUC 12 index value for a point. Use a SpatialFilter.
    ''' </summary>
    ''' <param name="pPoint"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getHucIndex(ByVal pPoint As IPoint, ByVal fcHucPoly As IFeatureClass, ByVal intFieldIndex As Integer) As String
        Dim pCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pPointSearch As IPoint
        Dim pSpatialFilter As ISpatialFilter
        Dim StartTime As Long = DateTime.Now.Ticks
        Try
            ' Only X and Y are copied, so the input point's spatial reference is not carried
            ' into the search. Its coordinates must already be in the coordinate system of
            ' fcHucPoly.
            pPointSearch = New Point
            pPointSearch.X = pPoint.X
            pPointSearch.Y = pPoint.Y

            ' Set the properties of the spatial filter for the search.
            pSpatialFilter = New SpatialFilter
            pSpatialFilter.Geometry = pPointSearch
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSpatialFilter.GeometryField = fcHucPoly.ShapeFieldName
            'search for the polygons, cursor
            pCursor = fcHucPoly.Search(pSpatialFilter, False)
            pFeature = pCursor.NextFeature
            If pFeature Is Nothing Then
                ' An empty string is returned both for a point outside every polygon and after
                ' an exception, so callers cannot tell the two apart.
                Return ""
            Else
                ' A null field value fails in CStr and ends in the catch block, which also
                ' returns an empty string.
                Return CStr(pFeature.Value(intFieldIndex))
            End If
        Catch ex As Exception
            Call write2Log("getHucIndex: " & ex.ToString, True, StartTime, True)
            Return ""
        Finally
            ' The filter, cursor, search point and feature are released here. pPoint belongs
            ' to the caller and is left alone.
            If Not pSpatialFilter Is Nothing Then
                ReleaseComObject(pSpatialFilter)
                pSpatialFilter = Nothing
            End If
            If Not pCursor Is Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pPointSearch Is Nothing Then
                ReleaseComObject(pPointSearch)
                pPointSearch = Nothing
            End If
            If Not pFeature Is Nothing Then
                ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            ' Bit 1 of WebDebug turns on elapsed-time logging. Bit 2 turns on the trace
            ' diagnostics in TraceUpstream1.
            If (ApConfig.WebDebug And 1) = 1 Then
                Call write2Log("getHucIndex: ", False, StartTime, True)
            End If
        End Try
    End Function

    ''' <summary>
    ''' This function re-projects a point from FromProjection to ToProjection.
    ''' </summary>
    ''' <param name="ppoint"></param>
    ''' <param name="ipToSpRef"></param>
    ''' <param name="ipFromSpRef"></param>
    ''' <param name="FromProjText"></param>
    ''' <param name="FromProjFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function doProjection(ByVal ppoint As IPoint, _
                                            ByVal ipToSpRef As ISpatialReference, _
                                            Optional ByVal ipFromSpRef As ISpatialReference2 = Nothing, _
                                            Optional ByVal FromProjText As String = "", _
                                            Optional ByVal FromProjFileName As String = "") As IPoint
        Dim StartTime As Long = DateTime.Now.Ticks
        Dim pGeom As IGeometry
        Dim pSrFact As ISpatialReferenceFactory
        Dim Pnt As Point
        Try
            ' The source reference comes from the first of these that yields one: the
            ' ipFromSpRef argument, the PRJ text, the file path as given, then the file name
            ' appended to the application path.
            If ipFromSpRef Is Nothing Then
                pSrFact = New SpatialReferenceEnvironment
                'first try the text string
                If FromProjText <> "" Then
                    ipFromSpRef = pSrFact.CreateESRISpatialReferenceFromPRJ(FromProjText)
                End If
                If ipFromSpRef Is Nothing Then
                    Dim bFromProjFileNameExist As Boolean = False
                    If fileExist(FromProjFileName) = False Then
                        'does not exists:
                        'try the application path
                        FromProjFileName = getAppPath() & FromProjFileName
                        If fileExist(FromProjFileName) Then
                            bFromProjFileNameExist = True
                        Else
                            bFromProjFileNameExist = False
                        End If
                    Else
                        bFromProjFileNameExist = True
                    End If
                    If bFromProjFileNameExist Then
                        ipFromSpRef = pSrFact.CreateESRISpatialReferenceFromPRJFile(FromProjFileName)
                    End If
                End If
            End If
            ' If no source reference can be resolved, the exception is logged and Nothing is
            ' returned, so callers must test the result.
            If ipFromSpRef Is Nothing Then
                Throw New System.ApplicationException("FromProjection is not defined.")
            End If
            ' Projecting a new point leaves the caller's point untouched, because Project
            ' changes its geometry in place.
            Pnt = New Point
            Pnt.PutCoords(ppoint.X, ppoint.Y)
            pGeom = Pnt
            pGeom.SpatialReference = ipFromSpRef
            pGeom.Project(ipToSpRef)
        Catch ex As Exception
            Call write2Log("doProjection:" & ex.ToString, True, -1, True)

        End Try
        Return pGeom
    End Function
    ''' <summary>Trace nearby upstream network elements by calling BUT NOT submitting user-defined traces.
    ''' When the flow element is Junction, flow method is "With Water"
    ''' When the flow element is Edge, flow method is "Against Water"
    ''' Note: When flow element is both Junction and Edge, Edge will be missed since edge to downstream junction is missed from the tracing.</summary>
    ''' <param name="pGeoNet"></param>
    ''' <param name="lUserClassID"></param>
    ''' <param name="lElementOID"></param>
    ''' <param name="pMap">as IMap: identify the map to snap the input point</param>
    ''' <param name="FlowMethod">as esriFlowMethod: to identify whether trace along the flow or against the flow. esriFMUpstream or esriFMDownstream</param>
    ''' <param name="FlowElements">as esriFlowElements. esriFEJunctionsAndEdges, esriFEJunctions, esriFEEdges</param>
    ''' <param name="dSnapDist">as double: The length that defines the search envelope of the snapping point.</param>
    ''' <param name="pJunctionEIDs">out enumerator of junction edges. The order of network elements varies for different flow methods.
    ''' For the upstream trace, the array is ordered from upstream to downstream junctions. 
    ''' For the downstream trace, the array is ordered from sources toward the outlet.</param>
    ''' <param name="pEdgeEIDs">out Enumerator of Edges</param>
    ''' <param name="lEdgeToNodeEID">as long: the EID of starting edge for downstream trace to identify the end junction.
    ''' When there are flow paths pointing from multiple network branches to downstream node of the trace edge, 
    ''' the trace will keep the trace results along the branch where the trace edge is on.</param>
    ''' <returns>total count of [pJunctionEIDs] and [pEdgeEIDs]</returns>
    ''' <remarks></remarks>
    Public Shared Function TraceUpstream1(ByVal pGeoNet As IGeometricNetwork, _
                              ByVal lUserClassID As Integer, _
                              ByVal lElementOID As Integer, _
                              ByVal pMap As IMap, _
                              ByVal FlowMethod As esriFlowMethod, _
                              ByVal FlowElements As esriFlowElements, _
                              ByVal dSnapDist As Double, _
                              ByRef pJunctionEIDs As IEnumNetEID, _
                              ByRef pEdgeEIDs As IEnumNetEID, _
                              Optional ByRef pEndJunctionEIDs As IEnumNetEID = Nothing, _
                              Optional ByRef pEndEdgeEIDs As IEnumNetEID = Nothing, _
                              Optional ByVal lEdgeToNodeEID As Integer = -1, _
                              Optional ByRef bMissInitialEdge As Boolean = False) As Long

        Dim StartTime As Long = DateTime.Now.Ticks
        Dim lEID As Integer
        Dim pNetSolver As INetSolver
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim v() As Object
        Dim pEnumOutputEIDs As IEnumNetEID
        Dim pJFlag(1) As IJunctionFlag
        Dim pEFlag(1) As IEdgeFlag

        Dim iUserSubID As Long
        Dim iUserID As Long
        Dim pJFlag2 As IJunctionFlag
        Dim NumofMoves As Integer
        Dim pFeature As IFeature
        Dim pJPt As IPoint
        Dim pFC As IFeatureClass
        Dim pNetSchema As INetSchema
        Dim pNetElements As INetElements

        Dim pTraceFlowSolver2 As ITraceFlowSolver
        Dim pTraceFlowSolverGEN2 As ITraceFlowSolverGEN
        Dim pNetSolverWeights As INetSolverWeightsGEN
        Dim pNetWtTrace As INetWeight
        Dim filter() As Object
        Dim NumWts As Integer
        Dim NumOD As Integer
        Try
            'Initialize
            Dim pGeoNetwork As INetwork
            pGeoNetwork = pGeoNet.Network
            pTraceFlowSolver = New TraceFlowSolver
            pNetSolver = pTraceFlowSolver
            pNetSolver.SourceNetwork = pGeoNetwork

            pNetElements = pGeoNetwork
            If (ApConfig.WebDebug And 2) = 2 Then
                Call write2Log("Trace upstream: snap distance = " & CStr(dSnapDist), False, -1, True)
            End If
            ' GetEID with sub ID 0 takes the first edge element of the feature. An EID of 0
            ' means the feature was not found in the network.
            lEID = pNetElements.GetEID(lUserClassID, lElementOID, 0, esriElementType.esriETEdge)
            If (ApConfig.WebDebug And 2) = 2 Then
                Call write2Log("Trace upstream1: edge lEID = " & CStr(lEID), False, -1, True)
            End If
            If lEID > 0 Then
                ' QueryIDs overwrites lUserClassID with the class of this EID. The edge flag
                ' needs the user ID and sub ID that belong to the EID.
                pNetElements.QueryIDs(lEID, esriElementType.esriETEdge, lUserClassID, iUserID, iUserSubID)
                pEFlag(0) = New EdgeFlag
                With pEFlag(0)
                    .UserClassID = lUserClassID
                    .UserID = iUserID
                    .UserSubID = iUserSubID
                    .Label = "Edge"
                End With
                pTraceFlowSolver.PutEdgeOrigins(1, pEFlag(0))
            Else
                Call write2Log("TraceUpstream:No nearby network element is found.", False, -1, True)
            End If

            ' When no edge is found nothing is traced and the function falls through to return
            ' 0. The value -1 is kept for an exception.
            If lEID > 0 Then
                pTraceFlowSolver.FindFlowElements(FlowMethod, FlowElements, pJunctionEIDs, pEdgeEIDs)

                ' The second pass runs only for an upstream trace that has a source junction
                ' supplied. pEndJunctionEIDs receives the end junctions of the upstream trace.
                If FlowMethod = esriFlowMethod.esriFMUpstream And lEdgeToNodeEID > -1 Then
                    pTraceFlowSolver.FindFlowEndElements(FlowMethod, esriFlowElements.esriFEJunctionsAndEdges, pEndJunctionEIDs, pEndEdgeEIDs)
                    Dim k As Integer
                    ReDim v(0)
                    If pEndJunctionEIDs.Count >= 1 Then
                        pGeoNetwork = pGeoNet.Network
                        'create a netweight to stop the trace at a weir
                        pNetSchema = pGeoNetwork
                        'create a new trace solver
                        pTraceFlowSolver2 = New TraceFlowSolver
                        pTraceFlowSolverGEN2 = pTraceFlowSolver2

                        'set the trace solver api to the existing network
                        pNetSolver = pTraceFlowSolver2
                        'set the network
                        pNetSolver.SourceNetwork = pGeoNetwork

                        pNetElements = pGeoNetwork
                        ' A single weight is used whatever its name. With several weights, the
                        ' one named DivergenceFlag is used. With none, pNetWtTrace stays
                        ' Nothing.
                        NumWts = pNetSchema.WeightCount
                        If NumWts = 1 Then
                            pNetWtTrace = pNetSchema.Weight(0)
                        ElseIf NumWts > 1 Then
                            pNetWtTrace = pNetSchema.WeightByName("DivergenceFlag")
                        End If
                        'SET WEIGHT FILTER
                        ReDim filter(0)
                        pNetSolverWeights = pTraceFlowSolver2
                        ' set the weights for the trace api to use
                        pNetSolverWeights.FromToEdgeFilterWeight = pNetWtTrace
                        pNetSolverWeights.ToFromEdgeFilterWeight = pNetWtTrace
                        ' With applyNot set to True the range filter excludes matching edges.
                        ' With both bounds at 2, every edge whose weight value is 2 is barred
                        ' from the path in either digitized direction.
                        pNetSolverWeights.SetFilterType(esriElementType.esriETEdge, esriWeightFilterType.esriWFRange, True)
                        filter(0) = 2
                        ' set the filter type (exclusive)
                        pNetSolverWeights.SetFilterRanges(esriElementType.esriETEdge, filter, filter)

                        k = 0
                        Dim NextEID As Long
                        NextEID = pEndJunctionEIDs.Next
                        ' lEdgeToNodeEID is read as a junction EID, and lUserClassID now names
                        ' that junction's class.
                        pNetElements.QueryIDs(lEdgeToNodeEID, esriElementType.esriETJunction, lUserClassID, iUserID, iUserSubID)
                        pFC = GetNetworkFeatureClass(pGeoNet, lUserClassID)
                        pFeature = pFC.GetFeature(iUserID)
                        pJPt = pFeature.ShapeCopy

                        'Set Source Junction Flag
                        pJFlag2 = New JunctionFlag
                        With pJFlag2
                            .UserClassID = lUserClassID
                            .UserID = iUserID
                            .UserSubID = iUserSubID
                            .Label = "Source Junction"
                        End With
                        ' Slot 0 holds the fixed source junction at lEdgeToNodeEID. Slot 1 is
                        ' replaced on each pass with the next end junction, so every path
                        ' search runs between exactly two flags.
                        pJFlag(0) = pJFlag2
                        NumofMoves = 0
                        ' k counts the path searches: the loop stops after Count - 1 of them, or as
                        ' soon as one returns at least one edge, so later end junctions are not tried.
                        While Not (k = pEndJunctionEIDs.Count - 1 Or NumofMoves > 0)
                            pNetElements.QueryIDs(NextEID, esriElementType.esriETJunction, lUserClassID, iUserID, iUserSubID)
                            pJFlag2 = New JunctionFlag
                            With pJFlag2
                                .UserClassID = lUserClassID
                                .UserID = iUserID
                                .UserSubID = iUserSubID
                                .Label = "End Junction"
                            End With
                            pJFlag(1) = pJFlag2

                            'Remove tracing back along the shore line and side channels of the river
                            pTraceFlowSolverGEN2.PutJunctionOrigins(pJFlag)
                            NumOD = 1
                            ' FindPath overwrites pEdgeEIDs. After a successful path search
                            ' the caller gets the path edges from the source junction to this
                            ' end junction, not the upstream set found above. v is the
                            ' one-element cost array for the single path requested by NumOD =
                            ' 1.
                            pTraceFlowSolverGEN2.FindPath(esriFlowMethod.esriFMUpstream, esriShortestPathObjFn.esriSPObjFnMinMax, pEnumOutputEIDs, pEdgeEIDs, NumOD, v)
                            ' Tells GetNetFeaturesForNHDTrace to leave sequence slot 0 free
                            ' when it numbers these edges.
                            bMissInitialEdge = True
                            NumofMoves = pEdgeEIDs.Count
                            NextEID = pEndJunctionEIDs.Next
                            k = k + 1
                        End While
                    End If
                End If

                If Not pJunctionEIDs Is Nothing Then NumOD = pJunctionEIDs.Count
                If Not pEdgeEIDs Is Nothing Then NumOD = NumOD + pEdgeEIDs.Count

                Return NumOD
            End If

        Catch ex As Exception
            Call write2Log("TraceUpstream1: " & ex.ToString, False, -1, True)

            Return -1
        Finally
            If (ApConfig.WebDebug And 1) = 1 Then
                Call write2Log("TraceUpstream1: ", False, StartTime, True)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Get the trace results for supplied list of OIDs
    ''' </summary>
    ''' <returns>Hashtable (oid, polyline). A line that touches the supplied point is split at the point.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTracePolylines(pPoint As IPoint, _
                                      pFC As IFeatureClass, lOIDs As List(Of Long), _
                                      Optional ByVal ApplyBuffer As Boolean = False, Optional ByVal SplitFirstLine As Boolean = True) As Hashtable
        Dim dSearchDistance As Double = 0
        Dim NewHash As New Hashtable
        Dim i As Long
        Dim eFeature As IFeature
        Dim pBuffer As IGeometry
        Dim pLine As IPolyline
        Dim pRelationalOperator As IRelationalOperator
        ' The buffer radius is one eightieth of the length of the first non-empty line found,
        ' so a 400 m line gives 5 m. If no line qualifies, the radius stays 0.
        If ApplyBuffer Then
            ' Construct a buffer.
            Try
                'Use 1/80 of the length of the first non-empty line
                For Each i In lOIDs
                    Try
                        eFeature = pFC.GetFeature(i)
                        If eFeature IsNot Nothing Then
                            If Not eFeature.Shape.IsEmpty Then
                                Dim eLine As IPolyline = eFeature.Shape
                                dSearchDistance = eLine.Length / 80
                            End If
                        End If
                        ' The first positive length ends the search. A feature that fails to
                        ' load is skipped silently.
                        If dSearchDistance > 0 Then Exit For
                    Catch ex As Exception

                    End Try

                Next
            Catch ex As Exception
                dSearchDistance = 0
            End Try

            Dim pTopoOperator As ITopologicalOperator
            pTopoOperator = pPoint
            pBuffer = pTopoOperator.Buffer(dSearchDistance)
        Else
            ' Without a buffer the point itself is the test geometry, so a line is split only
            ' when it passes exactly through the point.
            pBuffer = pPoint
        End If
        pRelationalOperator = pBuffer
        Dim Line1 As IPolyline
        Line1 = New Polyline
        For Each i In lOIDs
            Try
                eFeature = pFC.GetFeature(i)
                If eFeature IsNot Nothing Then
                    If Not eFeature.Shape.IsEmpty Then
                        pLine = eFeature.ShapeCopy
                        'select only those lines within the search distance
                        If SplitFirstLine = False Then
                            HashtableAddValue(NewHash, i, pLine, True)
                        Else
                            ' Lines clear of the point or buffer are stored whole. Only a line
                            ' that touches it is split.
                            If pRelationalOperator.Disjoint(pLine) Then
                                HashtableAddValue(NewHash, i, pLine, True)
                            Else
                                If SplitFirstLine Then
                                    Line1 = New Polyline
                                    pLine = SplitPolyline(pLine, pPoint, Line1)
                                Else
                                    Line1 = pLine
                                End If

                                ' What is stored is Line1, the part from the snapped point to
                                ' the line's end in vertex order, not the part returned by
                                ' SplitPolyline.
                                HashtableAddValue(NewHash, i, Line1, True)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A failing feature is logged and left out of the table, and the remaining
                ' OIDs are still processed.
                Call write2Log("GetTracePolyline: " & ex.ToString, False, -1, True)
            End Try
        Next
        Return NewHash
    End Function
    ''' <summary>
    ''' Split a polyline at the point on the line. The nearest point is used.
    ''' When pPoint is not on pPolyLine, the nearest point on pPolyLine is used instead. 
    ''' pLine2: if this is nothing, it will be created.
    ''' A polyline can only be split once using this function.
    ''' </summary>
    ''' <param name="pPolyLine"></param>
    ''' <param name="pPoint"></param>
    ''' <param name="pLine2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SplitPolyline(ByVal pPolyLine As IPolyline, ByVal pPoint As IPoint, ByRef pLine2 As IPolyline) As IPolyline
        Dim bIsRightSide As Boolean
        Dim dFromStart As Double
        Dim dFromStart1 As Double
        Dim dDistOffset As Double
        Dim isIdx As Integer
        Dim NumPts As Integer
        Dim isPointAdded As Boolean
        Dim Line1 As IPolyline = New Polyline
        Dim pToPointCollection As IPointCollection
        Dim pFromPointCollection As IPointCollection
        Dim pNearPoint As IPoint
        Dim pPt As IPoint
        Dim pFromPoint As IPointCollection
        Dim pTestPoint As IPoint
        Try
            pNearPoint = New Point
            ' With asRatio True, dFromStart is a fraction of the length: 0.25 for a point a
            ' quarter of the way along. The point is snapped to the nearest position on the
            ' line.
            pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pNearPoint, dFromStart, dDistOffset, bIsRightSide)
            pPoint = pNearPoint

            pFromPoint = pPolyLine
            'define the to pointcollection
            If pLine2 Is Nothing Then pLine2 = New Polyline
            ' Points are appended to pLine2, so a line passed in with points already in it is
            ' extended rather than replaced.
            pToPointCollection = pLine2
            'define the from pointcollection
            pFromPointCollection = Line1
            'how many points?
            NumPts = pFromPoint.PointCount
            isPointAdded = False
            pTestPoint = New Point
            ' If the split ratio is 1, no vertex lies past it. pLine2 then gets no points and
            ' the returned line holds them all.
            For isIdx = 0 To NumPts - 1
                Try
                    pPt = pFromPoint.Point(isIdx)
                    If Not isPointAdded Then
                        pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPt, True, pTestPoint, dFromStart1, dDistOffset, bIsRightSide)
                        ' Vertices at or before the split ratio stay in the first part.
                        If dFromStart1 <= dFromStart Then
                            pFromPointCollection.AddPoint(pPt)
                        Else
                            ' The snapped point ends the first part and starts the second, so
                            ' both parts meet at it.
                            pFromPointCollection.AddPoint(pPoint)
                            'add the new point to the other line
                            pToPointCollection.AddPoint(pPoint)
                            'add the point
                            pToPointCollection.AddPoint(pPt)
                            'update the indicator
                            isPointAdded = True
                        End If
                    Else
                        'add the existing points
                        pToPointCollection.AddPoint(pPt)
                    End If
                Catch ex As Exception
                    Call write2Log("SplitPolyline: " & ex.ToString, False, -1, True)
                End Try
            Next
        Catch ex As Exception
            Call write2Log("SplitPolyline: " & ex.ToString, False, -1, True)
        End Try

        ' The first part is returned. The second part reaches the caller through pLine2.
        Return Line1
    End Function
    ''' <summary>
    ''' Function to get the feature class pointed to by the supplied geometric
    ''' network and has the supplied feature class ID
    ''' </summary>
    ''' <param name="pGeometricNetWork"></param>
    ''' <param name="lFeatureClassID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNetworkFeatureClass(ByVal pGeometricNetWork As IGeometricNetwork, _
                                                                        ByVal lFeatureClassID As Long) As IFeatureClass
        Dim bFound As Boolean = False
        Dim pEnum As IEnumFeatureClass
        Dim pFC As IFeatureClass
        Try
            'look in the junctions
            pEnum = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleJunction)
            pEnum.Reset()
            pFC = pEnum.Next()
            Do Until pFC Is Nothing
                If pFC.FeatureClassID = lFeatureClassID Then
                    bFound = True
                    Exit Do
                End If
                pFC = pEnum.Next()
            Loop
            If Not bFound Then
                'look in the edges
                pEnum = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleEdge)
                pEnum.Reset()
                pFC = pEnum.Next()
                Do Until pFC Is Nothing
                    If pFC.FeatureClassID = lFeatureClassID Then
                        bFound = True
                        Exit Do
                    End If
                    pFC = pEnum.Next()
                Loop
            End If

            If Not bFound Then
                'look in the complex edges
                pEnum = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTComplexEdge)
                pEnum.Reset()
                pFC = pEnum.Next()
                Do Until pFC Is Nothing
                    If pFC.FeatureClassID = lFeatureClassID Then
                        bFound = True
                        Exit Do
                    End If
                    pFC = pEnum.Next()
                Loop
            End If
        Catch ex As Exception
            pFC = Nothing
        End Try

        ' When no class matches, each loop ends with pFC at Nothing, so Nothing is returned.
        ' An exception also returns Nothing.
        Return pFC
    End Function

    ''' <summary>
    ''' Returns a hashtable that contains (sequence index, OID) of the junction features if bIsJunction = True;
    ''' returns a hashtable that contains (sequence index, OID) of the edge features if bIsJunction = False
    ''' </summary>
    ''' <param name="pGeoNet"></param>
    ''' <param name="pEnumNetEID"></param>
    ''' <param name="pFeatureClass"></param>
    ''' <param name="bIsJunction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNetFeaturesForNHDTrace(ByVal pGeoNet As IGeometricNetwork, _
                                                               ByVal pEnumNetEID As IEnumNetEID, _
                                                               ByVal pFeatureClass As IFeatureClass, _
                                                               ByVal bIsJunction As Boolean, _
                                                                Optional ByVal bMissInitialEdge As Boolean = False) As Hashtable
        Dim lUserClassID As Long
        Dim lUserID As Long
        Dim lUserSubID As Long
        Dim pNetElements As INetElements
        Dim lEID As Long
        Dim lUserFCID As Integer
        Dim NewHash As New Hashtable
        Dim i As Long
        Try
            pNetElements = pGeoNet.Network
            i = 0
            ' Reading starts at the enumerator's current position, which is not reset here.
            ' The loop treats an EID of 0 as the end.
            lEID = pEnumNetEID.Next
            lUserFCID = pFeatureClass.FeatureClassID
            ' When TraceUpstream1 ran a path search, numbering starts at 1 so that key "0"
            ' stays free.
            If bMissInitialEdge Then
                i = i + 1
            End If
            Do While lEID <> 0
                If bIsJunction Then
                    ' The EID is read as a junction or an edge according to bIsJunction, so
                    ' this flag must match the kind of enumerator passed in.
                    pNetElements.QueryIDs(lEID, esriElementType.esriETJunction, lUserClassID, lUserID, lUserSubID)
                Else
                    pNetElements.QueryIDs(lEID, esriElementType.esriETEdge, lUserClassID, lUserID, lUserSubID)
                End If
                ' Only elements of pFeatureClass are kept, and the key advances only for them.
                ' EIDs from classes A, B, A give keys "0" and "1" for the two A features.
                If lUserClassID = lUserFCID Then
                    HashtableAddValue(NewHash, CStr(i), lUserID, False)
                    i = i + 1
                End If
                lEID = pEnumNetEID.Next
            Loop

        Catch ex As Exception
            ' On error the entries gathered so far are returned.
            Call write2Log("GetNetFeatures:" & ex.ToString, True, -1, True)

        Finally
            If Not pNetElements Is Nothing Then
                ReleaseComObject(pNetElements)
                pNetElements = Nothing
            End If
            System.GC.Collect()
        End Try
        Return NewHash
    End Function

End Class

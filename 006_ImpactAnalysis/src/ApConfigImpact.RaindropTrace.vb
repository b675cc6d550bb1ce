' Finds where water falling at a map point reaches a line network and traces that network from
' there, returning all results through the htParams hashtable. doRaindropTrace reads tolerances,
' the network name and data paths from htParams and the XML configuration. It takes the reference
' line class from a workspace named after the polygon under the point, or else from a map layer,
' and searches a buffer around the point for the nearest line. When no line is that close, it
' follows a flow direction raster from the point with a cost path instead. It then traces upstream
' from the end junction of the nearest line and stores a pipe-delimited attribute table, a Z-aware
' trace polyline, the intersection point and its measure. Each early exit still returns htParams,
' with a RETURNMSG entry describing why it stopped.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ApUniqueIDMgr
Imports ApFramework9.ApFramework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.IO.File
Imports System.Math
Imports System.Guid
Imports System.Text
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.CompilerServices
Imports ImpactAnalysis.ApProgressorNS
Imports ESRI.ArcGIS.Output

Partial Public Class ApConfigImpact
    Inherits ApConfig

    ''' <returns>htParams with K_NETFEATURES entries added </returns>
    Public Overloads Shared Function doRaindropTrace(ByVal pPoint As IPoint, ByVal pMap As IMap, _
            ByVal bNeedProjection As Boolean, ByVal htParams As Hashtable) As Hashtable
        Dim nStartTick As Long = DateTime.Now.Ticks()
        Dim dMeasure As Double = 0
        Dim aFC As IFeatureClass
        Dim htTraceFeatures As Hashtable
        Dim htNetFeatures As Hashtable
        Dim htLayerClasses As Hashtable
        Dim iSearchFCNumber As Integer = 0
        Dim aFW As IFeatureWorkspace
        Dim aSRfromMap As ISpatialReference2
        Dim aSRfromConfig As ISpatialReference2
        Dim aSRfromPoly As ISpatialReference2
        Dim aSRfromHuc As ISpatialReference2
        Dim htLayers As ApFramework9.ApLayers
        Dim htGlobalLayers As ApFramework9.ApLayers
        Dim lFEcount As Integer
        Dim iLYRObjectID As Integer
        Dim lLineFID As Long = -9999
        Dim lDistance2End As Long = -10000
        Dim bHasReachcodeField As Boolean = False
        Dim oLYRField As ApFramework9.ApField
        Dim oNameField As ApFramework9.ApField
        Dim oSrcField As ApFramework9.ApField
        Dim errMsg As String
        Dim pLayer As ApFramework9.ApLayer
        Dim configLayer As ApFramework9.ApLayer
        Dim pProgWorkMgr As ApFramework9.ApProgWorkMgr
        Dim pUtilsGen As ApFramework9.ApUtilsGen
        Dim pActivepView As IActiveView
        Dim pEnvelope As IEnvelope
        Dim sXMLConfig As String
        Dim sConfigNodeName As String
        Dim sDataPath As String
        Dim sHucDataPath As String
        Dim sNetworkName As String
        Dim sWorkspacePath As String
        Dim routeField As String
        Dim sHucName As String
        Dim sRasterPath As String
        Dim sProjMsg As String
        Dim sKey As String
        ' Starts empty, so REACHCODE is returned empty when the line class has no reach code field
        ' or no line falls inside the search buffer.
        Dim reachCode As String = ""
        Dim pFLayer As IFeatureLayer
        Dim pCUFLayer As IFeatureLayer
        Dim pDestSpRef As ISpatialReference2    'data frame projection 
        Dim pDataset As IDataset
        Dim pNetworkDataset As IGeometricNetwork
        Dim pPointEnumEID, pJuncEnumEID, pEdgeEnumEID, enumNetEID As IEnumNetEID

        Dim pRefLineClass As IFeatureClass
        Dim pNetworkPolys As IFeatureClass

        Dim aWS As IFeatureWorkspace
        Dim oWS As IWorkspace2
        Dim pWS As IWorkspace
        Dim junctionXML As MSXML2.IXMLDOMNode

        Dim pPt As IPoint
        Dim dCatchmentTolerance As Double
        Dim pSFilter As ISpatialFilter
        Dim pQFilter As IQueryFilter
        Dim pFeatCursor As IFeatureCursor
        Dim pLineCursor As IFeatureCursor
        Dim pFTCursor As IFeatureCursor
        Dim pFeat As IFeature
        Dim pCutFeat As IFeature
        Dim pGeoDs As IGeoDataset
        Dim dSearchToleranceScale As Double
        Dim dProjSearchToleranceScale As Double

        Dim envGeom As IGeometry
        Dim pBufferGeom As IGeometry
        Dim pTopoOp As ITopologicalOperator
        Dim intersectPoint As IPoint
        Dim mask As IGeometry
        Dim projectPoint As IPoint
        Dim pNearestPoint As IPoint
        Dim pJuncPoint As IPoint
        Dim pLine As IPolyline
        Dim pPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim pZaware As ESRI.ArcGIS.Geometry.IZAware

        Dim bPtFound As Boolean
        Dim lSWId As Integer
        Dim dMinDistance As Double
        ' -1 means no nearest reference line is known; the raster branch checks this before it
        ' looks up a start junction.
        Dim lNearestSWID As Integer = -1
        Dim dDistanceAlong As Double
        Dim dDistance As Double
        Dim bIsRightSide As Boolean
        Dim dDistance2 As Double
        Dim bIsRightSide2 As Boolean
        Dim pNearPoint As IPoint
        Dim intersectLine As IPolyline

        ' Set when the point's spatial reference name differs from the line class's; it is checked
        ' again at the end to decide whether the intersection point is projected into the data
        ' frame.
        Dim bProject As Boolean = False
        Dim comid As String
        Dim pGeoColl As IGeometryCollection
        Dim pRasterDs As IRasterDataset
        Dim pRaster As IRaster
        Dim pRasterWorkspace As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Dim pRasterOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
        Dim pSourcePoints As IPointCollection
        Dim pPathLine As IPolyline
        Dim pProjPath As IGeometry
        Dim pProjPathLine As IPolyline
        Dim pPathPoints As IPointCollection
        Dim pVertex As IPoint
        Dim pNewVertex As IPoint
        Dim pTraceLine As IPointCollection
        Dim pLinePoints As IPointCollection
        Dim appEx As ApplicationException

        Dim pPolyline As IPolyline
        Dim pProjectedLine As IPolyline
        Dim lStartLOIDs() As Integer
        Dim practMsgs As StringBuilder

        Try

            ' Created empty here and stored unchanged under K_NETFEATURES at the end.
            htNetFeatures = New Hashtable
            pProgWorkMgr = apProgMgr
            pUtilsGen = pProgWorkMgr.pUtils
            pActivepView = pMap
            pEnvelope = pActivepView.Extent
            sXMLConfig = HashtableGetString(htParams, K_XMLCONFIG, "")
            sConfigNodeName = configNodeName(sXMLConfig)
            Try
                ' A scale given in htParams wins; if reading it throws, 1/80 of the extent width
                ' is used, e.g. an extent 8000 units wide gives 100, and 5 only when the extent
                ' itself cannot be read.
                dSearchToleranceScale = HashtableGetValue(htParams, K_SearchTolScale, Nothing, True)
            Catch ex As Exception
                Try
                    dSearchToleranceScale = pEnvelope.Width / 80 ' default value = 1/80 of screen width
                Catch ex1 As Exception
                    dSearchToleranceScale = 5 '5m
                End Try
            End Try

            ' A network name in htParams overrides the NHDTrace setting in the configuration; with
            ' neither the method stops at once, because every later layer and dataset lookup is
            ' keyed by this name.
            sNetworkName = HashtableGetValue(htParams, K_NETWORKNAME, "", True)
            If sNetworkName = "" Then
                sNetworkName = apProgMgr.GetFunctionParam(sConfigNodeName, K_NHDTRACE, K_NHDNETWORK, "")
            End If
            If sNetworkName = "" Then
                errMsg = "The name of the network to trace is not defined in the configuration XML."
                HashtableAddValue(htParams, "RETURNMSG", errMsg, True)
                doRaindropTrace = htParams
                Exit Function
            End If


            Dim sCustomFunctionNode As String = Trim(HashtableGetString(htParams, k_CUSTOMFUNCTIONNODE, ""))
            If sCustomFunctionNode <> "" Then
                ' A custom function node supplies the data path from its GlobalPointDelineation
                ' DataPath element; if that element is missing, sDataPath stays unset and the next
                ' line turns it into a lone backslash.
                junctionXML = apProgMgr.pXMLMgr.GetNodeByName(sCustomFunctionNode & "/ApFunction[@TagName='GlobalPointDelineation']/" & _
                    "DataPath", Nothing)
                If Not junctionXML Is Nothing Then sDataPath = junctionXML.text
            Else
                sDataPath = pProgWorkMgr.GetFunctionParam(sConfigNodeName, K_GLOBALDELINEATION, K_DATAPATH, "")
            End If
            ' Forces a trailing backslash so folder names can be appended directly, e.g. "data"
            ' becomes "data\" while "data\" is kept as is.
            sDataPath = IIf(Right(sDataPath, 1) = "\", sDataPath, sDataPath & "\")
            ' Kept apart because sDataPath is reused below; the raster branch appends the polygon
            ' name found under the point to this folder.
            sHucDataPath = sDataPath

            HashtableAddValue(htParams, K_DATAPATH, sDataPath, False)

            ' The global data path is a separate setting; the opened workspace object, not the
            ' path string, is stored under K_GLOBALDATAPATH, and it is used later to open the CU
            ' polygon class when no global layers were passed in.
            sDataPath = pProgWorkMgr.GetFunctionParam(sConfigNodeName, K_GLOBALDELINEATION, K_GLOBALDATAPATH, "")
            aFW = pProgWorkMgr.pUtils.OpenFeatureWorkspace(sDataPath)
            If aFW Is Nothing Then
                HashtableAddValue(htParams, "RETURNMSG", "Cannot load global workspace from datapath: " & sDataPath, False)
                ' Exit Try runs the Finally block and then returns htParams from the last line of
                ' the function.
                Exit Try
            End If

            HashtableAddValue(htParams, K_GLOBALDATAPATH, aFW, False)

            If sCustomFunctionNode <> "" Then
                ' The layers node is selected by a TagName equal to the network name, from the
                ' custom node's NHDTrace function or from the configured one.
                junctionXML = apProgMgr.pXMLMgr.GetNodeByName(sCustomFunctionNode & "/ApFunction[@TagName='NHDTrace']/" & _
                    K_LayersNode & "[@TagName='" & sNetworkName & "']", Nothing)
            Else
                junctionXML = pProgWorkMgr.GetFunctionParamNode(configNodeName(), K_NHDTRACE, K_LayersNode & "[@TagName='" & sNetworkName & "']", "")
            End If
            If junctionXML Is Nothing Then
                HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sNetworkName & " not found.", False)
                Exit Try
            End If

            ' htLayers is keyed by TagName; pLayer's Name locates the reference line class and its
            ' Fields define the output columns built further down.
            htLayers = apProgMgr.GetApLayers(junctionXML, "TagName")
            pLayer = htLayers.GetApLayerByTagName(LN_LINEARREFLAYER)

            ' Global layers passed in htParams take precedence for the network polygon layer; the
            ' network's own layer list is the fallback.
            htGlobalLayers = HashtableGetValue(htParams, K_GLOBALLAYERS, Nothing, True)
            configLayer = htGlobalLayers.GetApLayerByTagName(LN_NETWORKPOLY)
            If configLayer Is Nothing Then
                configLayer = htLayers.GetApLayerByTagName(LN_NETWORKPOLY)
            End If

            ' The polygon step needs the layer to be present and valid in the map; any failure
            ' inside is only logged and leaves routeField empty, which sends the search to the
            ' map's reference line layer instead.
            If Not configLayer Is Nothing Then
                errMsg = configLayer.Name
                pFLayer = pUtilsGen.GetpLayerByDatasetName(pMap, errMsg, "")
                If Not pFLayer Is Nothing Then
                    If pFLayer.Valid Then
                        Try
                            pNetworkPolys = pFLayer.FeatureClass
                            configLayer.Fields.UpdateFieldsIndex(pNetworkPolys)
                            oNameField = configLayer.Fields.GetApFieldByTagName("NAME")
                            If oNameField Is Nothing Then
                                write2Log("NAME field not found in " & pNetworkPolys.AliasName & ".", False, -1, True)
                            End If
                            If Not pNetworkPolys Is Nothing Then
                                pGeoDs = pNetworkPolys
                                ' A point without a spatial reference is taken to be in the map's
                                ' coordinates.
                                If pPoint.SpatialReference Is Nothing Then pPoint.SpatialReference = pMap.SpatialReference

                                If Not pPoint.SpatialReference Is Nothing And Not pGeoDs.SpatialReference Is Nothing Then
                                    aSRfromMap = pPoint.SpatialReference
                                    aSRfromPoly = pGeoDs.SpatialReference
                                    ' Spatial references are compared by name only; a new point is
                                    ' projected so the caller's pPoint keeps its map coordinates.
                                    If aSRfromMap.Name <> aSRfromPoly.Name Then
                                        projectPoint = New Point
                                        projectPoint.PutCoords(pPoint.X, pPoint.Y)
                                        envGeom = projectPoint
                                        envGeom.SpatialReference = aSRfromMap
                                        envGeom.Project(aSRfromPoly)
                                    End If
                                End If
                                If projectPoint Is Nothing Then projectPoint = pPoint
                                ' The value returned for the NAME field is used below as both a
                                ' folder and a workspace name, so it selects the data for the area
                                ' under the point.
                                routeField = getHucIndex(projectPoint, pNetworkPolys, oNameField.Index)
                            End If

                        Catch ex As Exception
                            write2Log("doRaindropTrace: " & ex.ToString, False, -1, True)
                        End Try
                    End If
                End If
            End If

            '--check to see if a HHSB wathershed is found spatially
            If routeField <> "" Then
                If sCustomFunctionNode <> "" Then
                    junctionXML = apProgMgr.pXMLMgr.GetNodeByName(sCustomFunctionNode & "/ApFunction[@TagName='NHDTrace']/" & _
                        K_LayersNode & "[@TagName='" & sNetworkName & "']/DataPath", Nothing)
                    ' The network's own DataPath element, not the delineation path, is the root
                    ' for the per-area workspaces.
                    sDataPath = junctionXML.text
                Else
                    sDataPath = apProgMgr.GetFunctionParam(configNodeName(), K_NHDTRACE, K_LayersNode & "[@TagName='" & sNetworkName & "']/DataPath", "")
                End If

                sDataPath = IIf(Right(sDataPath, 1) = "\", sDataPath, sDataPath & "\")
                ' With a data path ending in "\net\" and routeField "abc" this gives
                ' "\net\abc\abc.gdb".
                sWorkspacePath = sDataPath & routeField & "\" & routeField & ".gdb"
                '--open hhsb workspace
                oWS = pProgWorkMgr.pUtils.Try2OpenFileGDB(sWorkspacePath, 0)
                If oWS Is Nothing Then
                    sWorkspacePath = sDataPath & routeField & "\" & routeField & ".mdb"
                    aWS = pProgWorkMgr.pUtils.OpenAccessWorkSpace(sWorkspacePath, 0)
                Else
                    aWS = oWS

                End If

                If aWS Is Nothing Then
                    HashtableAddValue(htParams, "RETURNMSG", "Network workspace " & sWorkspacePath & " is not valid.", False)
                    doRaindropTrace = htParams
                    Exit Function
                End If
                Try
                    ' The line class is opened by the trimmed layer name inside the per-area
                    ' workspace.
                    pRefLineClass = pProgWorkMgr.pUtils.OpenFeatureClass(aWS, Trim(pLayer.Name))
                    If Not pRefLineClass Is Nothing Then
                        HashtableAddValue(htLayerClasses, pLayer.Name, pRefLineClass, False)
                    Else
                        HashtableAddValue(htParams, "RETURNMSG", "Linear reference layer " & pLayer.Name & " not found in workspace " & sWorkspacePath & ".", False)
                        doRaindropTrace = htParams
                        Exit Function
                    End If
                Catch ex As Exception
                    write2Log("doRaindropTrace: " & ex.ToString, False, -1, True)
                End Try
            Else
                '--use the current map for refline layer
                If Not pLayer Is Nothing Then
                    ' Without a polygon match the reference lines come from the map layer whose
                    ' dataset name equals pLayer.Name.
                    pFLayer = pUtilsGen.GetpLayerByDatasetName(pMap, pLayer.Name, "")
                End If
                If Not pFLayer Is Nothing Then
                    If pFLayer.Valid Then pRefLineClass = pFLayer.FeatureClass
                End If
            End If
            If pRefLineClass Is Nothing Then
                HashtableAddValue(htParams, "RETURNMSG", "Linear reference layer " & pLayer.Name & " not found.", False)
                doRaindropTrace = htParams
                Exit Function
            End If

            If Not pRefLineClass Is Nothing Then
                pDataset = pRefLineClass
                pWS = pDataset.Workspace
                ' The geometric network is looked up by name in the same workspace as the
                ' reference lines, so junctions found from line end points belong to that network;
                ' the class ID is passed to the trace below.
                pDataset = GetpDataset(pWS, sNetworkName, esriDatasetType.esriDTAny)
                If Not pDataset Is Nothing Then
                    Try
                        pNetworkDataset = pDataset
                        iLYRObjectID = pRefLineClass.ObjectClassID
                    Catch ex As Exception
                        write2Log(ex.ToString & ", " & pWS.PathName, False, -1, True)
                    End Try
                End If
                pGeoDs = pRefLineClass
                aSRfromConfig = pGeoDs.SpatialReference
                If Not pMap Is Nothing Then
                    pDestSpRef = pMap.SpatialReference
                End If
                aSRfromMap = pPoint.SpatialReference
                ' Falls back to the data frame's spatial reference when the point carries none.
                If aSRfromMap Is Nothing Then aSRfromMap = pDestSpRef

                If Not aSRfromConfig Is Nothing And Not aSRfromMap.Name Is Nothing Then
                    If aSRfromConfig.Name <> aSRfromMap.Name Then
                        bProject = True
                    End If
                End If
                ' Projects a copy, so pPt holds the point in the line class's coordinates while
                ' pPoint stays unchanged.
                If bProject Then
                    If aSRfromMap.Name <> aSRfromConfig.Name Then
                        pPt = New Point
                        pPt.PutCoords(pPoint.X, pPoint.Y)
                        mask = pPt
                        mask.SpatialReference = aSRfromMap
                        mask.Project(aSRfromConfig)
                    End If
                End If
                If pPt Is Nothing Then pPt = pPoint
                ' Field indices are refreshed against the opened class so oLYRField.Index refers
                ' to it; an index below 0 means the reach code field is absent.
                pLayer.Fields.UpdateFieldsIndex(pRefLineClass)
                oLYRField = pLayer.Fields.GetApFieldByTagName(FN_LINEARREFCODEFIELD)
                If Not oLYRField Is Nothing AndAlso oLYRField.Index >= 0 Then
                    bHasReachcodeField = True
                Else
                    bHasReachcodeField = False
                End If
                ' Only X and Y are copied into a fresh point that serves as the buffer source.
                pPnt = New Point
                pPnt.X = pPt.X
                pPnt.Y = pPt.Y
                pTopoOp = pPnt
                ' Both tolerances start at the search scale; the projected one is then replaced by
                ' K_SearchTolScaleGeo or, failing that, 0.05.
                dCatchmentTolerance = dSearchToleranceScale
                dProjSearchToleranceScale = dSearchToleranceScale

                pGeoDs = pRefLineClass
                aSRfromConfig = pGeoDs.SpatialReference

                Try
                    dProjSearchToleranceScale = HashtableGetValue(htParams, K_SearchTolScaleGeo, Nothing, True)
                Catch ex As Exception
                    dProjSearchToleranceScale = 0.05
                End Try
                ' A geographic line class needs its buffer radius in degrees. For a click in other
                ' coordinates, a point offset by the scale in X is projected into the line class's
                ' system; tolGeom and tolPoint are the same object, so the length from pPt to it
                ' is that scale expressed in degrees.
                If TypeOf aSRfromConfig Is IGeographicCoordinateSystem _
                    Or TypeOf aSRfromConfig Is IGeographicCoordinateSystem2 Then
                    If Not TypeOf pPoint.SpatialReference Is IGeographicCoordinateSystem And Not TypeOf aSRfromMap Is IGeographicCoordinateSystem2 Then
                        Dim tolPoint As Point
                        tolPoint = New Point
                        tolPoint.PutCoords(pPoint.X + dSearchToleranceScale, pPoint.Y)

                        Dim tolGeom As IGeometry
                        tolGeom = tolPoint
                        tolGeom.SpatialReference = aSRfromMap

                        tolGeom.Project(aSRfromConfig)

                        Dim polygonSearch As IPolyline
                        polygonSearch = New Polyline
                        polygonSearch.SpatialReference = aSRfromConfig
                        polygonSearch.FromPoint = pPt

                        polygonSearch.ToPoint = tolPoint
                        If Not polygonSearch Is Nothing Then
                            If Not polygonSearch.IsEmpty Then
                                dCatchmentTolerance = polygonSearch.Length
                            End If
                        End If

                        Try
                            dProjSearchToleranceScale = HashtableGetValue(htParams, K_SearchTolScaleGeo, Nothing, True)
                        Catch ex As Exception
                            dProjSearchToleranceScale = 0.05
                        End Try
                    Else
                        ' When the click is already geographic, fixed tolerances of 0.00005 are
                        ' used for both values.
                        dProjSearchToleranceScale = 0.00005
                        dCatchmentTolerance = 0.00005
                    End If

                End If

                ' Buffer of radius dCatchmentTolerance around the click, in the line class's
                ' coordinates.
                pBufferGeom = pTopoOp.Buffer(dCatchmentTolerance)
                pSFilter = New SpatialFilter
                pSFilter.GeometryField = pRefLineClass.ShapeFieldName
                ' Intersects returns every line that touches the buffer, including a line
                ' lying wholly inside the circle.
                pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pSFilter.Geometry = pBufferGeom
                ' Counting first lets an empty buffer skip the cursor and go straight to the
                ' raster branch.
                lFEcount = pRefLineClass.FeatureCount(pSFilter)
                ' Starting at Double.MaxValue makes the first line read always the nearest so far.
                dMinDistance = Double.MaxValue

                If lFEcount > 0 Then
                    bPtFound = True
                    Try
                        pFeatCursor = pRefLineClass.Search(pSFilter, False)
                        pFeat = pFeatCursor.NextFeature
                        While Not pFeat Is Nothing
                            intersectLine = pFeat.Shape

                            pNearPoint = New Point
                            ' Without extension and with asRatio False, dDistance is the true
                            ' distance from pPt to the line; e.g. lines at 12 and 7 units keep the
                            ' second, and on a tie the first one read stays.
                            intersectLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPt, False, pNearPoint, _
                                      dDistanceAlong, dDistance, bIsRightSide)
                            If dDistance < dMinDistance Then
                                dMinDistance = dDistance
                                pNearestPoint = New Point
                                ' X, Y and M are copied so intersectPoint does not share pNearPoint,
                                ' which is replaced on every pass.
                                pNearestPoint.X = pNearPoint.X
                                pNearestPoint.Y = pNearPoint.Y
                                pNearestPoint.M = pNearPoint.M
                                intersectPoint = pNearestPoint
                                ' OID and reach code are taken from the same feature as the
                                ' nearest point, so all three describe one line.
                                lNearestSWID = pFeat.OID
                                If bHasReachcodeField Then
                                    reachCode = "" & pFeat.Value(oLYRField.Index)
                                End If
                            End If

                            pFeat = pFeatCursor.NextFeature
                        End While
                    Catch ex As Exception
                        ' A failure while reading the cursor is treated as no line found, which
                        ' sends control to the raster branch.
                        bPtFound = False
                    End Try
                Else
                    bPtFound = False
                End If

            Else
                write2Log(pLayer.Name & " is not found in the map.", False, -1, True)
            End If

            'need to find out startOID for tracing

            Dim bStartAndStop As Boolean = False
            ' Always True, so the trace starts from the junction at the last vertex of the nearest
            ' line.
            Dim bStartOnJunction As Boolean = True
            Dim startEID As Integer = -1
            Dim realDistance As Double

            If bPtFound Then
                If bStartOnJunction Then
                    pJuncPoint = New Point
                    pLine = pRefLineClass.GetFeature(lNearestSWID).ShapeCopy
                    pJuncPoint = pLine.ToPoint
                    ' JunctionElement gives the network element ID of the junction at that point;
                    ' it becomes the trace start.
                    startEID = pNetworkDataset.JunctionElement(pJuncPoint)
                End If
            End If

            ' Takes the smaller tolerance, e.g. 100 and 0.05 give 0.05.
            realDistance = IIf(dSearchToleranceScale < dProjSearchToleranceScale, dSearchToleranceScale, dProjSearchToleranceScale)

            ' No line inside the buffer: the flow direction raster for the area under the point is
            ' used to reach the network instead.
            If Not bPtFound Then
                If Not htGlobalLayers Is Nothing Then
                    ' Passed-in global layers already carry an opened layer; otherwise the
                    ' GlobalLayers node is read and the class is opened from the global workspace
                    ' aFW.
                    configLayer = htGlobalLayers.GetApLayerByTagName(LN_CUPOLYGON)
                    pCUFLayer = configLayer.pLayer
                    aFC = pCUFLayer.FeatureClass
                Else
                    junctionXML = pProgWorkMgr.GetFunctionParamNode(sConfigNodeName, K_GLOBALDELINEATION, K_LayersNode & "[@TagName='GlobalLayers']", "")
                    If Not junctionXML Is Nothing Then
                        htGlobalLayers = apProgMgr.GetApLayers(junctionXML, "TagName")
                    End If
                    configLayer = htGlobalLayers.GetApLayerByTagName(LN_CUPOLYGON)
                    aFC = pProgWorkMgr.pUtils.OpenFeatureClass(aFW, Trim(configLayer.Name))
                End If
                If aFC Is Nothing Then
                    HashtableAddValue(htParams, "CUPolygon_ERR", "Cannot find " & configLayer.Name & " from " & sDataPath, False)
                    HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & configLayer.Name & " from " & sDataPath, False)
                    write2Log("CUPolygon_ERR Cannot find " & configLayer.Name & " from " & sDataPath, True, -1, True)
                    Exit Try
                End If
                pGeoDs = aFC
                aSRfromHuc = pGeoDs.SpatialReference
                configLayer.Fields.UpdateFieldsIndex(aFC)
                oNameField = configLayer.Fields.GetApFieldByName("NAME")
                ' The CU polygon class is stored under LN_CUPOLYGON for the caller.
                HashtableAddValue(htParams, LN_CUPOLYGON, aFC, False)
                aSRfromMap = pPoint.SpatialReference
                If Not aSRfromMap Is Nothing And Not aSRfromHuc Is Nothing Then
                    If aSRfromMap.Name <> aSRfromHuc.Name Then
                        ' Here pPoint itself is replaced, so the cost path source below is in the
                        ' CU polygon's coordinates.
                        pPoint = doProjection(pPoint, aSRfromHuc, aSRfromMap, htParams("FromProjectionFileName"), sProjMsg)
                    End If
                End If
                ' The polygon name selects the raster workspace folder under sHucDataPath; an
                ' empty name stops the method.
                sHucName = getHucIndex(pPoint, aFC, oNameField.Index)
                If Trim(sHucName) = "" Then
                    HashtableAddValue(htParams, "RETURNMSG", "HUC Polygon not found.", False)
                    Exit Try
                End If
                sRasterPath = sHucDataPath & sHucName
                pRasterWorkspace = pProgWorkMgr.pUtils.OpenRasterWorkspace(sRasterPath)
                If pRasterWorkspace Is Nothing Then
                    HashtableAddValue(htParams, "RETURNMSG", "Raster workspace " & sRasterPath & " not found.", True)
                    Exit Try
                End If
                pWS = pRasterWorkspace
                ' The raster dataset named "Fdr" is the flow direction layer; without it nothing
                ' can be traced.
                pRasterDs = pProgWorkMgr.pUtils.OpenRasterDataset("Fdr", pWS.PathName, pRasterWorkspace)
                If pRasterDs Is Nothing Then
                    HashtableAddValue(htParams, "RETURNMSG", "Fdr not found in " & pWS.PathName & ".", True)
                    Exit Try
                End If
                If Not pRasterDs Is Nothing Then
                    pRaster = pRasterDs.CreateDefaultRaster
                Else
                    appEx = New ApplicationException("Problem with flowdirection layer.")
                    Throw appEx
                End If
                ' A one-point multipoint is the cost path source; the flow direction raster is
                ' passed as both the cost distance and the backlink raster, so the path follows
                ' its cell directions, and only the first returned geometry is used.
                pSourcePoints = New Multipoint
                pSourcePoints.AddPoint(pPoint)
                pRasterOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp
                pGeoColl = pRasterOp.CostPathAsPolyline(pSourcePoints, pRaster, pRaster)
                If Not pGeoColl Is Nothing AndAlso pGeoColl.GeometryCount > 0 Then
                    pPathLine = pGeoColl.Geometry(0)
                    pGeoDs = pRefLineClass
                    aSRfromConfig = pGeoDs.SpatialReference
                    pGeoDs = aFC
                    aSRfromHuc = pGeoDs.SpatialReference
                    ' pProjPath refers to the same geometry as pPathLine, so this projects
                    ' pPathLine itself; it happens only when projection is requested and the names
                    ' differ.
                    If bNeedProjection AndAlso Not aSRfromConfig Is Nothing AndAlso aSRfromHuc.Name <> aSRfromConfig.Name Then
                        pProjPath = pPathLine
                        pProjPath.SpatialReference = aSRfromHuc
                        pProjPath.Project(aSRfromConfig)
                        pProjPathLine = pProjPath
                    End If
                    ' The reach code field index is passed, or -1 when the class has no such
                    ' field.
                    If bHasReachcodeField Then
                        pPathLine = GetLine2River(pRefLineClass, pPathLine, intersectPoint, dMinDistance, oLYRField.Index, reachCode, pLinePoints, lNearestSWID)
                    Else
                        pPathLine = GetLine2River(pRefLineClass, pPathLine, intersectPoint, dMinDistance, -1, reachCode, pLinePoints, lNearestSWID)
                    End If
                    If Not pPathLine Is Nothing Then
                        ' Rebuilt vertex by vertex as new points with Z set to 0, so the Z-aware
                        ' result shares no points with the returned path.
                        pTraceLine = New Polyline
                        pZaware = pTraceLine
                        pZaware.ZAware = True
                        pPathPoints = pPathLine
                        For i = 0 To pPathPoints.PointCount - 1
                            pVertex = pPathPoints.Point(i)
                            pNewVertex = New Point
                            pNewVertex.X = pVertex.X
                            pNewVertex.Y = pVertex.Y
                            pNewVertex.Z = 0
                            pTraceLine.AddPoint(pNewVertex)
                        Next
                    End If
                    ' A start junction needs a known nearest line; with -1 the method stops with a
                    ' message.
                    If bStartOnJunction Then
                        pJuncPoint = New Point
                        If lNearestSWID <> -1 Then
                            pLine = pRefLineClass.GetFeature(lNearestSWID).ShapeCopy
                            pJuncPoint = pLine.ToPoint
                            startEID = pNetworkDataset.JunctionElement(pJuncPoint)
                        Else
                            HashtableAddValue(htParams, "RETURNMSG", "No network line feature class has been found for this trace.", True)
                            doRaindropTrace = htParams
                            Exit Function
                        End If
                    End If
                End If
            End If

            ' Upstream trace over junctions and edges from startEID with realDistance as
            ' tolerance; the returned count overwrites lFEcount, and only the junction enumeration
            ' is read afterwards.
            lFEcount = TraceUpstream1(pNetworkDataset, iLYRObjectID, lNearestSWID, pMap, esriFlowMethod.esriFMUpstream, esriFlowElements.esriFEJunctionsAndEdges, _
                realDistance, pPointEnumEID, pJuncEnumEID, pEdgeEnumEID, enumNetEID, startEID, _
                bStartAndStop)

            ' Converts the traced junctions into a hashtable whose keys are string positions and
            ' whose values are reference line OIDs.
            htTraceFeatures = GetNetFeaturesForNHDTrace(pNetworkDataset, pJuncEnumEID, pRefLineClass, False, bStartAndStop)

            If Not htTraceFeatures Is Nothing Then
                If htTraceFeatures.Values.Count > 0 Then
                    If bStartAndStop Then
                        ' ReDim takes an upper bound: with bStartAndStop there are Count+1 slots
                        ' and slot 0 holds the nearest line, otherwise exactly Count slots. Keys
                        ' are used directly as positions, e.g. keys "0", "1", "2" fill slots 0 to
                        ' 2.
                        ReDim lStartLOIDs(htTraceFeatures.Values.Count)
                        lStartLOIDs(0) = lNearestSWID
                    Else
                        ReDim lStartLOIDs(htTraceFeatures.Values.Count - 1)
                    End If

                    For Each sKey In htTraceFeatures.Keys
                        lSWId = htTraceFeatures.Item(sKey)
                        lStartLOIDs(Int(sKey)) = lSWId
                    Next sKey
                End If
            End If

            ' The array stays Nothing when the trace returned no features.
            If lStartLOIDs Is Nothing Then
                HashtableAddValue(htParams, "RETURNMSG", "Trace does not return any feature.", False)
                doRaindropTrace = htParams
                Exit Function
            End If

            ' The last line in the array supplies the COMID that links the trace to the CU impact
            ' trace layer.
            Dim ftrID As Integer = lStartLOIDs(lStartLOIDs.Length - 1)
            Dim ftr As IFeature = pRefLineClass.GetFeature(ftrID)
            comid = ftr.Value(ftr.Fields.FindField(FN_COMID))

            Dim pFrom As ApFramework9.ApLayer = htGlobalLayers.GetApLayerByTagName(LN_CUIMPACTTRACE)
            Dim pCut As IFeatureLayer = pFrom.pLayer
            Dim comidField1, hydroIDField1 As ApFramework9.ApField
            Dim pCutFC As IFeatureClass

            Dim pathCode As String
            Dim pPathLayer As ApFramework9.ApLayer
            Dim pTable As ITable
            If Not pCut Is Nothing Then
                pCutFC = pCut.FeatureClass
                pFrom.Fields.UpdateFieldsIndex(pCutFC)
                comidField1 = pFrom.Fields.GetApFieldByTagName(FN_COMID)
                hydroIDField1 = pFrom.Fields.GetApFieldByTagName(FN_HYDROID)
                pQFilter = New QueryFilter
                ' The value is not quoted, so COMID is compared as a number, e.g. COMID=1234; only
                ' the first matching feature is used.
                pQFilter.WhereClause = comidField1.Name & "=" & comid
                pFTCursor = pCutFC.Search(pQFilter, False)
                pCutFeat = pFTCursor.NextFeature()
                If Not pCutFeat Is Nothing Then
                    ' The matched feature's hydro ID selects the rows of the trace path table.
                    pathCode = pCutFeat.Value(pCutFeat.Fields.FindField(hydroIDField1.Name))
                    pPathLayer = htGlobalLayers.GetApLayerByTagName(LN_CUTRACEPATHTABLE)
                    pTable = pPathLayer.pTable
                    If Not pTable Is Nothing Then
                        ' Rows whose feature ID equals pathCode are sorted ascending by sequence
                        ' ID; the sorted cursor goes to the caller under K_CUTRACEPATHCURSOR and
                        ' is not released here.
                        Dim sortField As ApFramework9.ApField = pPathLayer.Fields.GetApFieldByTagName(FN_SEQUENCEID)
                        Dim filterField As ApFramework9.ApField = pPathLayer.Fields.GetApFieldByTagName(FN_FEATUREID)
                        Dim queryStr As String = sortField.Name
                        Dim pTableSort As ITableSort = New TableSort()
                        pQFilter = New QueryFilter()
                        pQFilter.WhereClause = filterField.Name & "=" & pathCode
                        With pTableSort
                            .Fields = queryStr
                            .Ascending(queryStr) = True
                            .QueryFilter = pQFilter
                            .Table = pTable
                        End With
                        pTableSort.Sort(Nothing)
                        Dim aCursor As ICursor = pTableSort.Rows
                        HashtableAddValue(htParams, K_CUTRACEPATHCURSOR, aCursor, True)
                    End If
                End If
                If Not pFTCursor Is Nothing Then
                    ' Released as soon as the one needed feature has been read.
                    Marshal.ReleaseComObject(pFTCursor)
                    pFTCursor = Nothing
                End If
            End If

            '2. Get the features from the base reference Line layer.
            pLineCursor = pRefLineClass.GetFeatures(lStartLOIDs, False)
            ' The first feature resolves the field names; layer fields missing from the class are
            ' skipped.
            pFeat = pLineCursor.NextFeature
            Dim sourceFields As String = "" ' table field names
            Dim oSourceFields As New Hashtable
            Dim iFC As Integer = 0
            ' oSourceFields maps a column ordinal string to a field index string. For layer fields
            ' COMID, NAME and REACHCODE with NAME absent, the header is "COMID|REACHCODE|DISTANCE"
            ' with "0" and "1" mapped to the two found indexes.
            For Each oSrcField In pLayer.Fields
                Dim sFLD As String = oSrcField.Name
                If pFeat.Fields.FindField(sFLD) > -1 Then
                    oSourceFields.Add("" & iFC, "" & pFeat.Fields.FindField(sFLD))
                    If sourceFields = "" Then
                        sourceFields = sFLD
                    Else
                        sourceFields = sourceFields & "|" & sFLD
                    End If
                    iFC = iFC + 1
                End If
            Next
            sourceFields = sourceFields & "|DISTANCE"
            '3. Fill FieldArray with the found fields (and the distance field).
            Dim FieldArray(lStartLOIDs.Length) As String
            ' The array has one more slot than the OID array: the header sits in slot 0 and the
            ' row for the OID at position k in slot k+1.
            FieldArray(0) = sourceFields

            'Initialize a line feature and IZ aware it.
            Dim traceLine As IPointCollection
            Dim traceLine1 As IPolyline
            Dim traceLine2 As IPolyline
            ' The Z-aware trace line collects, in order, the raster path, the traced lines and the
            ' CU impact feature.
            traceLine = New Polyline
            pZaware = traceLine
            pZaware.ZAware = True

            '4. Initialize products array.
            Dim products As Hashtable
            products = New Hashtable

            ' Stays 0 unless the raster branch produced a path.
            HashtableAddValue(htParams, K_DISTTONETWORK, 0, True)
            If Not pTraceLine Is Nothing Then
                Dim pProjecttraceLine As ESRI.ArcGIS.Geometry.IPolyline
                ' pProjecttraceLine is the same polyline as pTraceLine, so the raster path is
                ' already in data frame coordinates when it is appended, and its length is in
                ' those units.
                pProjecttraceLine = pTraceLine
                pProjecttraceLine.SpatialReference = aSRfromConfig
                pProjecttraceLine.Project(pDestSpRef)
                traceLine.AddPointCollection(pTraceLine)
                HashtableAddValue(htParams, K_DISTTONETWORK, pProjecttraceLine.Length, True)
            End If
            ' The cursor need not return features in array order, so each feature's position from
            ' Array.IndexOf places its row and its geometry.
            Do Until pFeat Is Nothing
                For iFC = 0 To oSourceFields.Count - 1
                    If practMsgs Is Nothing Then
                        practMsgs = New StringBuilder()
                        practMsgs.Append(pFeat.Value(HashtableGetString(oSourceFields, "" & iFC, "")))
                    Else
                        practMsgs.Append("|") 'either a field name/value seperator or a value/value seperator
                        practMsgs.Append(pFeat.Value(HashtableGetString(oSourceFields, "" & iFC, "")))
                    End If
                Next

                pPolyline = pFeat.ShapeCopy
                sKey = Array.IndexOf(lStartLOIDs, pFeat.OID)
                pProjectedLine = New Polyline

                ' For the line at position 0 only the part from the intersection point to its end
                ' is kept; with asRatio True, dDistanceAlong is a fraction, so 0.4 keeps the last
                ' 60 percent.
                If CInt(sKey) = 0 Then
                    pNearPoint = New Point
                    pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, intersectPoint, True, _
                          pNearPoint, dDistanceAlong, dDistance2, bIsRightSide2)
                    pPolyline.GetSubcurve(dDistanceAlong, 1, True, traceLine1)
                    pProjectedLine = traceLine1
                Else
                    pProjectedLine = pPolyline
                End If
                pProjectedLine.SpatialReference = aSRfromConfig
                pProjectedLine.Project(pDestSpRef)
                ' Pieces are keyed by integer position+1 so they can be appended in trace order
                ' afterwards.
                HashtableAddValue(products, CInt(sKey) + 1, pProjectedLine, True)
                practMsgs.Append("|")
                practMsgs.Append(pProjectedLine.Length)
                FieldArray(Int(sKey) + 1) = practMsgs.ToString
                ' Cleared so the next row starts without a leading pipe.
                practMsgs = Nothing 'release it
                pFeat = pLineCursor.NextFeature
            Loop
            'Release the cursor.
            If Not pLineCursor Is Nothing Then
                Marshal.ReleaseComObject(pLineCursor)
                pLineCursor = Nothing
            End If
            'Now loop through the products array and add traces to the trace line in traceline order.
            For i = 1 To products.Count
                pPolyline = HashtableGetValue(products, i, Nothing, True)
                If Not pPolyline Is Nothing Then
                    traceLine.AddPointCollection(pPolyline)
                Else
                    MsgBox("pointcount " & products.Count & " i " & i & " " & (pPolyline Is Nothing))
                End If
            Next

            ' The CU impact trace feature, when one matched, is projected into the data frame and
            ' appended last.
            If Not pCutFeat Is Nothing Then
                pPolyline = pCutFeat.ShapeCopy

                pProjectedLine = New Polyline
                pProjectedLine = pPolyline
                pProjectedLine.SpatialReference = pCutFeat.ShapeCopy.SpatialReference
                pProjectedLine.Project(pDestSpRef)

                If Not pProjectedLine Is Nothing Then
                    traceLine.AddPointCollection(pProjectedLine)
                End If
            End If
            'Add fieldslist and trace line shape to htParams.
            traceLine2 = traceLine
            HashtableAddValue(htParams, K_FIELDLIST, FieldArray, True)
            HashtableAddValue(htParams, k_TRACEPATH, traceLine2, True)

            ' bProject may already be True from the point comparison; here it is also set when the
            ' line class and the data frame differ, but only when projection is requested.
            If bNeedProjection Then
                If Not aSRfromConfig Is Nothing And Not pDestSpRef Is Nothing Then
                    If aSRfromConfig.Name <> pDestSpRef.Name Then
                        bProject = True
                    End If
                End If
            End If

            Try
                ' The measure is read before any projection; with no intersection point the failed
                ' read gives -9999.
                dMeasure = intersectPoint.M
            Catch ex As Exception
                dMeasure = -9999
            End Try
            If bProject Then
                ' The intersection point is returned in data frame coordinates when projection
                ' applies.
                intersectPoint.SpatialReference = aSRfromConfig
                intersectPoint.Project(pDestSpRef)
            End If

            HashtableAddValue(htParams, K_NETFEATURES, htNetFeatures, True)
            HashtableAddValue(htParams, K_INTERSECTPOINT, intersectPoint, True)
            HashtableAddValue(htParams, "REACHCODE", reachCode, True)
            HashtableAddValue(htParams, K_INTERSECTMEASURE, dMeasure, True)

            ' K_LOIDS holds the OIDs in trace order, matching rows 1 onward of K_FIELDLIST.
            HashtableAddValue(htParams, K_LOIDS, lStartLOIDs, True)

        Catch ex As Exception
            ' Exceptions are recorded under "doRaindropTrace" and RETURNMSG, and htParams is still
            ' returned.
            HashtableAddValue(htParams, "doRaindropTrace", ex.ToString & "," & ex.StackTrace, False)
            HashtableAddValue(htParams, "RETURNMSG", ex.ToString, False)
        Finally
            ' Finally runs on every path, including Exit Function and Exit Try; cursors already
            ' released above are Nothing, so each release is guarded.
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not aWS Is Nothing Then
                Marshal.ReleaseComObject(aWS)
                aWS = Nothing
            End If
            If Not pLineCursor Is Nothing Then
                Marshal.ReleaseComObject(pLineCursor)
                pLineCursor = Nothing
            End If
            If Not pFTCursor Is Nothing Then
                Marshal.ReleaseComObject(pFTCursor)
                pFTCursor = Nothing
            End If
            If Not pNetworkDataset Is Nothing Then
                Marshal.ReleaseComObject(pNetworkDataset)
                pNetworkDataset = Nothing
            End If
            GC.Collect()

        End Try
        ' Reached after Exit Try and after normal completion; the early Exit Function paths return
        ' through doRaindropTrace instead.
        Return htParams
    End Function


End Class

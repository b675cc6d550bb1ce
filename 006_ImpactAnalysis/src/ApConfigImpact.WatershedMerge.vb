' Delineates the watershed that drains to one pour point and returns it with the point used.
' WshDelineateFromPointAndAggWsh snaps the point to the stream grid, extracts the flow-direction
' cell under it and runs the Spatial Analyst Watershed tool from that cell. It then converts the
' watershed raster and the seed cell into temporary polygon and point feature classes and unions
' the polygon pieces. When iOnRiver is 1, MergePolyShape unions the result with the aggregated
' watershed whose ID matches the catchment under the pour point. The shapes go into a dCollection
' under K_POURWSh and K_POURPNT, and the temporary classes are deleted in Finally.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Windows.Forms.Cursors


Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Utility

Imports WSHPTools9
Imports ApUniqueIDMgr

Imports ApFramework9
Imports ApWebReport

Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Partial Public Class ApConfigImpact
    Inherits ApConfig
#Region "Study Area setup related variables/constants"

#End Region


#Region "Snap Point to grid util function"
    ''' <summary>
    ''' Errors are logged, not thrown: a failure before the collection is created returns Nothing,
    ''' and a later failure returns a collection that may lack either key.
    ''' </summary>
    Public Shared Function WshDelineateFromPointAndAggWsh(ByVal pProgmgr As ApProgWorkMgr, ByVal pWS As IWorkspace, ByVal sDataset As String, _
ByVal pGeoFlowDir As IGeoDataset, ByVal pGeoStreamGrid As IGeoDataset, ByVal pPoint As IPoint, ByVal m_App As IMxApplication, _
ByVal pWshFC As IFeatureClass, ByVal pAggWshFC As IFeatureClass, ByVal sWshIDFld As String, ByVal sAggWshIDFld As String, ByVal dSnapDist As Double, _
ByVal iOnRiver As Integer, ByRef strMsg As String, ByVal dAreaCleanupThreshold As Double) As dCollection
        'snap the point to stream grid
        'polygon operation clean the side part 
        'return the geometry collection with key POURWSH and POURPNT corespond to watershed geometry and point geometry from snapped point
        Dim lTick As Long = Date.Now.Ticks
        ' Declared outside the Try so the Finally block can release cursors and delete the
        ' temporary feature classes whatever step failed.
        Dim pCol As dCollection = Nothing
        Dim pWS_temp As IWorkspace = Nothing
        Dim strWshFC As String = Nothing
        Dim strPntFC As String = Nothing
        Dim pTmpFC As IFeatureClass = Nothing
        Dim pPntFC As IFeatureClass = Nothing
        Dim pFWshCursor As IFeatureCursor = Nothing
        Dim pFCursor1 As IFeatureCursor = Nothing
        Dim pFWsh As IFeature = Nothing
        Dim pFeatWsh As IFeature = Nothing
        Dim pFeatWshGeom As IGeometry = Nothing
        Dim pFirstGeom As IGeometry = Nothing

        Try
            Dim pConOp As IConversionOp = New RasterConversionOp
            Dim pHydroOp As IHydrologyOp = New RasterHydrologyOp
            Dim pExtractionOp As IExtractionOp = New RasterExtractionOp


            'reuse the apputility temp path
            Dim strTmp As String = pProgmgr.pUtils.pUtilsSup.ReturnTempPath
            ' Guarantees a trailing backslash so the temp path is a folder path before the
            ' workspace is opened on it.
            strTmp = IIf(Right(strTmp, 1) = "\", strTmp, strTmp & "\")

            pWS_temp = pProgmgr.pUtils.OpenVectorWorkSpace(strTmp)
            Dim pFWS As IFeatureWorkspace = pWS_temp
            If pWS_temp Is Nothing Then
                Throw New ApplicationException("Cannot create temp workspace: " & strTmp)
            End If


            'snap point
            Dim pPointSnap As IPoint
            ' A snap distance of zero keeps the point exactly as given; any other value moves it
            ' onto the stream grid through SnapToGrid, which also receives iOnRiver.
            If dSnapDist = 0 Then
                pPointSnap = pPoint
            Else
                pPointSnap = SnapToGrid(pProgmgr, pPoint, pGeoStreamGrid, dSnapDist, pWS_temp, iOnRiver)
            End If

            'delineate watershed from the snap point
            Dim pPointColl As IPointCollection = New Multipoint
            ' Points extraction takes a point collection, so the single point is wrapped in a
            ' multipoint; the output raster holds only the flow-direction value of that one cell.
            pPointColl.AddPoint(pPointSnap)
            Dim pFlowDirStation As IGeoDataset
            ' A failure here is only logged, so pFlowDirStation stays Nothing and the Watershed
            ' call below receives Nothing as its seed.
            Try
                pFlowDirStation = pExtractionOp.Points(pGeoFlowDir, pPointColl, True)
            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString)
            End Try
            ' Cells that drain through the seed cell form the watershed raster; its polygon output
            ' and the point output below both come from that same seed cell.
            Dim pWshStation As IGeoDataset = pHydroOp.Watershed(pGeoFlowDir, pFlowDirStation)


            'delete the temp workspace first
            strWshFC = "TMPPLY" & Date.Now.Ticks
            pTmpFC = pProgmgr.pUtils.GetDatasetByName(0, pWS_temp.PathName, "*", strWshFC, esriDatasetType.esriDTFeatureClass, pFWS)
            If Not (pTmpFC Is Nothing) Then
                Dim pdataset As IDataset = pTmpFC
                If pdataset.CanDelete Then
                    Try
                        pdataset.Delete()
                    Catch ex As Exception

                    End Try
                Else
                    strWshFC = pProgmgr.pUtils.GetUniqueFeatureClassName(pFWS, strWshFC)
                End If
            End If
            pProgmgr.pUtils.try2RemoveTempFiles(pWS_temp.PathName, strWshFC)

            'convert to polygon
            Try
                pTmpFC = pConOp.RasterDataToPolygonFeatureData(pWshStation, pWS_temp, strWshFC, False)
            Catch ex As Exception
                ApConfigBasic.write2Log("Error converting to polygon: " & ex.Message)
                ' Retries once, after clearing leftover files, only if no class came back; a
                ' second failure reaches the outer handler.
                If pTmpFC Is Nothing Then
                    pProgmgr.pUtils.try2RemoveTempFiles(pWS_temp.PathName, strWshFC)
                    pTmpFC = pConOp.RasterDataToPolygonFeatureData(pWshStation, pWS_temp, strWshFC, False)
                End If
            End Try
            Dim pFCWsh As IFeatureClass = pTmpFC

            'also convert the flow direction grid to point shapefil so we get the new snapped point
            strPntFC = "TmpPnt" & Date.Now.Ticks
            pPntFC = pProgmgr.pUtils.GetDatasetByName(0, pWS_temp.PathName, "*", strPntFC, esriDatasetType.esriDTFeatureClass, pFWS)
            If Not (pPntFC Is Nothing) Then
                Dim pdataset As IDataset = pPntFC
                If pdataset.CanDelete Then
                    Try
                        pdataset.Delete()
                    Catch ex As Exception

                    End Try
                Else
                    strPntFC = pProgmgr.pUtils.GetUniqueFeatureClassName(pFWS, strPntFC)
                End If
            End If
            pProgmgr.pUtils.try2RemoveTempFiles(pWS_temp.PathName, strPntFC)
            Try
                ' Converting the single-cell seed raster gives the pour point actually used, which
                ' is the centre of the snapped cell.
                pPntFC = pConOp.RasterDataToPointFeatureData(pFlowDirStation, pWS_temp, strPntFC)
            Catch ex As Exception
                ApConfigBasic.write2Log("Error converting to point: " & ex.Message)
                If pPntFC Is Nothing Then
                    pProgmgr.pUtils.try2RemoveTempFiles(pWS_temp.PathName, strPntFC)
                    pPntFC = pConOp.RasterDataToPointFeatureData(pFlowDirStation, pWS_temp, strPntFC)
                End If
            End Try


            pCol = New dCollection

            'merge the polygons together depends on the iOnriver value
            Dim iWshFLen As Integer = pFCWsh.FindField("GRIDCODE")
            Dim bCleanupPolygon As Boolean = True
            Dim pArea As IArea

            ' Cleanup is only considered when the conversion produced more than one polygon piece.
            ' With a positive threshold, the piece holding the snapped point is measured, and
            ' cleanup is turned off if that piece is smaller. For example, threshold 1000 and
            ' piece area 400 skip cleanup.
            If pFCWsh.FeatureCount(Nothing) > 1 Then
                If dAreaCleanupThreshold > 0 Then
                    Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
                    pSpatialFilter.GeometryField = pFCWsh.ShapeFieldName
                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pSpatialFilter.Geometry = pPointSnap
                    Dim pFCursor As IFeatureCursor = pFCWsh.Search(pSpatialFilter, False)
                    Dim pCurFeature As IFeature = pFCursor.NextFeature()
                    ' If no piece intersects the snapped point, NextFeature returns Nothing, this
                    ' access throws and the outer handler logs it.
                    pArea = pCurFeature.ShapeCopy

                    If Abs(pArea.Area) < dAreaCleanupThreshold Then
                        ApConfigBasic.write2Log("do not cleanup " & pArea.Area & " threshold " & dAreaCleanupThreshold)
                        bCleanupPolygon = False
                    End If
                    If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor) : pFCursor = Nothing
                    If Not pSpatialFilter Is Nothing Then Marshal.ReleaseComObject(pSpatialFilter) : pSpatialFilter = Nothing
                End If
            Else
                'do not cleanup
                bCleanupPolygon = False
            End If

            pFWshCursor = pFCWsh.Search(Nothing, False)
            pFWsh = pFWshCursor.NextFeature
            Dim iRow As Long = 1
            Dim pUnionGeom As IGeometry = Nothing
            Dim pTopoOperator As ITopologicalOperator2


            ' Builds a running union: with pieces A, B and C the union is A, then A∪B, then A∪B∪C.
            ' Each feature's in-memory Shape is set to the union so far without calling Store, so
            ' pFeatWsh ends as the last feature carrying the union of every piece.
            Do Until pFWsh Is Nothing
                If Not pFWsh Is Nothing Then
                    pTopoOperator = pFWsh.Shape
                    pFeatWshGeom = pFWsh.ShapeCopy
                    If iRow = 1 Then
                        pFirstGeom = pFeatWshGeom
                        pUnionGeom = pFirstGeom
                    Else
                        Dim Top As ITopologicalOperator = pFirstGeom
                        pUnionGeom = Top.Union(pFeatWshGeom)
                        pFirstGeom = pUnionGeom
                    End If
                End If
                iRow += 1
                pFWsh.Shape = pUnionGeom
                pFeatWsh = pFWsh

                pFWsh = pFWshCursor.NextFeature
            Loop
            If Not pFWshCursor Is Nothing Then Marshal.ReleaseComObject(pFWshCursor) : pFWshCursor = Nothing

            'do not first merge with agg boundary unless that watershed comes in with agglayer
            'the area cleanup should be done before the aggregated boundary removal so aggregated boundary does not interfere with that
            'merge the polygon according to point comid, watershed comid and agg wsh boundary
            Dim pQFltr As IQueryFilter = New QueryFilter
            ' An empty polygon class leaves pFeatWsh as Nothing and this line throws. Otherwise
            ' its code selects the matching pour point in the point class.
            Dim lGridCode As Long = pFeatWsh.Value(iWshFLen)
            pQFltr.WhereClause = "GRID_CODE = " & lGridCode & ""
            pFCursor1 = pPntFC.Search(pQFltr, False)
            Dim pFeature As IFeature = pFCursor1.NextFeature()

            Dim pGeom As IGeometry
            If Not (pFeature Is Nothing) Then
                ' With iOnRiver = 1 the union is merged with the aggregated watershed; any other
                ' value uses the unioned shape unchanged.
                If iOnRiver = 1 Then
                    Dim pRelat As IRelationalOperator = pFeatWsh.ShapeCopy
                    pGeom = MergePolyShape(pWshFC, pAggWshFC, pFeatWsh, pFeature, sWshIDFld, sAggWshIDFld, strMsg)

                    'check if pgeom equals the pfeatwshGeom
                    If pGeom Is Nothing Then
                        pTopoOperator = Nothing
                    ElseIf pRelat.Equals(pGeom) = False Then
                        Dim pPolygonSpatRef As ISpatialReference = pGeom.SpatialReference
                        Dim falseX As Double
                        Dim falseY As Double
                        Dim xyScale As Double
                        Dim newXYScale As Double
                        Dim newFalseX As Double
                        Dim newFalseY As Double
                        pPolygonSpatRef.GetFalseOriginAndUnits(falseX, falseY, xyScale)
                        ' Dividing the XY units by 250 makes the precision grid 250 times coarser,
                        ' with units never below 1. For example, 1000 units become 4, and 100
                        ' units become 0.4, which is raised to 1.
                        newXYScale = xyScale / 250
                        If newXYScale < 1 Then
                            newXYScale = 1
                        End If
                        ' The spatial reference object belongs to pGeom, so the coarser units
                        ' apply to the Simplify call below and are restored right after it.
                        pPolygonSpatRef.SetFalseOriginAndUnits(falseX, falseY, newXYScale)
                        pTopoOperator = pGeom
                        pArea = pTopoOperator
                        pTopoOperator.IsKnownSimple = False
                        pTopoOperator.Simplify()
                        pPolygonSpatRef.SetFalseOriginAndUnits(falseX, falseY, xyScale)
                    Else
                        pTopoOperator = pGeom
                    End If

                Else
                    pGeom = pFeatWsh.Shape
                    pTopoOperator = pGeom
                End If

                pArea = pTopoOperator
                Dim pPolygon As IPolygon = pTopoOperator
                'do polygon cleanup
                If bCleanupPolygon AndAlso Not pGeom Is Nothing Then
                    pPolygon = polygonCleanUpWithThreshold(pPolygon, dAreaCleanupThreshold)
                End If

                pTopoOperator = pPolygon

                If Not pGeom Is Nothing Then
                    pCol.SetValue(pTopoOperator, K_POURWSh)
                End If
            End If
            If Not pFCursor1 Is Nothing Then Marshal.ReleaseComObject(pFCursor1) : pFCursor1 = Nothing

            ' Exit Do stops after the first feature, so only one point is stored under K_POURPNT.
            ' It is stored even when no watershed was stored.
            pFCursor1 = pPntFC.Search(Nothing, False)
            pFeature = pFCursor1.NextFeature
            Do Until pFeature Is Nothing
                pGeom = pFeature.Shape
                pCol.SetValue(pGeom, K_POURPNT)
                pFeature = pFCursor1.NextFeature
                Exit Do
            Loop

        Catch ex As Exception
            ApConfigBasic.write2Log("WshDelineateFromPointAndAggWsh:" & ex.ToString)
        Finally
            If Not pFWshCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFWshCursor)
                pFWshCursor = Nothing
            End If
            If Not pFCursor1 Is Nothing Then Marshal.ReleaseComObject(pFCursor1) : pFCursor1 = Nothing
            pFWsh = Nothing
            pFeatWsh = Nothing
            pFeatWshGeom = Nothing
            pFirstGeom = Nothing

            ' Deletes both temporary classes so repeated calls do not leave tick-named datasets in
            ' the shared temp folder.
            If Not pPntFC Is Nothing Then
                Dim pdataset As IDataset = pPntFC
                If pdataset.CanDelete Then
                    pdataset.Delete()
                End If
            End If

            If Not pTmpFC Is Nothing Then
                Dim pdataset As IDataset = pTmpFC
                If pdataset.CanDelete Then
                    pdataset.Delete()
                End If
            End If

            pPntFC = Nothing

            If Not pWS_temp Is Nothing Then
                ' Also removes leftover files for both names, covering classes that were never
                ' created or could not be deleted.
                pProgmgr.pUtils.try2RemoveTempFiles(pWS_temp.PathName, strWshFC)
                pProgmgr.pUtils.try2RemoveTempFiles(pWS_temp.PathName, strPntFC)
            End If

            ' Logs the elapsed time since lTick only when bit 0 of WebDebug is set.
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfigBasic.write2Log("WshDelineationFromPointAndAggWsh: ", False, lTick)
        End Try
        Return pCol

    End Function
    ''' <summary>
    ''' Finds the catchment in pWshFC that contains the pour point, reads its ID and looks up the
    ''' aggregated watershed in pAggWshFC with that ID. It unions that watershed with pFeature's
    ''' shape. Returns the union, pFeature's own copy when no aggregated watershed matches, or
    ''' Nothing when no catchment contains the point, the ID field is absent or an error occurs.
    ''' </summary>
    Public Shared Function MergePolyShape(ByVal pWshFC As IFeatureClass, ByVal pAggWshFC As IFeatureClass, ByVal pFeature As IFeature, _
ByVal pFeaturePnt As IFeature, ByVal sWshIDFld As String, ByVal sAggWshIDFld As String, ByVal strMsg As String) As IGeometry
        'this function to either dissolve the selected wsh pFeature with pFeaturePnt's catchment or either one
        Dim pFCursor As IFeatureCursor

        Try

            Dim pSF As ISpatialFilter = New SpatialFilter
            Dim pPt As IPoint = pFeaturePnt.Shape
            With pSF
                .Geometry = pFeaturePnt.Shape
                .GeometryField = pWshFC.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
            End With
            pFCursor = pWshFC.Search(pSF, False)
            Dim pFWsh As IFeature
            Dim pFeatWshPnt As IFeature = pFCursor.NextFeature
            ' The Return inside Try still runs Finally, which releases this cursor.
            If pFeatWshPnt Is Nothing Then
                Return Nothing
            End If
            If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor) : pFCursor = Nothing
            Dim iLen As Integer = pWshFC.FindField(sWshIDFld)
            Dim lWshId As Long
            If iLen >= 0 Then
                ' A non-numeric ID leaves lWshId at 0, so the query below then asks for ID 0.
                If IsNumeric(pFeatWshPnt.Value(iLen)) Then
                    lWshId = pFeatWshPnt.Value(iLen)
                End If
                Dim pQFltr As IQueryFilter = New QueryFilter
                ' The ID is concatenated as a number; for example, 12345 gives the clause with
                ' field sAggWshIDFld equal to 12345.
                pQFltr.WhereClause = sAggWshIDFld & " = " & lWshId
                pFCursor = pAggWshFC.Search(pQFltr, False)
                pFWsh = pFCursor.NextFeature
                If Not (pFWsh Is Nothing) Then
                    ' The aggregated layer's spatial reference comes from its feature dataset when
                    ' it has one, otherwise from the class itself.
                    Dim pAggWshDataSet As IFeatureDataset = pAggWshFC.FeatureDataset
                    Dim pGeoDataSet As IGeoDataset
                    If pAggWshDataSet Is Nothing Then
                        pGeoDataSet = pAggWshFC
                    Else
                        pGeoDataSet = pAggWshDataSet
                    End If
                    Dim pSpatRef As ISpatialReference = pGeoDataSet.SpatialReference
                    Dim pGeom As IGeometry = pFeature.ShapeCopy
                    Dim pWshGeom As IGeometry = pFWsh.ShapeCopy

                    ' Each shape is simplified, given the aggregated layer's spatial reference and
                    ' snapped to it, so both sit on the same precision grid before the union. A
                    ' failed Simplify is logged and the steps continue.
                    Dim pTopo As ITopologicalOperator = pGeom
                    Try
                        pTopo.IsKnownSimple_2 = False
                        pTopo.Simplify()
                    Catch ex As Exception
                        ApConfigBasic.write2Log("simplify1 error")
                    End Try
                    pGeom.SpatialReference = pSpatRef
                    pGeom.SnapToSpatialReference()

                    pTopo = pWshGeom
                    Try
                        pTopo.IsKnownSimple_2 = False
                        pTopo.Simplify()
                    Catch ex As Exception
                        ApConfigBasic.write2Log("simplify2 error")
                    End Try
                    pWshGeom.SpatialReference = pSpatRef
                    pWshGeom.SnapToSpatialReference()


                    ' pTopo now refers to the aggregated watershed, so the aggregated watershed is
                    ' unioned with the delineated shape.
                    Dim pUnionGeom As IGeometry = pTopo.Union(pGeom)
                    Return pUnionGeom
                Else
                    Return pFeature.ShapeCopy
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("MergePolyShape " & Err.Description)
        Finally
            If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor) : pFCursor = Nothing
        End Try
        Return Nothing

    End Function

#End Region


End Class

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Office.Interop.Word
Imports System.Windows.Forms
Imports System.Drawing
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports AHMapExporter.MapExporter
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.IO
Imports ESRI.ArcGIS.Utility
Imports System.Math
Imports ADODB._Recordset
Imports System.Runtime.Serialization.Formatters.Soap

Partial Public Class ApConfigImpact
    Inherits ApConfig

    ''' <summary>
    ''' Projects a copy of the input geometry into the target spatial reference.
    ''' </summary>
    ''' <param name="pGeom">Geometry to project</param>
    ''' <param name="ipToSpRef">The target spatial reference to project</param>
    ''' <param name="ipFromSpRef">The original spatial reference of the pGeom. If it is nothing, the program
    ''' tries FromProjText and then FromProjFileName. If input, it will be used as the original spatialreference</param>
    ''' <returns>The projected copy of the geometry, or Nothing on failure</returns>
    ''' <remarks>This is the latest version of the doProjection function. The original projection should be defined to be
    ''' consistent with the real data.Otherwise, the projection can not be right.</remarks>
    Public Shared Function doProjection2(ByVal pGeom As IGeometry, _
            ByVal ipToSpRef As ISpatialReference, Optional ByVal ipFromSpRef As ISpatialReference2 = Nothing, _
            Optional ByVal FromProjText As String = "", Optional ByVal FromProjFileName As String = "") As IGeometry

        Dim ticksStart As Long = DateTime.Now.Ticks
        Dim ipClone As ESRI.ArcGIS.Geometry.IClone
        Dim ipProjGeom As IGeometry = Nothing
        Try
            ' The source reference is taken from ipFromSpRef, then FromProjText, then
            ' FromProjFileName, and the first one that yields a reference wins.
            If ipFromSpRef Is Nothing Then
                Dim spatialReferenceFactory As ISpatialReferenceFactory = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass

                'Try getting spatial ref from hard coded project text code
                If FromProjText <> "" Then ipFromSpRef = spatialReferenceFactory.CreateESRISpatialReferenceFromPRJ(FromProjText)

                If ipFromSpRef Is Nothing Then
                    Dim prjFileExists As Boolean = False

                    'Look for projection file
                    If Not fileExist(FromProjFileName) Then
                        ' A file name that is not found as given is retried with getAppPath() in
                        ' front of it.
                        FromProjFileName = getAppPath() & FromProjFileName
                        If fileExist(FromProjFileName) Then
                            prjFileExists = True
                        Else
                            prjFileExists = False
                        End If
                    Else : prjFileExists = True
                    End If

                    'Load from the projection file
                    If prjFileExists Then
                        ipFromSpRef = spatialReferenceFactory.CreateESRISpatialReferenceFromPRJFile(FromProjFileName)
                    End If
                End If
            End If
            ' The throw lands in the Catch below, so the caller gets no exception.
            If ipFromSpRef Is Nothing Then

                Dim eException As New ApplicationException("FromProjection is not defined.")
                Throw eException

            End If

            ' Project changes the geometry in place, so the clone is projected and the caller's
            ' pGeom is left untouched.
            ipClone = pGeom
            ipProjGeom = ipClone.Clone

            ' Assigning the reference only labels the clone and does not move its coordinates. It
            ' must match the real data, or Project converts from the wrong system.
            ipProjGeom.SpatialReference = ipFromSpRef
            ipProjGeom.Project(ipToSpRef)

        Catch ex As Exception
            ' Failures are logged and not rethrown. Any failure, before the clone or inside
            ' Project, returns Nothing.
            ipProjGeom = Nothing
            write2Log("doProjection:" & ex.ToString, True, -1, True)
        End Try
        Return ipProjGeom
    End Function

    ''' <summary>
    ''' Get the elevations of a series of points, based on DEM raster layer
    ''' </summary>
    ''' <param name="lPoints">List of PointElev points</param>
    ''' <param name="pDEMLayer">DEM raster layer</param>
    ''' <param name="iStart">Start index: default 0</param>
    ''' <param name="iEnd">End index: default = last point</param>
    ''' <param name="outUnit">DEM calculation output unit</param>
    ''' <param name="dOutputUnitInMeter">output unit in terms of meters (e.g. feet=0.3048m). Defaults to meters.</param>
    ''' <returns>False if the DEM layer could not be used</returns>
    Public Shared Function GetPointElevations(ByVal lPoints As List(Of PointElev), ByVal pDEMLayer As IRasterLayer, _
                                              ByVal iStart As Integer, ByVal iEnd As Integer, Optional ByVal outUnit As String = "Meter", _
                                              Optional ByVal dOutputUnitInMeter As Double = 1) As Boolean

        Dim ticksStart As Long = DateTime.Now.Ticks

        Dim iFeet2Meter As Double
        Dim iMeter2OtherUnit As Double
        Dim cOutputRasterUnit As String = ""
        Dim cRasterUnitText As String = ""

        Dim bDEMlayerExisted As Boolean = True

        Try

            Dim ipRasIden As IIdentify
            Dim ipRasIdenPnt As IPoint
            Dim ipRasIdenObjs As IArray
            Dim ipRasIdenObjRas As IRasterIdentifyObj

            ipRasIden = pDEMLayer

            'Get VA DEM in meter unit
            Dim pGeoDs As IGeoDataset = pDEMLayer
            ' These factors convert the dataset's linear unit to meters and are applied to each
            ' elevation below.
            getDatasetLinearUnitConv(pGeoDs, OtherUnit.Meter, iFeet2Meter, iMeter2OtherUnit, cOutputRasterUnit, cRasterUnitText)
            pDEMLayer = pGeoDs

            ' A negative start, or one past iEnd, restarts from the first point.
            If iStart < 0 Or iStart > iEnd Then iStart = 0
            If iEnd < 0 Or iEnd >= lPoints.Count Then iEnd = lPoints.Count - 1
            For i As Integer = iStart To iEnd
                ' An error on one point is swallowed so the remaining points are still processed,
                ' and it does not change the return value.
                Try

                    Dim pPntElev As PointElev = lPoints(i)
                    ipRasIdenPnt = New PointClass
                    ipRasIdenPnt.X = pPntElev.X
                    ipRasIdenPnt.Y = pPntElev.Y

                    ipRasIdenObjs = ipRasIden.Identify(ipRasIdenPnt)
                    Dim dElev As Double
                    If Not ipRasIdenObjs Is Nothing Then
                        ipRasIdenObjRas = ipRasIdenObjs.Element(0)

                        ' A NoData cell skips the rest of this iteration, so that point keeps both
                        ' its Z and its S unchanged, and S stays in the source unit.
                        If ipRasIdenObjRas.MapTip = "NoData" Then
                            Continue For
                        ElseIf Double.TryParse(ipRasIdenObjRas.MapTip, dElev) Then
                            ' The raster value is turned into meters and then into the output
                            ' unit. For example, with both factors at 1 and dOutputUnitInMeter =
                            ' 0.3048, a value of 100 becomes about 328.08.
                            pPntElev.Z = dElev * iMeter2OtherUnit * iFeet2Meter / dOutputUnitInMeter
                        End If
                    End If

                    'Convert Shape distance to required unit
                    pPntElev.S = pPntElev.S * iFeet2Meter / dOutputUnitInMeter

                Catch ex As Exception
                End Try
            Next i   'Point

        Catch ex As Exception

            ' Only a failure outside the per-point loop, such as a layer that cannot be
            ' identified, makes the result False.
            bDEMlayerExisted = False

        Finally
            If (ProgDebugLevel And 1) = 1 Then
            End If
        End Try
        Return bDEMlayerExisted

    End Function

    ''' <summary>
    ''' InsertPoints inserts user set number of intermediate points between two points that are far apart.
    ''' </summary>
    ''' <param name="pPolyline">Station path on which points are located</param>
    ''' <param name="lPoints">List of points to insert new points into</param>
    ''' <param name="nIntervals">Number of intervals</param>
    ''' <param name="dCellSize">Raster cell size; no interval is made smaller than one cell</param>
    ''' <returns>Revised List of points</returns>
    ''' <remarks>Optimal number of intervals is 5, if number not specified, 5 intervals will be used by default</remarks>
    Public Shared Function InsertPoints(ByVal pPolyline As IPolyline, ByVal lPoints As List(Of PointElev), ByVal nIntervals As Integer, ByVal dCellSize As Double) As List(Of PointElev)
        ' Only the coordinates of this reused point are copied into each new PointElev.
        Dim ipPnt As IPoint = New PointClass
        Dim lPointsNew As New List(Of PointElev)
        Dim bHasZ As Boolean = False
        Try

            'Check whether Z exists in input polyline
            Dim ipZAware As ESRI.ArcGIS.Geometry.IZAware = pPolyline
            If ipZAware.ZAware Then bHasZ = True

            ' A count of zero or less falls back to 5.
            If nIntervals <= 0 Then nIntervals = 5
            lPointsNew = New List(Of PointElev)
            Dim nDum As Integer = lPoints.Count()
            Dim dDeltaS As Double
            Dim dInterS As Double
            Dim dStartS As Double
            ' Each consecutive pair adds its first point plus any intermediate points, and the
            ' last pair also adds its second point. With fewer than two input points the loop does
            ' not run and an empty list is returned.
            For i As Integer = 0 To nDum - 2
                Try
                    Dim ipPntElev1 As PointElev = lPoints.Item(i)
                    Dim ipPntElev2 As PointElev = lPoints.Item(i + 1)

                    ' The input PointElev objects themselves go into the result, not copies, so
                    ' both lists share them.
                    lPointsNew.Add(ipPntElev1)
                    dStartS = ipPntElev1.S
                    dDeltaS = ipPntElev2.S - dStartS

                    Dim nSegIntervals As Integer = nIntervals
                    ' Gaps of one cell or less get no intermediate points.
                    If dDeltaS > dCellSize Then
                        dInterS = dDeltaS / nSegIntervals
                        If dInterS < dCellSize Then
                            'Interval smaller than a raster cell: use one interval per cell
                            nSegIntervals = CInt(Floor(dDeltaS / dCellSize))
                            dInterS = dDeltaS / nSegIntervals
                        End If
                        ' Floor can give 1 when the gap is just over one cell (40 / 30 gives 1),
                        ' and then no point is inserted.
                        If dInterS >= dCellSize AndAlso nSegIntervals > 1 Then
                            For iInterval As Integer = 1 To nSegIntervals - 1
                                Dim ds As Double
                                ds = dStartS + iInterval * dInterS
                                ' With asRatio False, ds is a distance along pPolyline, so S must
                                ' be measured from the polyline's start in its units.
                                pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, ds, False, ipPnt)

                                Dim ipPntElev As PointElev = New PointElev
                                ipPntElev.S = ds
                                ipPntElev.X = ipPnt.X
                                ipPntElev.Y = ipPnt.Y
                                If bHasZ Then ipPntElev.Z = ipPnt.Z
                                ipPntElev.IsUserPoint = False

                                lPointsNew.Add(ipPntElev)

                            Next iInterval
                        End If
                    End If
                    If i = nDum - 2 Then
                        lPointsNew.Add(ipPntElev2)
                    End If
                Catch ex As Exception
                    write2Log("InsertPoints:" & ex.ToString, False, -1, True)
                End Try
            Next i
        Catch ex As Exception
            write2Log("InsertPoints:" & ex.ToString, False, -1, True)
        End Try
        Return lPointsNew
    End Function

    ''' <summary>
    ''' getHucControlPoints returns the unique HUC8 codes for the HUCnumber of an input feature class and, 
    ''' if requested, also returns the intersect points of an input polyline with this featureclass 
    ''' as a list of PointCollections in lstOfPoints.
    ''' </summary>
    ''' <param name="pPolyline">Polyline to intersect</param>
    ''' <param name="fcHucPoly">HUC polygon feature class</param>
    ''' <param name="intFieldIndex">Index of the HUC code field</param>
    ''' <param name="lstOfPoints">Receives the intersect point collections</param>
    ''' <param name="bGetIntersectPoints">Whether to compute the intersect points</param>
    ''' <returns>Comma separated unique HUC codes</returns>
    Public Shared Function GetHUCControlPoints(ByVal pPolyline As ESRI.ArcGIS.Geometry.Polyline, _
           ByVal fcHucPoly As IFeatureClass, ByVal intFieldIndex As Integer, _
           ByRef lstOfPoints As List(Of ESRI.ArcGIS.Geometry.IPointCollection), _
           Optional ByVal bGetIntersectPoints As Boolean = True) As String

        Dim ticksStart As Long = DateTime.Now.Ticks

        Dim SpatialFilter As ISpatialFilter = Nothing
        Dim hashHucCodes As Hashtable

        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pFeat As IFeature
        Dim pPntIn As IPoint
        Dim pPntCollIn As IPointCollection
        Dim pPntCollOut As IPointCollection

        Dim ipIntersectPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pPline As ESRI.ArcGIS.Geometry.IPolyline
        Dim pPCollLine As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pTopO2 As ESRI.ArcGIS.Geometry.ITopologicalOperator2

        Dim HucCodes As String = ""
        Dim strHucCodes As String = ""
        Try

            If bGetIntersectPoints Then
                ' The list is created only when points are requested, and an existing list is
                ' appended to, not cleared.
                If lstOfPoints Is Nothing Then lstOfPoints = New List(Of ESRI.ArcGIS.Geometry.IPointCollection)
            End If
            hashHucCodes = New Hashtable
            pPline = New ESRI.ArcGIS.Geometry.Polyline
            pPCollLine = pPline
            pPntCollIn = pPolyline
            Dim i As Integer
            Dim nPnt As Integer = pPntCollIn.PointCount
            For i = 0 To nPnt - 1
                ipIntersectPoint = New ESRI.ArcGIS.Geometry.Point
                pPntIn = pPntCollIn.Point(i)
                ipIntersectPoint.X = pPntIn.X
                ipIntersectPoint.Y = pPntIn.Y
            Next i

            SpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            SpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            SpatialFilter.GeometryField = fcHucPoly.ShapeFieldName
            SpatialFilter.Geometry = pPolyline

            pFeatCur = fcHucPoly.Search(SpatialFilter, False)

            pFeat = pFeatCur.NextFeature
            While pFeat IsNot Nothing
                Try

                    HucCodes = "" & pFeat.Value(intFieldIndex)
                    ' The hashtable keeps each code once, so codes appear in first-seen order. For
                    ' example, features with codes A, B, A give "A,B".
                    If strHucCodes = "" Then
                        strHucCodes = HucCodes
                        HashtableAddValue(hashHucCodes, HucCodes, HucCodes, False)
                    ElseIf HashtableGetString(hashHucCodes, HucCodes, "") = "" Then
                        strHucCodes = strHucCodes & "," & HucCodes
                        HashtableAddValue(hashHucCodes, HucCodes, HucCodes, False)
                    End If

                    If bGetIntersectPoints Then
                        pTopO2 = pFeat.Shape
                        ' One entry is added per intersecting feature, even when its code repeats,
                        ' so lstOfPoints follows the features, not the unique codes.
                        pPntCollOut = pTopO2.Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension)
                        lstOfPoints.Add(pPntCollOut)
                    End If
                Catch exInLoop As Exception
                    ' Continue with the next polygon.
                    write2Log("GetHucControPoints:" & exInLoop.ToString, False, -1, True)
                End Try
                pFeat = pFeatCur.NextFeature
            End While

        Catch ex As Exception
            HucCodes = ""
            write2Log("getHucIndex: " & ex.ToString, True, ticksStart, True)
        Finally
            ' The filter and cursor are released explicitly rather than left to garbage
            ' collection.
            If (SpatialFilter IsNot Nothing) Then
                Marshal.ReleaseComObject(SpatialFilter)
                SpatialFilter = Nothing
            End If
            If (pFeatCur IsNot Nothing) Then
                Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            If (WebDebug And 1) = 1 Then
                write2Log("getHucControlPoints: ", False, ticksStart, True)
            End If
        End Try

        ' After an error, the codes collected before it are still returned.
        Return strHucCodes

    End Function

End Class

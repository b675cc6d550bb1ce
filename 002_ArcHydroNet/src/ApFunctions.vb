' Shared helpers for an ArcGIS hydro extension: filling WinForms combo boxes from table values,
' copying geodatabase domains, deleting files, folders and datasets, reshaping multipart polygons,
' extracting rasters by polygon, unit names and Z-factors, deleting named map graphics, snapping
' points to raster cells, and three routines that write to feature classes inside edit sessions.
' getPolygons feeds extractByPolygon, and populateCombo passes its display text on to cboSetText.
' Most routines catch their own exceptions and then log through write2Log or return False, Nothing
' or a message string instead of throwing. Create3DSlope, ComputeHydroRiver and
' PopulateHydroIDGridID all drive the shared ApConfig.Editor, and the first two save in batches by
' stopping and restarting the edit session.
Option Strict Off
Option Explicit On

Imports AHMapExporter.ApConfigBasic
Imports ApFramework9
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Imports ApUniqueIDMgrExt
Imports System.IO

Public Class ApFunctions
    Public Shared s As String

    ''' <summary>
    ''' Reads valueField from every row the filter returns (every row of the table when pQF is
    ''' Nothing) and appends each value's text to the combo list, in cursor order rather than
    ''' sorted. It can also record name-to-OID pairs in htName2OID for the caller. When dispText is
    ''' non-empty it is handed to cboSetText together with bAdd, after the list is filled, so the
    ''' selection can match the new items. Failures are only logged, and the Integer result is never
    ''' assigned, so callers always get 0.
    ''' </summary>
    Public Shared Function populateCombo( _
                ByRef cbobox As System.Windows.Forms.ComboBox, _
                ByVal pTable As ITable, _
                ByVal valueField As String, _
                Optional ByVal pQF As IQueryFilter = Nothing, _
                Optional ByVal dispText As String = "", _
                Optional ByVal bAdd As Boolean = False, _
                Optional ByVal bReset As Boolean = True, _
                Optional ByRef htName2OID As System.Collections.Hashtable = Nothing) As Integer

        '********************************************************************
        'Fill a Combo Box list with attributes from a given field.
        '********************************************************************
        Dim pCursor As ICursor, pRow As IRow, iIndex As Integer, iField As Integer
        Dim sName As String

        Try
            'Use a search cursor to loop through the non-null codes note that sort order is irrelevant
            pCursor = pTable.Search(pQF, False)
            pRow = pCursor.NextRow
            iField = pCursor.Fields.FindField(valueField)

            ' With bReset False the new values are appended to whatever the list already holds, so
            ' repeated calls can merge several tables into one list.
            If bReset Then cbobox.Items.Clear()
            ' Concatenating the field value onto an empty string turns a null (DBNull) value into
            ' an empty entry instead of an error, so rows with null values still add a blank item.
            Do Until pRow Is Nothing
                'Add the value to the combo box list note that duplicates are ignored in a dropdown list combobox
                'With a dropdown combo box it sets the displayed text to "" if the value entered is not in the list
                sName = "" & (pRow.Value(iField))

                ' Hashtable.Add throws on a duplicate key. The catch logs it and carries on, so
                ' for a repeated name the first row's OID is the one kept, while the name itself
                ' is still added to the list again below.
                If Not htName2OID Is Nothing Then
                    Try
                        htName2OID.Add(sName, pRow.OID)
                    Catch ex As Exception
                        write2Log("apFunctions.populateCombo," & ex.ToString & ", oid=" & pRow.OID & ", " & valueField & "=" & sName)
                    End Try
                End If
                ' Items.Add does not check for duplicates, so a value that occurs in several rows
                ' appears once per row.
                iIndex = cbobox.Items.Add(sName) 'Add() returns the index of the item added
                pRow = pCursor.NextRow
            Loop

            'Set the initial displayed text to the input disp_text value if one has been given
            If dispText <> "" Then Call cboSetText(cbobox, dispText, bAdd:=bAdd)
        Catch ex As Exception
            ' An error anywhere in the fill ends the loop early. Items added before the failure
            ' stay in the list, and dispText is not applied.
            write2Log("ApConfig.populateCombo, " & ex.ToString, True)
        End Try
    End Function

    ''' <summary>
    ''' Searches the list for aText and selects the first matching item. If there is no match, it
    ''' adds and selects aText when bAdd is set, and otherwise falls back to the first item. Both
    ''' sides are upper-cased unless bCaseSensitive is set, and both are trimmed only when
    ''' bTrimSpaces is set. Example with the default flags: 'main' matches the item 'Main', but '
    ''' Main' with a leading space does not, because trimming is off. Like populateCombo, it never
    ''' assigns its Integer result.
    ''' </summary>
    Public Shared Function cboSetText(ByRef cbobox As System.Windows.Forms.ComboBox, _
                                    ByVal aText As String, _
                                    Optional ByVal bCaseSensitive As Boolean = False, _
                                    Optional ByVal bAdd As Boolean = False, _
                                    Optional ByVal bTrimSpaces As Boolean = False) As Integer

        'Purpose: Highlights the item that matches the specified text in a Combo Box list. If no match
        '         is found it displays the specified text in the text portion of the combo box
        Dim iIndex As Integer, sName As String, bFound As Boolean

        Try
            bFound = False

            ' Upper-casing changes aText itself. So when bAdd adds a new item below in
            ' case-insensitive mode, the entry added is the upper-case form: 'Main' is added as
            ' 'MAIN'.
            If bCaseSensitive = False Then aText = UCase(aText)
            If bTrimSpaces = True Then aText = Trim(aText)

            ' Blank or all-space text skips the search and goes straight to the not-found branch.
            ' With bAdd set, that text is then added as an item just as it is.
            If Len(Trim$(aText)) > 0 Then
                For iIndex = 0 To cbobox.Items.Count - 1
                    sName = CStr(cbobox.Items.Item(iIndex))
                    If bTrimSpaces = True Then sName = Trim(sName)
                    If bCaseSensitive = False Then sName = UCase(sName)

                    If sName = aText Then
                        cbobox.SelectedIndex = iIndex
                        bFound = True
                        Exit For
                    End If
                Next
            End If

            ' Not found and bAdd False: an empty list is left as it is, and otherwise the first
            ' item becomes the selection.
            If Not bFound Then
                If bAdd Then
                    iIndex = cbobox.Items.Add(aText)
                    cbobox.SelectedIndex = iIndex
                Else
                    If cbobox.Items.Count > 0 Then
                        cbobox.SelectedIndex = 0
                    End If
                End If
            End If
        Catch ex As Exception
            write2Log("cboSetText: " & ex.ToString, True)
        End Try
    End Function

    ''' <summary>
    ''' Walks every domain of the source workspace and adds a clone of each one to the destination,
    ''' unless the destination already has a domain with that name; such an existing domain is left
    ''' untouched, not updated. Both workspaces must support IWorkspaceDomains, because the implicit
    ''' cast allowed by Option Strict Off throws otherwise and lands in the catch. The function
    ''' returns False on the first failure, and domains added before that failure stay in the
    ''' destination.
    ''' </summary>
    Public Shared Function CopyAllDomains(ByVal fromWorkspace As IWorkspace, ByVal toWorkSpace As IWorkspace) As Boolean
        Try
            Dim pWorkspaceDomainsFrom As IWorkspaceDomains = fromWorkspace
            Dim pWorkspaceDomainsTo As IWorkspaceDomains = toWorkSpace
            Dim pEnumDomain As IEnumDomain = pWorkspaceDomainsFrom.Domains
            ' If the source gives no enumerator, nothing is copied and the result is still True.
            If Not pEnumDomain Is Nothing Then
                Dim pDomain As IDomain = pEnumDomain.Next
                While Not pDomain Is Nothing
                    Dim pCloneDomain As IClone = pDomain
                    ' The clone is what gets added, so the source's own domain object is never
                    ' handed to the destination. The enumerator keeps its own position, so
                    ' reassigning pDomain does not disturb the walk.
                    pDomain = pCloneDomain.Clone
                    'Add the domain into the destination workspace
                    If (pWorkspaceDomainsTo.DomainByName(pDomain.Name) Is Nothing) Then pWorkspaceDomainsTo.AddDomain(pDomain)
                    pDomain = pEnumDomain.Next
                End While
            End If
            Return True
        Catch ex As Exception
            write2Log("ApFunctions.CopyAllDomains, " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the folder together with everything inside it (recursive delete). Any failure, such
    ''' as a missing folder, a locked file or a bad path, is reported only as False, with no log
    ''' entry.
    ''' </summary>
    Public Shared Function DeleteFolder(ByVal pathName As String) As Boolean
        Try
            Dim D As DirectoryInfo = New DirectoryInfo(pathName)
            D.Delete(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The FileInfo is built outside the Try, so a malformed path argument throws to the caller
    ''' instead of returning False. FileInfo.Delete does not throw when the file does not exist, so
    ''' a missing file still returns True; False means the delete itself failed, for example on a
    ''' locked or read-only file.
    ''' </summary>
    Public Shared Function DeleteFile(ByVal fileNameFull As String) As Boolean
        Dim fileInfo As FileInfo = New FileInfo(fileNameFull)
        Try
            fileInfo.Delete()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns any exception from IDataset.Delete, including one caused by a Nothing argument, into
    ''' False. Nothing is logged, so the caller gets no reason for the failure.
    ''' </summary>
    Public Shared Function DeleteDataset(ByVal dataset As IDataset) As Boolean
        Try
            dataset.Delete()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works on a clone of pPoly. It compares the first vertex with the last one and, while they do
    ''' not meet, drops vertices from the end one at a time until the new last vertex meets the
    ''' first point, or lies within dSearchTol of it when the tolerance is positive. If the two ends
    ''' already meet, the clone is returned unchanged. On any exception, or once too many vertices
    ''' have been dropped, the original pPoly is returned instead.
    ''' </summary>
    Public Shared Function removePoints(ByVal pPoly As IPolygon, _
            Optional ByVal nMaxPoints As Integer = 400, _
            Optional ByVal dSearchTol As Double = 0) As IPolygon
        ' loop through points until there are no points coincident
        Dim lTick As Long = DateTime.Now.Ticks
        removePoints = Nothing
        Try
            Dim nPoint As Integer
            Dim pPointCol As IPointCollection
            Dim pPolyArea As IArea
            Dim pTopoOp As ITopologicalOperator
            Dim pCloneGeom As IClone
            Dim pPolygon As IPolygon
            pPolyArea = pPoly
            pCloneGeom = pPoly
            pPolygon = pCloneGeom.Clone
            pPointCol = pPolygon
            Dim pFromPoint, pToPoint, pSnapPoint As IPoint
            pFromPoint = pPointCol.Point(0)
            pToPoint = pPointCol.Point(pPointCol.PointCount - 1)
            ' With no tolerance, the intersect test is made against the bare first point, so only
            ' an end vertex that exactly coincides with it counts as a match.
            pTopoOp = pFromPoint
            ' potentially buffered from point
            Dim pGeom As IGeometry
            ' A positive tolerance replaces the test geometry with a circle of radius dSearchTol
            ' around the first point. Example: tolerance 2, first vertex at (0,0), last vertices
            ' (1,1) then (9,0): (9,0) is dropped, and (1,1), about 1.41 away from the first point,
            ' stops the loop.
            If dSearchTol > 0 Then
                pTopoOp = pFromPoint
                pGeom = pTopoOp.Buffer(dSearchTol)
                pTopoOp = pGeom
            End If
            pSnapPoint = pTopoOp.Intersect(pToPoint, esriGeometryDimension.esriGeometry0Dimension)
            If pSnapPoint.IsEmpty Then
                nPoint = 0
                While pSnapPoint.IsEmpty
                    ' nPoint counts the removals. The limit check runs after the intersect test in
                    ' the same pass, so the pass that pushes the count past nMaxPoints returns
                    ' pPoly even if that removal produced a match. With the default of 400, the
                    ' 401st removal always ends in the original polygon.
                    nPoint = nPoint + 1
                    pPointCol.RemovePoints(pPointCol.PointCount - 1, 1)
                    pToPoint = pPointCol.Point(pPointCol.PointCount - 1)
                    pSnapPoint = pTopoOp.Intersect(pToPoint, esriGeometryDimension.esriGeometry0Dimension)
                    ' Going past nMaxPoints writes a log line and returns the input unchanged.
                    If nPoint > nMaxPoints Then
                        write2Log("removePoints: limitation of " & nMaxPoints & " point reached.", True, lTick)
                        Return pPoly
                    End If
                End While
            End If
            Return pPolygon
        Catch ex As Exception
            ' On failure the input itself is returned, so the result is Nothing only when pPoly
            ' was Nothing.
            removePoints = pPoly
            write2Log("removePoints: " & ex.ToString)

        Finally
            ' Errors while checking the debug flag or writing the log are swallowed here, because
            ' an exception escaping a Finally block would replace the value being returned.
            Try
                If ApConfig.apProgMgr.iProgDebug Then
                    write2Log("removePoints finished.")
                End If
            Catch ex As Exception

            End Try
        End Try

    End Function
    ''' <summary>
    ''' Keeps only the longest ring or rings of a multi-ring polygon and removes every other ring.
    ''' It edits the passed geometry directly, without a clone, and returns that same object. A
    ''' single-ring polygon comes back unchanged. Exceptions are swallowed, and whatever pPoly holds
    ''' is returned, which is Nothing when the input could not be cast to a polygon.
    ''' </summary>
    Public Shared Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        ' get rid of stray bits
        Dim pPoly As IPolygon
        Dim pGeoColl As IGeometryCollection
        Try
            pPoly = pGeom
            pGeoColl = pPoly
            If pGeoColl.GeometryCount > 1 Then
                Dim pRing, pRing2 As IRing
                Dim nPoly As Integer
                ' Lengths are held in Long variables, so each ring length is rounded to a whole
                ' number when stored. The removal pass compares these rounded values, so every
                ' ring whose rounded length equals the longest one survives. Example: rings of
                ' 10.4, 10.2 and 9.6 all round to 10, and all three stay.
                Dim lLenRing, lLenRing2 As Long
                For nPoly = 0 To pGeoColl.GeometryCount - 1
                    pRing2 = pGeoColl.Geometry(nPoly)
                    If nPoly = 0 Then
                        pRing = pRing2
                        lLenRing = pRing2.Length
                    Else
                        If pRing2.Length > lLenRing Then
                            pRing = pRing2
                            lLenRing = pRing2.Length
                        End If
                    End If
                Next nPoly
                ' Removal runs from the last index down, so removing a ring never shifts the
                ' indexes of rings still to be visited.
                For nPoly = pGeoColl.GeometryCount - 1 To 0 Step -1
                    pRing2 = pGeoColl.Geometry(nPoly)
                    lLenRing2 = pRing2.Length
                    If lLenRing2 <> lLenRing Then
                        pGeoColl.RemoveGeometries(nPoly, 1)
                    End If
                Next nPoly
            End If
        Catch ex As Exception
        End Try
        polygonCleanUp = pPoly
    End Function

    ''' <summary>
    ''' Splits a polygon into one single-ring polygon per ring, each built by copying that ring's
    ''' vertices into a new Polygon. They are returned in a Collection keyed by the ring's index as
    ''' text. The longest ring comes first, and its key is also written to indexOfMaxPoly; the other
    ''' rings follow in descending index order. Example: rings 0, 1 and 2 with lengths 50, 120 and
    ''' 30 give keys "1", "2", "0" in that order, with indexOfMaxPoly = "1". A single-ring input
    ''' yields a one-item collection holding the input polygon itself.
    ''' </summary>
    Public Shared Function getPolygons(ByVal pPolygon As IPolygon, ByRef indexOfMaxPoly As String) As Collection
        ' get polygons in collection
        Dim lTick As Long = DateTime.Now.Ticks
        getPolygons = New Collection
        Try
            Dim pGeoColl As IGeometryCollection
            pGeoColl = pPolygon
            If pGeoColl.GeometryCount > 1 Then
                Dim pRing, pRing0, pRing2 As IRing
                Dim nPoly, nPoint, indexOfMaxRing As Integer
                ' As in polygonCleanUp, lengths are rounded into Longs. If several rings tie after
                ' rounding, the backwards search below picks the one with the highest index as the
                ' first entry.
                Dim lLenRing, lLenRing2 As Long
                Dim pPointColl, pPointColl2 As IPointCollection
                Dim pPoint As IPoint
                Dim pPolygonOut As IPolygon
                Dim nPointCount As Integer
                ' get biggest polygon and put first, get rid of points
                For nPoly = 0 To pGeoColl.GeometryCount - 1
                    pRing2 = pGeoColl.Geometry(nPoly)
                    If nPoly = 0 Then
                        pRing0 = pRing2
                        lLenRing = pRing2.Length
                    Else
                        If pRing2.Length > lLenRing Then
                            pRing0 = pRing2
                            lLenRing = pRing2.Length
                        End If
                    End If
                Next nPoly
                ' make biggest ring first
                For nPoly = pGeoColl.GeometryCount - 1 To 0 Step -1
                    pRing2 = pGeoColl.Geometry(nPoly)
                    lLenRing2 = pRing2.Length
                    If lLenRing2 = lLenRing Then
                        pRing = pRing2
                        indexOfMaxRing = nPoly
                        pPolygonOut = New Polygon
                        pPointColl = pPolygonOut
                        pPointColl2 = pRing
                        nPointCount = pPointColl2.PointCount
                        ' Vertices are copied in their original order, so each new polygon keeps
                        ' its ring's orientation. A ring stored counterclockwise, as interior
                        ' rings are in ArcObjects, gives a polygon whose IArea.Area is negative,
                        ' and extractByPolygon tests exactly that sign.
                        For nPoint = 0 To nPointCount - 1
                            pPoint = pPointColl2.Point(nPoint)
                            pPointColl.AddPoint(pPoint)
                        Next nPoint
                        getPolygons.Add(pPolygonOut, CStr(indexOfMaxRing))

                        indexOfMaxPoly = CStr(indexOfMaxRing)

                        ' remove other polys
                        Exit For
                    End If
                Next nPoly
                ' The second pass adds every other ring and skips the one already placed first.
                ' Each key is the ring's own index, so a piece can be traced back to its ring.
                For nPoly = pGeoColl.GeometryCount - 1 To 0 Step -1
                    pRing2 = pGeoColl.Geometry(nPoly)
                    If nPoly <> indexOfMaxRing Then
                        ' create polygon
                        pPolygonOut = New Polygon
                        pPointColl = pPolygonOut
                        pPointColl2 = pRing2
                        nPointCount = pPointColl2.PointCount
                        For nPoint = 0 To nPointCount - 1
                            pPoint = pPointColl2.Point(nPoint)
                            pPointColl.AddPoint(pPoint)
                        Next nPoint
                        getPolygons.Add(pPolygonOut, CStr(nPoly))
                    End If
                Next nPoly
            Else
                ' insert standard polygon
                getPolygons = New Collection
                getPolygons.Add(pPolygon, CStr(0))
                indexOfMaxPoly = CStr(0)
            End If
        Catch ex As Exception
            ' On failure the partly filled collection is thrown away and replaced by the whole
            ' input polygon, so callers always get at least one item.
            getPolygons = New Collection
            getPolygons.Add(pPolygon, CStr(0))
            indexOfMaxPoly = CStr(0)
            write2Log("ApFunctions.getPolygons: " & ex.ToString, True, lTick)
        End Try

    End Function

    ''' <summary>
    ''' Extracts the raster cells that lie inside a polygon. A single-ring polygon takes one
    ''' RasterExtractionOp.Polygon call. For several rings it works piece by piece over the
    ''' getPolygons output. Positive-area pieces are extracted and merged through IsNull/Con, so
    ''' cells that already have a value keep it; afterwards each negative-area piece is cut out as
    ''' NoData. On failure the error is logged, and whatever has been merged so far, possibly
    ''' Nothing, is returned. The raster operator objects are released in the Finally.
    ''' </summary>
    Public Shared Function extractByPolygon(ByVal pRaster As IGeoDataset, ByVal pPolygon As IPolygon, _
        Optional ByVal nBufferDist As Integer = 6) As IGeoDataset
        'extract multipart raster into rasters and mosaic key is that the smallest gets entered last

        Dim nPoly As Integer
        Dim sMaxIndex As String

        Dim lTick As Long = DateTime.Now.Ticks
        Dim bHaveNull As Boolean = False
        Dim pPolygons As Collection
        Dim dMeanCellSize As Double = 0
        Dim dCellSize As Double
        Dim pGeoData, pGeodataTemp As IRaster
        Dim pRasterExtractionOp As IExtractionOp
        Dim pRasterMathOps As ILogicalOp
        Dim pRasterConditionalOp As IConditionalOp
        Try
            pPolygons = getPolygons(pPolygon, sMaxIndex)
            pRasterExtractionOp = New RasterExtractionOp
            If pPolygons.Count = 1 Then
                ' The whole input polygon is used here rather than the collection item. For a
                ' single-ring input, getPolygons stored that same polygon object.
                pGeoData = pRasterExtractionOp.Polygon(pRaster, pPolygon, True)
            Else

                pRasterMathOps = New RasterMathOps
                pRasterConditionalOp = New RasterConditionalOp


                'determine cell size
                If nBufferDist < 0 Then nBufferDist = 5
                Dim pRasterProps As IRasterProps = pRaster
                'get cell size
                dCellSize = pRasterProps.MeanCellSize.X

                ' get rivers in entirety
                Dim pPolygonTemp As IPolygon
                Dim pAreaTemp As IArea
                nPoly = 0
                ' Buffer distance: twice the sum of the square-root side lengths of every
                ' positive-area piece except the first one (the longest ring), raised to at least
                ' nBufferDist cells. Example: cell size 30, nBufferDist 6, other pieces of area
                ' 400 and 900: 2 × (20 + 30) = 100, which is below 6 × 30 = 180, so 180 is used.
                For Each pPolygonTemp In pPolygons
                    If nPoly <> 0 Then
                        pAreaTemp = pPolygonTemp
                        If pAreaTemp.Area > 0 Then
                            dMeanCellSize = dMeanCellSize + pAreaTemp.Area ^ 0.5 ' get length of a side of a square of the same area
                        End If
                    End If
                    nPoly = nPoly + 1
                Next pPolygonTemp
                dMeanCellSize = dMeanCellSize * 2
                If dMeanCellSize < nBufferDist * dCellSize Then dMeanCellSize = nBufferDist * dCellSize
                nPoly = 0

                ' pGeoData is still Nothing only for the first piece with positive area. That
                ' piece seeds the result, and later pieces only fill the gaps it leaves.
                For Each pPolygonTemp In pPolygons
                    nPoly = nPoly + 1
                    pAreaTemp = pPolygonTemp
                    If pAreaTemp.Area > 0 Then
                        pGeodataTemp = pRasterExtractionOp.Polygon(pRaster, pPolygonTemp, True)
                        If pGeoData Is Nothing Then
                            ' Seeding step: the piece is also buffered by the distance above and
                            ' extracted. A two-argument Con returns the second input where the
                            ' condition holds and NoData elsewhere. So the first Con keeps buffer
                            ' values only where the piece's own extraction is NoData, and the
                            ' second takes buffer values wherever that intermediate raster is
                            ' NoData.
                            Dim pTopoOp As ITopologicalOperator
                            pTopoOp = pPolygonTemp
                            Dim pBufferPolygon As IPolygon
                            pBufferPolygon = pTopoOp.Buffer(dMeanCellSize)
                            Dim pRasterTemp As IRaster
                            pRasterTemp = pRasterExtractionOp.Polygon(pRaster, pBufferPolygon, True)
                            pGeodataTemp = pRasterConditionalOp.Con(pRasterMathOps.IsNull(pGeodataTemp), pRasterTemp)
                            pGeoData = pRasterConditionalOp.Con(pRasterMathOps.IsNull(pGeodataTemp), pRasterTemp)
                        Else
                            ' Later pieces fill only cells that are still NoData. Where pieces
                            ' overlap, the value already present wins, so earlier pieces take
                            ' precedence over later ones.
                            pGeoData = pRasterConditionalOp.Con(pRasterMathOps.IsNull(pGeoData), pGeodataTemp, pGeoData)
                        End If
                    Else
                        ' Zero- and negative-area pieces are skipped in this pass and flagged for
                        ' the hole pass below. Zero-area pieces are not touched again, since that
                        ' pass tests only for Area < 0.
                        bHaveNull = True
                    End If
                Next pPolygonTemp
                If bHaveNull Then
                    For Each pPolygonTemp In pPolygons
                        pAreaTemp = pPolygonTemp
                        ' Each negative-area piece is extracted, and the two-argument Con keeps
                        ' pGeoData only where that extraction is NoData. Cells inside the piece
                        ' therefore become NoData in the result.
                        If pAreaTemp.Area < 0 Then
                            pGeodataTemp = pRasterExtractionOp.Polygon(pRaster, pPolygonTemp, True)
                            pGeoData = pRasterConditionalOp.Con(pRasterMathOps.IsNull(pGeodataTemp), pGeoData)
                        End If
                    Next pPolygonTemp
                End If
            End If
        Catch ex As Exception
            write2Log("ApFunction.extractByPolygon, i=" & nPoly & ", " & ex.ToString, True, lTick)
        Finally
            ' The operators are COM objects. Releasing them here frees their references whether or
            ' not the extraction succeeded.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterExtractionOp)
            pRasterExtractionOp = Nothing
            'Release extra references
            If Not pRasterMathOps Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterMathOps)
            End If
            If Not pRasterConditionalOp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterConditionalOp)
            End If


        End Try
        Try
            ' Debug timing log, written after the Finally. Its own catch keeps a logging problem
            ' from blocking the return.
            If ApConfig.apProgMgr.iProgDebug Then
                write2Log("ApFunctions.extractByPolygon. finished: ", True, lTick)
            End If
        Catch ex As Exception

        End Try
        Return pGeoData
    End Function

    ''' <summary>
    ''' Removes, in place, every ring of a multi-ring polygon whose copy as a separate polygon has a
    ''' negative area, and returns how many rings were removed. Each ring is copied vertex by vertex
    ''' into a temporary polygon only so that IArea.Area can be read, so a counterclockwise
    ''' (interior) ring counts as negative. The caller's geometry object is edited directly, and the
    ''' reference itself is never replaced. Single-ring input returns 0; on an exception, the count
    ''' reached so far is logged and returned.
    ''' </summary>
    Public Shared Function PolygonCleanUpInternal( _
                    ByRef pPolygon As IGeometry) As Integer
        Dim pGeoColl As IGeometryCollection
        Dim pRing As IRing
        Dim nRing As Integer
        Dim nPoint As Integer
        Dim pPolySmall As IPolygon

        Dim pArea As IArea
        Dim pPointColl, pPointColl2 As IPointCollection
        Dim pPoint As IPoint
        Dim lTick As Long = DateTime.Now.Ticks
        Dim nPointCount As Integer

        Dim nPolyCleaned As Integer = 0
        Try
            pGeoColl = pPolygon
            If pGeoColl.GeometryCount > 1 Then
                ' Backward loop, so RemoveGeometries never shifts the rings that are still to be
                ' checked.
                For nRing = pGeoColl.GeometryCount - 1 To 0 Step -1
                    pRing = pGeoColl.Geometry(nRing)

                    ' add ring to small polygon
                    pPolySmall = New Polygon
                    pPointColl = pPolySmall
                    pPointColl2 = pRing
                    nPointCount = pPointColl2.PointCount
                    For nPoint = 0 To nPointCount - 1
                        pPoint = pPointColl2.Point(nPoint)
                        pPointColl.AddPoint(pPoint)
                    Next nPoint
                    pArea = pPolySmall
                    If pArea.Area < 0 Then
                        pGeoColl.RemoveGeometries(nRing, 1)
                        nPolyCleaned += 1
                    End If
                Next nRing
            End If
        Catch ex As Exception
            write2Log("PolygonCleaned: " & ex.ToString & ",  nPolyCleaned=" & nPolyCleaned, True, lTick)
        End Try

        Try
            ' Unlike the other helpers, this completion line is logged on every call, not only
            ' when debug logging is on.
            write2Log("ApFunctions.PolygonCleanUpInternal. finished: nPolyCleaned=" & nPolyCleaned, True, lTick)
        Catch ex As Exception

        End Try
        Return nPolyCleaned
    End Function
    ''' <summary>
    ''' Get Z-Factor to convert XY units to Z units of geodatset 
    ''' </summary>
    ''' <param name="pDataset">IGeoDataset OF IDataset</param>
    ''' <param name="zFactor">Return value, =xy-unit/(z-unit)</param>
    ''' <returns>True is succeed, otherwise false</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDatasetZFactor(ByVal pDataset As IGeoDataset, ByRef zFactor As Double, Optional ByVal sZUnitMsg As String = "") As Boolean
        '*****************************************************************************************************************
        'Purpose: Adjust the z - value according to the unit and z - unit.
        '   I did not use "ApUitils.GetDatasetXYUnit" because we need the oroginal zunit data.
        '*****************************************************************************************************************
        Dim lTick As Long = DateTime.Now.Ticks
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
        ' zFactor is the Z unit's conversion factor divided by the absolute XY scale: meters per
        ' unit for a projected system, or the angular unit's conversion factor for a geographic
        ' one. Example: XY in feet (0.3048 m per unit) and Z in meters (1.0) gives 1 / 0.3048 ≈
        ' 3.28. With an unknown system or no XY unit, the scale stays -1, and Math.Abs turns it
        ' into 1. A missing dataset, spatial reference or Z unit leaves zFactor at 1.
        Try
            GetDatasetZFactor = True

            zFactor = 1
            sZUnitMsg = ""

            If Not (pDataset Is Nothing) Then
                pSpatialRef = pDataset.SpatialReference
                Dim pLinearUnit As ESRI.ArcGIS.Geometry.ILinearUnit
                Dim pAngularUnit As ESRI.ArcGIS.Geometry.IAngularUnit
                Dim gcs As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem
                Dim pcs As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
                Dim XYsf As Double = -1

                ' Select Case True runs the first Case whose TypeOf test holds. A spatial
                ' reference that matches none of them keeps XYsf at -1.
                Select Case True
                    Case TypeOf pSpatialRef Is IProjectedCoordinateSystem Or _
                            TypeOf pSpatialRef Is IProjectedCoordinateSystem2 Or _
                            TypeOf pSpatialRef Is IProjectedCoordinateSystem3
                        pcs = pSpatialRef
                        pLinearUnit = pcs.CoordinateUnit 'Or -1 if not given
                        If pLinearUnit Is Nothing Then
                        Else
                            XYsf = pLinearUnit.MetersPerUnit
                        End If

                    Case TypeOf (pSpatialRef) Is IGeographicCoordinateSystem Or _
                         TypeOf (pSpatialRef) Is IGeographicCoordinateSystem2
                        gcs = pSpatialRef
                        pAngularUnit = gcs.CoordinateUnit
                        If pAngularUnit Is Nothing Then
                        Else
                            XYsf = pAngularUnit.ConversionFactor
                        End If
                    Case TypeOf (pSpatialRef) Is IUnknownCoordinateSystem
                        XYsf = -1
                End Select

                Dim pLinearUnitZ As ILinearUnit
                If Not pSpatialRef Is Nothing Then
                    pLinearUnitZ = pSpatialRef.ZCoordinateUnit
                    If pLinearUnitZ Is Nothing Then
                        'use xy coordinate for z
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        ' SR.ZFactor is not working
                        zFactor = pLinearUnitZ.ConversionFactor / Math.Abs(XYsf)
                    End If
                End If

            End If
            ' On any exception the result is False and zFactor is still 1, because the only change
            ' to zFactor is the last risky step inside the Try.
            GetDatasetZFactor = True
        Catch ex As Exception
            GetDatasetZFactor = False
        Finally
            Try
                If ApConfig.apProgMgr.iProgDebug And -1 Then
                    write2Log("ApFunctions.GetDatasetZFactor: ", True, lTick)
                End If
            Catch ex As Exception
            End Try
            pSpatialRef = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps iBase, clamped to the range 0 to 51, to a pure red, green or blue from
    ''' pUtils.GetRGBColor. The intensity is 255 − 5 × iBase, and iBase Mod 3 picks the channel: 0
    ''' is red, 1 is green, 2 is blue. Example: iBase 4 gives green 235, while iBase 60 is clamped
    ''' to 51, giving red 0, which is black.
    ''' </summary>
    Public Shared Function getAColor(ByVal pUtils As ApUtilsGen, ByVal iBase As Integer) As RgbColor
        If iBase > 51 Then iBase = 51
        If iBase < 0 Then iBase = 0
        Dim iMaxColor As Integer = 255 - 5 * iBase
        Dim pColor As IRgbColor = Nothing
        Select Case iBase Mod 3
            Case 0
                pColor = pUtils.GetRGBColor(iMaxColor, 0, 0)
            Case 1
                pColor = pUtils.GetRGBColor(0, iMaxColor, 0)
            Case 2
                pColor = pUtils.GetRGBColor(0, 0, iMaxColor)
        End Select
        getAColor = pColor

    End Function

    ''' <summary>
    ''' Deletes every graphic element in the map's graphics container whose name matches sName,
    ''' ignoring case, and returns how many were deleted. A Nothing map returns 0. On an exception,
    ''' the count reached so far is returned after logging. With bExact False and an empty sName,
    ''' InStr returns 1 for every non-empty name, so every element that has a name is deleted.
    ''' </summary>
    Public Shared Function removeElementsByName(ByVal pMap As IMap, ByVal sName As String, ByVal bExact As Boolean) As Integer
        removeElementsByName = 0
        Dim cnt As Integer
        Try
            Dim sTemp As String
            Dim bFind As Boolean
            Dim pActiveView As IActiveView
            Dim pElement As IElement, pElementProp As IElementProperties
            Dim pGraphicsContainer As IGraphicsContainer

            sName = UCase(sName)
            If Not pMap Is Nothing Then
                pActiveView = pMap
                pGraphicsContainer = pActiveView.GraphicsContainer      ' graphics container coords are 0,1

                pGraphicsContainer.Reset()
                pElement = pGraphicsContainer.Next
                cnt = 0
                Do Until pElement Is Nothing
                    pElementProp = pElement
                    sTemp = UCase(pElementProp.Name)

                    bFind = False
                    ' bExact requires equal names; otherwise containment is enough. Example:
                    ' 'flow', not exact, matches both 'FlowPath1' and 'OVERFLOW'.
                    If bExact Then
                        If sTemp = sName Then
                            bFind = True
                        End If
                    Else
                        If InStr(sTemp, sName) > 0 Then
                            bFind = True
                        End If
                    End If
                    If bFind Then
                        cnt = cnt + 1
                        pGraphicsContainer.DeleteElement(pElement)
                        ' Deleting an element during the walk makes Reset restart from the first
                        ' element. Elements already passed are checked again, so the container is
                        ' rescanned once for each deletion.
                        pGraphicsContainer.Reset()
                    End If
                    pElement = pGraphicsContainer.Next()

                Loop

            End If
        Catch ex As Exception
            write2Log("ApFunctions.removeElementsByName: " & ex.ToString, True)

        End Try
        removeElementsByName = cnt

    End Function
    ''' <summary>
    ''' Returns a display name for an esriUnits value, either in full or abbreviated. Any unit not
    ''' listed gives an empty string, and so does an exception. In the abbreviated form,
    ''' UnknownUnits and NauticalMiles keep their full names.
    ''' </summary>
    Public Shared Function GetMapUnitsName(ByVal intMapUnits As esriUnits, Optional ByVal bAbbreviated As Boolean = False) As String
        '*****************************************************************************************************************
        'Get the name of a unit whose value is given in intMapUnits.
        '*****************************************************************************************************************
        Dim lTick As Long = DateTime.Now.Ticks
        Dim strMapUnitsName As String = ""

        Try
            Select Case bAbbreviated

                Case False
                    Select Case intMapUnits
                        Case esriUnits.esriUnknownUnits
                            strMapUnitsName = "UnknownUnits"
                        Case esriUnits.esriInches
                            strMapUnitsName = "Inches"
                        Case esriUnits.esriPoints
                            strMapUnitsName = "Points"
                        Case esriUnits.esriFeet
                            strMapUnitsName = "Feet"
                        Case esriUnits.esriYards
                            strMapUnitsName = "Yards"
                        Case esriUnits.esriMiles
                            strMapUnitsName = "Miles"
                        Case esriUnits.esriNauticalMiles
                            strMapUnitsName = "NauticalMiles"
                        Case esriUnits.esriMillimeters
                            strMapUnitsName = "Millimeters"
                        Case esriUnits.esriCentimeters
                            strMapUnitsName = "Centimeters"
                        Case esriUnits.esriMeters
                            strMapUnitsName = "Meters"
                        Case esriUnits.esriKilometers
                            strMapUnitsName = "Kilometers"
                        Case esriUnits.esriDecimalDegrees
                            strMapUnitsName = "DecimalDegrees"
                        Case esriUnits.esriDecimeters
                            strMapUnitsName = "Decimeters"
                    End Select
                Case True
                    Select Case intMapUnits
                        Case esriUnits.esriUnknownUnits
                            strMapUnitsName = "UnknownUnits"
                        Case esriUnits.esriInches
                            strMapUnitsName = "in"
                        Case esriUnits.esriPoints
                            strMapUnitsName = "points"
                        Case esriUnits.esriFeet
                            strMapUnitsName = "ft"
                        Case esriUnits.esriYards
                            strMapUnitsName = "yd"
                        Case esriUnits.esriMiles
                            strMapUnitsName = "mi"
                        Case esriUnits.esriNauticalMiles
                            strMapUnitsName = "NauticalMiles"
                        Case esriUnits.esriMillimeters
                            strMapUnitsName = "mm"
                        Case esriUnits.esriCentimeters
                            strMapUnitsName = "cm"
                        Case esriUnits.esriMeters
                            strMapUnitsName = "m"
                        Case esriUnits.esriKilometers
                            strMapUnitsName = "km"
                        Case esriUnits.esriDecimalDegrees
                            strMapUnitsName = "dd"
                        Case esriUnits.esriDecimeters
                            strMapUnitsName = "dm"
                    End Select
            End Select


        Catch ex As Exception
            strMapUnitsName = ""
            write2Log("GetMapUnitsName: " & ex.ToString, True)
        End Try
        Return strMapUnitsName
    End Function

    ''' <summary>
    ''' Converts every cell of pGridGeo that holds data into a point feature in a new shapefile in
    ''' the system temp folder. It then scans all those points for the one nearest pInputPoint that
    ''' lies strictly closer than dSnapDistance. That point is returned with iOnRiver = 1; if no
    ''' point is in range, the input point itself is returned with iOnRiver = 0. On an exception, a
    ''' message box shows the error, the temporary class is deleted if it had been opened, the
    ''' result is Nothing and iOnRiver is left unchanged.
    ''' </summary>
    Public Shared Function SnapToGrid(ByVal pInputPoint As IPoint, ByVal pGridGeo As IGeoDataset, ByVal dSnapDistance As Double, ByRef iOnRiver As Integer) As IPoint
        Dim pConvOp As IConversionOp
        Dim pStrTable As IFeatureClass
        Dim pDs As IDataset
        Try
            pConvOp = New RasterConversionOp

            'Create the out raster analysis environment
            Dim pOutEnv As IRasterAnalysisEnvironment
            pOutEnv = pConvOp

            'Convert Stream Source to Feature Data
            Dim pWS As IWorkspace
            Dim pStrGeoDs As IGeoDataset, pStrName As String

            'Create a temp workspace to put the outputs in.
            Dim pTempdir As String = System.IO.Path.GetTempPath
            pWS = ApConfig.apProgMgr.pUtils.OpenShapeFileWorkSpace(pTempdir, 0)
            pStrName = ApConfig.apProgMgr.pUtils.GetUniqueFeatureClassName(pWS, "StrPt")
            pStrGeoDs = pConvOp.RasterDataToPointFeatureData(pGridGeo, pWS, pStrName)

            'Snap processing - should be a selected stream
            Dim pNearPoint, pTempPoint As IPoint
            pTempPoint = New Point

            Dim dDistance, dSnapDistance1 As Double
            dSnapDistance1 = dSnapDistance
            Dim pProxOp As IProximityOperator
            pProxOp = pInputPoint

            Dim pStrFeatCursor As IFeatureCursor
            Dim pNearStrFeat As IFeature
            pStrTable = pStrGeoDs
            pStrFeatCursor = pStrTable.Search(Nothing, False)
            pStrGeoDs = Nothing

            pNearStrFeat = pStrFeatCursor.NextFeature
            Dim pZeroGeom, pOutZeroGeom As IGeometry
            Dim pZeroPt As IPoint
            pZeroPt = New Point
            ' dSnapDistance1 starts at dSnapDistance and shrinks to the best distance found so
            ' far. Example with a limit of 10 and candidates at distances 12, 7 and 9: 12 is out
            ' of range, 7 becomes the best, and 9 is rejected because it is not below 7.
            Do While Not (pNearStrFeat Is Nothing)
                If pNearStrFeat.Shape.IsEmpty Then
                Else
                    pZeroGeom = pNearStrFeat.ShapeCopy
                    pTempPoint = pZeroGeom
                    pZeroPt.X = pTempPoint.X
                    pZeroPt.Y = pTempPoint.Y
                    pOutZeroGeom = pZeroPt
                    dDistance = pProxOp.ReturnDistance(pOutZeroGeom)
                    If dDistance < dSnapDistance Then
                        If dDistance < dSnapDistance1 Then
                            dSnapDistance1 = dDistance
                            pNearPoint = pNearStrFeat.ShapeCopy
                        End If
                    End If
                End If
                pNearStrFeat = pStrFeatCursor.NextFeature
            Loop

            'determine if pNearPoint was assigned
            If pNearPoint Is Nothing Then
                pNearPoint = pInputPoint
                iOnRiver = 0
            Else
                iOnRiver = 1
            End If

            SnapToGrid = pNearPoint

            'Release extra references
            pNearStrFeat = Nothing
            pNearPoint = Nothing
            pStrFeatCursor = Nothing
            pStrGeoDs = Nothing
            'Delete the temporary point feature class
            pDs = pStrTable
            ' The temporary point class is deleted only if the dataset reports that it can be
            ' deleted; otherwise the shapefile stays in the temp folder.
            If pDs.CanDelete Then pDs.Delete()
            pStrFeatCursor = Nothing
            pStrTable = Nothing

        Catch ex As Exception
            'Delete feature class if it exists
            If Not pStrTable Is Nothing Then
                pDs = pStrTable
                If pDs.CanDelete Then pDs.Delete()
            End If
            MsgBox(Err.Number & ", " & Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Assigns FROMELEV and TOELEV to the lines of a network connected through FROM_NODE/TO_NODE
    ''' values, starting at startElevation and dropping dropElevation per line. It first builds
    ''' node-based neighbour lists for every line. It then walks from each start line through lines
    ''' that begin where the previous one ends, collecting elevations in pElevation. Finally it
    ''' writes those values back to the features in an edit session that is saved every 100
    ''' features. Returns a success message, the exception text, or a prompt when a node value is
    ''' null.
    ''' </summary>
    Public Shared Function Create3DSlope(ByVal lineApLayer As ApLayer, _
                                    ByVal startElevation As Double, _
                                    ByVal dropElevation As Double) As String


        Dim bStartEditing As Boolean
        Dim startedEditing As Boolean = False
        Dim sMsg As String
        Dim pConfig As New ApConfigHydro(Nothing, False, "ApN")

        Dim pDstrmNodeFeat As IFeature
        Dim pDstrmNodeFeatList As ArrayList
        Dim pDstrmNodeFeatCur As IFeatureCursor

        Dim pUpstrmNodeFeat As IFeature
        Dim pUpstrmNodeFeatList As ArrayList
        Dim pUpstrmNodeFeatCur As IFeatureCursor


        ' Field positions come from tag lookups on the layer, but the queries below use the
        ' literal names TO_NODE and FROM_NODE, so the table's fields must actually carry those
        ' names.
        Dim lToElevCol As Long
        Dim lFromElevCol As Long
        Dim pWspace As IWorkspace
        Dim lCompleteCount As Long
        Dim lClassMember As Long
        Dim pOutSet As ISet
        ' pElevation maps a line's OID to the elevation at its start. Every key and lookup goes
        ' through Val, which yields a Double, and a Hashtable compares boxed keys by both type and
        ' value, so a lookup with an Integer OID would miss. The same holds for the two neighbour
        ' tables; keep the Val wrapping on any new access.
        Dim pElevation As New Hashtable
        Try
            With lineApLayer
                Dim pFLayer As IFeatureLayer
                Dim pFClass As IFeatureClass, pQF As IQueryFilter
                Dim pDataset As IDataset
                Dim lfromNodecol As Long
                Dim ltoNodecol As Long

                Dim pFCursor As IFeatureCursor
                Dim lOnID As Object, lWaterSource As Object

                Dim pFeature As IFeature
                Dim i As Integer
                Dim pHash_DstrmNodeFeatList As Hashtable
                Dim pHash_UpstrmNodeFeatList As Hashtable

                pFLayer = CType(.pLayer, IFeatureLayer)
                pFClass = pFLayer.FeatureClass

                lfromNodecol = .Fields.GetApFieldByTagName("FROM_NODE").index
                ltoNodecol = .Fields.GetApFieldByTagName("TO_NODE").index

                lFromElevCol = .Fields.GetApFieldByTagName("FROMELEV").index
                lToElevCol = .Fields.GetApFieldByTagName("TOELEV").index

                pDataset = pFClass
                pWspace = pDataset.Workspace


                ApConfig.apUtilsGen.Try2RegisterAsVersioned(pDataset, True)
                ApConfig.Editor.StartEditing(pWspace)
                startedEditing = True
                ' All edits run inside one operation, which is closed and saved every 100 written
                ' features further down.
                ApConfig.Editor.StartOperation()
                pFCursor = pFClass.Search(Nothing, False)
                pFeature = pFCursor.NextFeature
                pOutSet = New ESRI.ArcGIS.esriSystem.Set
                pHash_DstrmNodeFeatList = New Hashtable
                pHash_UpstrmNodeFeatList = New Hashtable
                ' First pass, with one pair of queries per line. A line with no other line ending
                ' at its FROM_NODE is a start line: it goes into pOutSet with startElevation.
                ' pHash_UpstrmNodeFeatList stores, per OID, the lines whose TO_NODE equals this
                ' line's FROM_NODE. pHash_DstrmNodeFeatList stores the lines whose FROM_NODE
                ' equals its TO_NODE.
                While pFeature IsNot Nothing
                    lWaterSource = pFeature.Value(lfromNodecol)
                    lOnID = pFeature.Value(ltoNodecol)
                    ' A null node value ends the function at once. The Finally then stops editing
                    ' without saving, so nothing is written.
                    If IsDBNull(lWaterSource) Or IsDBNull(lOnID) Then
                        Create3DSlope = "Null value found for FromNode/ToNode. Please assign FromNode/ToNode and try again!"
                        Exit Function
                    End If
                    pQF = New QueryFilter
                    ' Node values are concatenated into the where clause without quotes, so the
                    ' node fields must hold numbers.
                    pQF.WhereClause = "TO_NODE = " & lWaterSource
                    pDstrmNodeFeatCur = pFClass.Search(pQF, False)

                    pDstrmNodeFeat = pDstrmNodeFeatCur.NextFeature
                    If pDstrmNodeFeat Is Nothing Then
                        pOutSet.Add(pFeature)
                        pElevation.Add(Val(pFeature.OID), startElevation)
                    End If

                    pDstrmNodeFeatList = New ArrayList
                    While Not pDstrmNodeFeat Is Nothing
                        pDstrmNodeFeatList.Add(pDstrmNodeFeat)
                        pDstrmNodeFeat = pDstrmNodeFeatCur.NextFeature
                    End While
                    pHash_UpstrmNodeFeatList.Add(Val(pFeature.OID), pDstrmNodeFeatList)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pDstrmNodeFeatCur)
                    pDstrmNodeFeatCur = Nothing

                    pQF.WhereClause = "FROM_NODE = " & lOnID
                    pUpstrmNodeFeatCur = pFClass.Search(pQF, False)
                    pUpstrmNodeFeat = pUpstrmNodeFeatCur.NextFeature
                    pUpstrmNodeFeatList = New ArrayList
                    While Not pUpstrmNodeFeat Is Nothing
                        pUpstrmNodeFeatList.Add(pUpstrmNodeFeat)
                        pUpstrmNodeFeat = pUpstrmNodeFeatCur.NextFeature
                    End While
                    pHash_DstrmNodeFeatList.Add(Val(pFeature.OID), pUpstrmNodeFeatList)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpstrmNodeFeatCur)
                    pUpstrmNodeFeatCur = Nothing
                    pFeature = pFCursor.NextFeature
                End While
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing

                ' Second pass: pOutSet works as a work list. Each round takes its first member and
                ' walks from it, giving each line reached the current elevation minus
                ' dropElevation, and then removes that member. Branch lines found along the way
                ' are added to the set and walked in later rounds. The loop ends when the set is
                ' empty.
                pOutSet.Reset()
                Dim pCurrFeature As IFeature
                Dim bArrayFrom As ArrayList
                ' lDeltaFrom and lUpstreamElevation are Long, so every elevation computed in this
                ' pass is rounded to a whole number.
                Dim lDeltaFrom As Long
                Dim lUpstreamElevation As Long
                Dim lUpstreamOID As Long
                Dim lNextOID As Long
                Dim lFromArrayCount As Long

                pCurrFeature = pOutSet.Next()
                While Not pCurrFeature Is Nothing
                    lDeltaFrom = pElevation(Val(pCurrFeature.OID))
                    lUpstreamOID = pCurrFeature.OID

                    bArrayFrom = pHash_DstrmNodeFeatList(Val(pCurrFeature.OID))
                    lFromArrayCount = bArrayFrom.Count

                    ' Among the lines that start where the current line ends and are not in
                    ' pOutSet, the first becomes the next step. Every further one is a branch: it
                    ' is added to pOutSet with the current elevation minus dropElevation,
                    ' replacing any earlier value (Hashtable.Remove ignores absent keys). The walk
                    ' stops when no candidate is left, or when the next line has nothing starting
                    ' at its end.
                    While lUpstreamOID <> -1
                        lClassMember = 0
                        lNextOID = 0

                        For i = 0 To lFromArrayCount - 1
                            pUpstrmNodeFeat = bArrayFrom.Item(i)
                            If Not pOutSet.Find(pUpstrmNodeFeat) = True Then
                                lClassMember = lClassMember + 1
                                If lClassMember > 1 Then
                                    pOutSet.Add(pUpstrmNodeFeat)
                                    pElevation.Remove(Val(pUpstrmNodeFeat.OID))
                                    pElevation.Add(Val(pUpstrmNodeFeat.OID), lDeltaFrom - dropElevation)
                                Else
                                    lNextOID = pUpstrmNodeFeat.OID
                                End If
                            End If
                        Next i

                        ' A line that already has an elevation keeps it only if it is lower than
                        ' the current one; otherwise it gets the current value minus
                        ' dropElevation. Example, start 100 and drop 2: head A (100) gives B 98
                        ' and C 96. A second head D (100) that reaches B finds 98 < 100 and keeps
                        ' it, then reaches C with 98 and keeps 96.
                        If Not lNextOID = 0 Then
                            If pElevation.ContainsKey(Val(lNextOID)) Then
                                lUpstreamElevation = pElevation(Val(lNextOID))
                                If lUpstreamElevation >= lDeltaFrom Then
                                    lUpstreamElevation = lDeltaFrom - dropElevation
                                End If
                                lDeltaFrom = lUpstreamElevation
                                pElevation.Remove(Val(lNextOID))
                            Else
                                lUpstreamElevation = lDeltaFrom - dropElevation
                                lDeltaFrom = lUpstreamElevation
                            End If
                            pElevation.Add(Val(lNextOID), lUpstreamElevation)
                            bArrayFrom = pHash_DstrmNodeFeatList(Val(lNextOID))
                            lFromArrayCount = bArrayFrom.Count
                            If lFromArrayCount = 0 Then
                                lUpstreamOID = -1
                            End If
                        Else
                            lUpstreamOID = -1
                        End If
                    End While
                    ' Removing the processed member, resetting and calling Next always picks
                    ' whichever member is first in the set now, including branches just added.
                    pOutSet.Remove(pCurrFeature)
                    pOutSet.Reset()
                    pCurrFeature = pOutSet.Next()
                End While

                lCompleteCount = 0

                Dim pIDKey As Object
                ' Third pass writes pElevation back to the features. Each line gets FROMELEV from
                ' its entry. A line with nothing starting at its end also gets TOELEV = its
                ' elevation minus dropElevation. Each line ending where it starts gets TOELEV
                ' equal to its FROMELEV, so connected ends agree. Lines never reached from a start
                ' line have no entry and are not written.
                For Each pIDKey In pElevation.Keys
                    pFeature = pFClass.GetFeature(pIDKey)
                    pFeature.Value(lFromElevCol) = pElevation(pIDKey)
                    bArrayFrom = pHash_DstrmNodeFeatList(Val(pFeature.OID))
                    If bArrayFrom.Count = 0 Then
                        pFeature.Value(lToElevCol) = pElevation(pIDKey) - dropElevation
                    End If
                    pFeature.Store()
                    bArrayFrom = pHash_UpstrmNodeFeatList(Val(pFeature.OID))
                    For i = 0 To bArrayFrom.Count - 1
                        pDstrmNodeFeat = bArrayFrom.Item(i)
                        ' The stored feature is fetched again by OID, so the change is made on a
                        ' feature read in the current edit session, which the batching below may
                        ' have restarted.
                        pDstrmNodeFeat = pFClass.GetFeature(pDstrmNodeFeat.OID)
                        pDstrmNodeFeat.Value(lToElevCol) = pElevation(pIDKey)
                        pDstrmNodeFeat.Store()
                    Next i

                    lCompleteCount = lCompleteCount + 1
                    ' Every 100 lines the operation is closed, the edits are saved and a new
                    ' session is started. A later failure cannot undo batches that were already
                    ' saved.
                    If lCompleteCount = 100 Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                        ApConfig.Editor.StartEditing(pWspace)
                        ApConfig.Editor.StartOperation()
                        lCompleteCount = 0
                    End If
                Next pIDKey
                bStartEditing = True
                sMsg = "Assign stream slope operation successfully completed."

            End With
        Catch ex As Exception
            bStartEditing = False
            sMsg = ex.ToString
        Finally
            ' Stops only an edit session this routine started. It saves when the run reached the
            ' end (bStartEditing True) and discards the open batch otherwise.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(bStartEditing)
            End If
        End Try
        Return sMsg
    End Function

    ''' <summary>
    ''' Builds a flow direction raster in which every cell points toward the source cells.
    ''' CostBackLink over a constant cost of 1 gives each cell a code from 1 to 8 for the neighbour
    ''' on its least-cost path back to a source, clockwise from east, and 0 on the sources
    ''' themselves. 2 ^ (code − 1) turns codes 1 to 8 into the D8 values 1, 2, 4, … 128 for the same
    ''' directions. sinkGeo is only displayed in debug mode. An exception is swallowed and gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function ReturnFlowDirectionBowl(ByVal app As ESRI.ArcGIS.Framework.IApplication, ByVal sourceGeo As IGeoDataset, ByVal sinkGeo As IGeoDataset, ByVal debug As Integer) As IGeoDataset
        Try
            Dim pMakerOp As IRasterMakerOp = New RasterMakerOp
            Dim one As IGeoDataset = pMakerOp.MakeConstant(1.0, True)
            Dim two As IGeoDataset = pMakerOp.MakeConstant(2.0, True)
            Dim half As IGeoDataset = pMakerOp.MakeConstant(0.5, False)
            Dim rednodata As IGeoDataset = pMakerOp.MakeConstant(255.0, True)

            Dim pUtils As ApUtilsGen
            pUtils = New ApUtilsGenClass

            ' Create a Raster Distance Op //
            Dim pDistanceOp As IDistanceOp = New RasterDistanceOp
            'Return the cost back link raster from source
            Dim costBackLink As IGeoDataset = pDistanceOp.CostBackLink(sourceGeo, one)

            'Create flow direction codes
            Dim pRasterMathOps As ILogicalOp = New RasterMathOps
            Dim pRasterConditionalOp As IConditionalOp = New RasterConditionalOp
            Dim pMathOps As IMathOp = New RasterMathOps

            'Convert flowback links into hydro flow directions
            Dim costLinkMinus1 As IGeoDataset = pMathOps.Minus(costBackLink, one)
            ' Source cells have code 0, so 2 ^ (0 − 1) = 0.5. They are found by comparison with
            ' the floating constant 0.5 and set to 255. Example: back link 3 (south) gives 2 ^ 2 =
            ' 4, the D8 code for south.
            Dim powerGeo As IGeoDataset = pMathOps.PowerByCellValue(two, costLinkMinus1)
            Dim condGeo As IGeoDataset = pRasterMathOps.EqualTo(powerGeo, half)
            Dim flowDir128 As IGeoDataset = pRasterConditionalOp.Con(condGeo, rednodata, powerGeo)

            ' debug > 0 adds the intermediate rasters as map layers for inspection; the returned
            ' raster is the same either way.
            If debug > 0 Then
                pUtils.AddRasterLayer(app, sourceGeo, "sourceGeo", True, True)
                pUtils.AddRasterLayer(app, sinkGeo, "sinkGeo", True, True)
                pUtils.AddRasterLayer(app, costBackLink, "costBackLink", True, True)
                pUtils.AddRasterLayer(app, costLinkMinus1, "costLinkMinus1", True, True)
                pUtils.AddRasterLayer(app, powerGeo, "powerGeo", True, True)
                pUtils.AddRasterLayer(app, condGeo, "condGeo", True, True)
                pUtils.AddRasterLayer(app, powerGeo, "powerGeo", True, True)
                pUtils.AddRasterLayer(app, flowDir128, "flowDir128", True, True)
            End If
            'Return the flow direction source 128
            Return flowDir128
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Runs exactly the same raster steps as ReturnFlowDirectionBowl and returns the same result.
    ''' sinkGeo is again used only for the debug layers.
    ''' </summary>
    Public Shared Function ReturnFlowDirectionBowlWithLine(ByVal app As ESRI.ArcGIS.Framework.IApplication, ByVal sourceGeo As IGeoDataset, ByVal sinkGeo As IGeoDataset, ByVal debug As Integer) As IGeoDataset
        Try
            Dim pMakerOp As IRasterMakerOp = New RasterMakerOp
            Dim one As IGeoDataset = pMakerOp.MakeConstant(1.0, True)
            Dim two As IGeoDataset = pMakerOp.MakeConstant(2.0, True)
            Dim half As IGeoDataset = pMakerOp.MakeConstant(0.5, False)
            Dim rednodata As IGeoDataset = pMakerOp.MakeConstant(255.0, True)

            Dim pUtils As ApUtilsGen
            pUtils = New ApUtilsGenClass

            ' Create a Raster Distance Op //
            Dim pDistanceOp As IDistanceOp = New RasterDistanceOp
            'Return the cost back link raster from source
            Dim costBackLink As IGeoDataset = pDistanceOp.CostBackLink(sourceGeo, one)

            'Create flow direction codes
            Dim pRasterMathOps As ILogicalOp = New RasterMathOps
            Dim pRasterConditionalOp As IConditionalOp = New RasterConditionalOp
            Dim pMathOps As IMathOp = New RasterMathOps

            'Convert flowback links into hydro flow directions
            Dim costLinkMinus1 As IGeoDataset = pMathOps.Minus(costBackLink, one)
            Dim powerGeo As IGeoDataset = pMathOps.PowerByCellValue(two, costLinkMinus1)
            Dim condGeo As IGeoDataset = pRasterMathOps.EqualTo(powerGeo, half)
            Dim flowDir128 As IGeoDataset = pRasterConditionalOp.Con(condGeo, rednodata, powerGeo)

            If debug > 0 Then
                pUtils.AddRasterLayer(app, sourceGeo, "sourceGeo", True, True)
                pUtils.AddRasterLayer(app, sinkGeo, "sinkGeo", True, True)
                pUtils.AddRasterLayer(app, costBackLink, "costBackLink", True, True)
                pUtils.AddRasterLayer(app, costLinkMinus1, "costLinkMinus1", True, True)
                pUtils.AddRasterLayer(app, powerGeo, "powerGeo", True, True)
                pUtils.AddRasterLayer(app, condGeo, "condGeo", True, True)
                pUtils.AddRasterLayer(app, powerGeo, "powerGeo", True, True)
                pUtils.AddRasterLayer(app, flowDir128, "flowDir128", True, True)
            End If
            'Return the flow direction source 128
            Return flowDir128
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Traces flowpaths over flowDir into the flowlength layer's feature class. First come cost
    ''' paths from the start of every head line. Then, for each flow split row, a path is traced
    ''' from a downstream line's start and prefixed with a short segment from a snapped drainage
    ''' point. After that it splits drainage features at pseudo nodes and at intersections, and
    ''' deletes duplicate shapes. Edits are saved in batches of 500. Returns Nothing when every path
    ''' was created, a list of line OIDs whose path failed, a prompt on a null field, or the
    ''' exception text.
    ''' </summary>
    Public Shared Function ComputeHydroRiver(ByVal app As ESRI.ArcGIS.Framework.IApplication, _
                                        ByVal lineApLayer As ApLayer, _
                                        ByVal flowlengthApLayer As ApLayer, _
                                        ByVal flowDir As IGeoDataset, _
                                        ByVal flowSplitLayer As ApLayer, _
                                        ByVal stepSize As Double, _
                                        ByVal sinkWshName As String) As String
        Dim pFCursor As IFeatureCursor
        Dim pFCursor2 As IFeatureCursor
        Dim sError As String
        Dim sCopiedFeats As String
        Dim bTouch As Boolean
        Dim dDrainDist, dDrainDist1 As Double
        Dim dDistAlong As Double
        Dim sRasterMsg As String
        Dim lCount As Long
        Dim bIsFromSide1 As Boolean
        Dim lDrainID As Long
        Dim pNewCurve As ICurve
        Dim pConfig As New ApConfigHydro(Nothing, False, "ApN")
        Dim startedEditing As Boolean = False

        Dim pFTableName As ITable
        Dim pFIDName As ApField
        Dim pNextDownIDName As ApField
        Dim pDstrmFeat As IFeature
        Dim pDstrmFClass As IFeatureClass
        Dim pEvalFeat As IFeature
        Dim pDstrmFLayer As IFeatureLayer
        Dim pDstrmFID As ApField
        Dim pFLayer As IFeatureLayer
        Dim pFClass As IFeatureClass
        Dim pFSelect As IFeatureSelection
        Dim pQF As IQueryFilter
        Dim pSelectionSet As ISelectionSet
        Dim pGeom As IGeometry
        Dim pIntersectGeom As IGeometry
        Dim lFeatcount As Long
        Dim dCellSize As Double
        Dim NewLine As ILine
        Dim pNewCurve1 As ICurve
        Dim pFlowCurve As ICurve
        Dim pDrainageFeat As IFeature
        Dim pCreatedFeat As IFeature
        Dim pNewPoint As IPoint
        Dim pCurvCurv As ICurve
        Dim pDrainageCurve As ICurve
        Dim pFeatureEdit As IFeatureEdit
        Dim pWS As IWorkspace
        Dim pNextDownCursor As ICursor
        Dim pNextDownFRow As IRow
        Dim lFeatureID, lNextDownID As Object
        Dim lNextDownIDField As Long
        Dim iFromNodeField As Long
        Dim dFromNodeValue As Object
        Dim pMultiPointColl As IPointCollection
        Dim dDistPoint As Double
        Dim pIndexQuery As IIndexQuery2
        Dim pFeatureIndex As IFeatureIndex2
        Dim pTrackCancel As ITrackCancel
        Dim pGDS As IGeoDataset
        Dim pBasicEnv As IEnvelope
        Dim dtemp1, dtemp2, dtemp3, dtemp4 As Double
        Dim bRejectFeature As Boolean
        Dim dTableCount As Long
        Dim pGeoDataset, pCostDistGeoDS, pStreamToFeatureGeo As IGeoDataset
        Dim pDataset As IDataset
        Dim pTempDataPath As String
        Dim pCostPathColl As IGeometryCollection
        Dim pSegColl As ISegmentCollection
        Dim pHydroOp As IHydrologyOp
        Dim pDistOp1 As IDistanceOp
        Dim pRasterExtractionOp As IExtractionOp
        Dim pRasterHelper As RasterHelper
        Dim pRFanEnv As IRasterAnalysisEnvironment
        Dim pStrTable As IFeatureClass
        Dim pSpatialFilter As ISpatialFilter
        Dim pTopoOp As ITopologicalOperator
        Dim pRelOp2 As IRelationalOperator
        Dim pDstrmPoint As IPoint
        Dim pMouseCursor As IMouseCursor
        Dim lHeadCount As Long
        Dim lUpCount As Long
        Dim lDstrmFeat As Long
        Dim lFlowSplitCount As Integer
        Dim lnTestShp As Long
        Dim lPolyID As Long
        Dim sText As String
        Dim pOverlapOIDs As ArrayList

        Try
            ' Get lines and put them in an array
            ' get first line
            ' compute from points by stream init

            pDstrmFLayer = CType(lineApLayer.pLayer, IFeatureLayer)
            pDstrmFClass = pDstrmFLayer.FeatureClass
            ' Field positions come from tag lookups on the line layer, but the head-line query
            ' below uses the literal field name TO_NODE.
            iFromNodeField = lineApLayer.Fields.GetApFieldByTagName("FROM_NODE").index
            lNextDownIDField = lineApLayer.Fields.GetApFieldByTagName("NEXTDOWNID").index
            pDstrmFID = lineApLayer.Fields.GetApFieldByTagName("HYDROID")

            dTableCount = pDstrmFClass.FeatureCount(Nothing)

            ' get lines
            pFLayer = CType(flowlengthApLayer.pLayer, IFeatureLayer)
            pFClass = pFLayer.FeatureClass

            pFTableName = flowSplitLayer.pTable
            pFIDName = flowSplitLayer.Fields.GetApFieldByTagName("FEATUREID")
            pNextDownIDName = flowSplitLayer.Fields.GetApFieldByTagName("NEXTDOWNID")

            pDistOp1 = New RasterDistanceOp

            pDataset = pFClass
            pWS = pDataset.Workspace

            'for sink, get features contained in water source polygons
            If sinkWshName = "" Then
                pFCursor = pDstrmFClass.Search(Nothing, False)
            Else
                ' With a sink layer named, lines intersecting it are first selected by a
                ' geoprocessing select-by-location. SelectFeatures with no filter and XOR then
                ' toggles every feature, which inverts the selection, so the cursor covers only
                ' the lines that do not intersect the sink layer.
                pFSelect = pDstrmFLayer

                pSelectionSet = pFSelect.SelectionSet
                pConfig.SelectFeaturesByLocationGP(app, lineApLayer.Name, sinkWshName, "INTERSECT", sError)
                pSelectionSet = pFSelect.SelectionSet
                pSelectionSet.Refresh()

                'further select features (if necessary) so that they are present in the original tracing line layer
                pFSelect.SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultXOR, False)
                pSelectionSet = pFSelect.SelectionSet
                pSelectionSet.Refresh()

                'get cursor for the selected features
                pSelectionSet.Search(Nothing, False, pFCursor)

            End If

            pDstrmFeat = pFCursor.NextFeature

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            app.StatusBar.Message(0) = "Tracing flowpath from the starting point of head streams..."

            'get all the head stream start points
            lHeadCount = 0
            pMultiPointColl = New Multipoint
            lDstrmFeat = 0
            ' A line is a head line when no line's TO_NODE equals its FROM_NODE, and only its
            ' start point goes into the multipoint. A null FROM_NODE ends the function with a
            ' prompt before any edit session has been opened.
            While Not pDstrmFeat Is Nothing
                lHeadCount = lHeadCount + 1
                app.StatusBar.Message(0) = "Finding head streams: processing feature " & lHeadCount & " of " & dTableCount & "..."
                dFromNodeValue = pDstrmFeat.Value(iFromNodeField)
                If IsDBNull(dFromNodeValue) Then
                    ComputeHydroRiver = "Null value found for FromNode. Please assign FromNode/ToNode and try again!"
                    Exit Function
                End If
                pQF = New QueryFilter
                pQF.WhereClause = "TO_NODE = " & dFromNodeValue
                lUpCount = pDstrmFClass.FeatureCount(pQF)
                If lUpCount = 0 Then
                    pFlowCurve = pDstrmFeat.ShapeCopy
                    pMultiPointColl.AddPoint(pFlowCurve.FromPoint)
                End If
                pDstrmFeat = pFCursor.NextFeature
            End While
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            ' from points set
            pRasterHelper = New RasterHelper
            pRFanEnv = RasterHelper.SetNewDefaultEnvironment(flowDir, sRasterMsg)

            app.StatusBar.Message(0) = "Tracing head nodes..."

            'set cost path and envelope
            pRasterExtractionOp = New RasterExtractionOp
            ' The flowDir values at the head points form the source raster for CostPath, which is
            ' given flowDir as both its cost-distance and its back-link input. StreamToFeature
            ' turns the path cells into polylines, which are handed to CopyFeatureClassWithData
            ' with the flowlength layer's name and workspace.
            pGeoDataset = pRasterExtractionOp.Points(flowDir, pMultiPointColl, True)
            pCostDistGeoDS = pDistOp1.CostPath(pGeoDataset, flowDir, flowDir, esriGeoAnalysisPathEnum.esriGeoAnalysisPathForEachZone)
            pTempDataPath = System.IO.Path.GetTempPath
            pHydroOp = New RasterHydrologyOp
            pStreamToFeatureGeo = pHydroOp.StreamToFeature(pCostDistGeoDS, flowDir, False)
            pStrTable = CType(pStreamToFeatureGeo, IFeatureClass)
            ApConfig.apProgMgr.pUtils.CopyFeatureClassWithData(ApConfig.pApp, pStrTable, flowlengthApLayer.TargetDatasets, flowlengthApLayer.Name, pWS, 2, Nothing)

            ApConfig.Editor.StartEditing(pWS)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            ' The flow split table's row count is used only for the status text.
            pNextDownCursor = pFTableName.Search(Nothing, False)
            lFlowSplitCount = pFTableName.RowCount(Nothing)
            pNextDownFRow = pNextDownCursor.NextRow

            lDstrmFeat = 0
            pMouseCursor.SetCursor(2)

            ' transform lines downstream from input point
            app.StatusBar.Message(0) = "Tracing flowpath from the starting point of flow splits..."

            ' create spatial index
            pGDS = pFClass
            ' The spatial index over the flowlength class answers the NearestFeature queries made
            ' in the loops below.
            pFeatureIndex = New FeatureIndex
            pTrackCancel = New CancelTracker
            pIndexQuery = pFeatureIndex
            pFeatureIndex.FeatureClass = pFClass
            pFeatureIndex.OutputSpatialReference(pFClass.ShapeFieldName) = pGDS.SpatialReference
            pFeatureIndex.Index(pTrackCancel, pGDS.Extent)

            pBasicEnv = flowDir.Extent
            ' QueryCoords returns XMin, YMin, XMax, YMax, so dtemp2 is XMin, dtemp4 YMin, dtemp1
            ' XMax and dtemp3 YMax. CheckSameCell is given XMin and YMax, the raster's upper-left
            ' corner.
            pBasicEnv.QueryCoords(dtemp2, dtemp4, dtemp1, dtemp3)

            dCellSize = RasterHelper.GetMeanCellSize(CType(flowDir, IRaster), sRasterMsg)

            lHeadCount = 0

            ' Each flow split row leads to two traced lines. The first is the line named by the
            ' NEXTDOWNID of the line whose HYDROID equals FEATUREID; the second is the line whose
            ' HYDROID equals the row's own NEXTDOWNID. A null FEATUREID or NEXTDOWNID ends the
            ' function with a prompt, and the Finally then discards the open batch.
            While Not pNextDownFRow Is Nothing
                lHeadCount = lHeadCount + 1
                app.StatusBar.Message(0) = "Tracing flowsplit " & lHeadCount & " of " & lFlowSplitCount & "..."
                lFeatureID = pNextDownFRow.Value(pFIDName.index)
                pDstrmPoint = Nothing
                If IsDBNull(lFeatureID) Then
                    ComputeHydroRiver = "Null value found for FeatureID in FlowSplit Table. Please run 'Find Next Downstream Line' function and try again!"
                    Exit Function
                End If
                lNextDownID = pNextDownFRow.Value(pNextDownIDName.index)
                If IsDBNull(lNextDownID) Then
                    ComputeHydroRiver = "Null value found for NextDownID in FlowSplit Table. Please run 'Find Next Downstream Line' function and try again!"
                    Exit Function
                End If
                pQF = New QueryFilter
                ' The ID is concatenated into the where clause without quotes, so HYDROID values
                ' must be numbers.
                pQF.WhereClause = pDstrmFID.Name & " = " & lFeatureID
                pFCursor = pDstrmFClass.Search(pQF, False)
                pDstrmFeat = pFCursor.NextFeature
                If Not pDstrmFeat Is Nothing Then
                    lNextDownID = pDstrmFeat.Value(lNextDownIDField)
                    If IsDBNull(lNextDownID) Then
                        ComputeHydroRiver = "Null value found for NextDownID for line feature. Please run 'Find Next Downstream Line' function and try again!"
                        Exit Function
                    End If
                    If Not pFCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                        pFCursor = Nothing
                    End If
                    pQF = New QueryFilter
                    pQF.WhereClause = pDstrmFID.Name & " = " & lNextDownID
                    pFCursor = pDstrmFClass.Search(pQF, False)
                    pDstrmFeat = pFCursor.NextFeature
                    If Not pDstrmFeat Is Nothing Then
                        pFlowCurve = pDstrmFeat.ShapeCopy

                        ' get the closest drainage line and snap to its cell center
                        pIndexQuery.NearestFeature(CType(pFlowCurve.FromPoint, IGeometry), lDrainID, dDrainDist)
                        If (lDrainID) > -1 Then
                            pDrainageFeat = pFClass.GetFeature(lDrainID)
                            pDrainageCurve = pDrainageFeat.ShapeCopy
                            pNewPoint = New Point
                            pDrainageCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                                pFlowCurve.FromPoint, bTouch, pNewPoint, dDistAlong, dDrainDist1, _
                                bIsFromSide1)
                            pDstrmPoint = ApConfig.apUtilsGen.SnapToCellCenter(pNewPoint, CType(flowDir, IRaster))
                        End If


                        ' get lengths
                        bRejectFeature = True
                        dDistPoint = 0
                        While dDistPoint < pFlowCurve.Length
                            pFlowCurve.GetSubcurve(dDistPoint, pFlowCurve.Length, False, pNewCurve)
                            bRejectFeature = (pConfig.CheckSameCell(dtemp2, dtemp3, pNewCurve.FromPoint, _
                                pFlowCurve.FromPoint, dCellSize))
                            If bRejectFeature = False Then
                                Exit While
                            End If
                            dDistPoint = dDistPoint + stepSize
                        End While

                        ' accomodate ground elevations

                        pMultiPointColl = New Multipoint
                        pMultiPointColl.AddPoint(pNewCurve.FromPoint)
                        ' CostPathAsPolyline from that single point over flowDir gives the traced
                        ' path. A short Line from pDstrmPoint to the path's start is inserted as
                        ' its first segment, so the new feature begins at the snapped drainage
                        ' point. If that insertion or the store fails, the line's OID is collected
                        ' in sCopiedFeats and the run continues.
                        pCostPathColl = pDistOp1.CostPathAsPolyline(pMultiPointColl, flowDir, flowDir)
                        If pCostPathColl.GeometryCount > 0 Then
                            ' stick in a little line
                            pNewCurve1 = pCostPathColl.Geometry(0)
                            NewLine = New Line

                            ' check if feature is point because of flowdirection problem??!!
                            NewLine.PutCoords(pDstrmPoint, pNewCurve1.FromPoint)

                            pSegColl = CType(pNewCurve1, ISegmentCollection)
                            ' if newpoint is not close enough, will be null
                            Try
                                pSegColl.AddSegment(NewLine, 0)
                                pFlowCurve = CType(pSegColl, ICurve)
                                ' Zero-length results are neither stored nor reported.
                                If pFlowCurve.Length > 0 Then
                                    'Insert the drainage line created from the drainageapLayer
                                    pCreatedFeat = pFClass.CreateFeature()
                                    pCreatedFeat.Shape = CType(pSegColl, IGeometry)
                                    pCreatedFeat.Store()
                                End If
                            Catch ex As Exception
                                If sCopiedFeats = "" Then
                                    sCopiedFeats = CStr(pDstrmFeat.OID)
                                Else
                                    sCopiedFeats = sCopiedFeats & "," & CStr(pDstrmFeat.OID)
                                End If
                            End Try

                        End If
                    End If
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If

                lNextDownID = pNextDownFRow.Value(pNextDownIDName.index)
                pQF = New QueryFilter
                pQF.WhereClause = pDstrmFID.Name & " = " & lNextDownID
                pFCursor = pDstrmFClass.Search(pQF, False)
                pDstrmFeat = pFCursor.NextFeature
                If Not pDstrmFeat Is Nothing Then
                    pFlowCurve = pDstrmFeat.ShapeCopy
                    'get closest point to last point and use it
                    If pDstrmPoint Is Nothing Then
                        ' The point snapped for the first line is reused here. It is computed from
                        ' this line's start only when the first line was not found or had no
                        ' nearest drainage feature.
                        pIndexQuery.NearestFeature(CType(pFlowCurve.FromPoint, IGeometry), lDrainID, dDrainDist)
                        If (lDrainID) > -1 Then
                            pDrainageFeat = pFClass.GetFeature(lDrainID)
                            pDrainageCurve = pDrainageFeat.ShapeCopy
                            pNewPoint = New Point
                            pDrainageCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                                pFlowCurve.FromPoint, bTouch, pNewPoint, dDistAlong, dDrainDist1, _
                                bIsFromSide1)
                            pDstrmPoint = ApConfig.apUtilsGen.SnapToCellCenter(pNewPoint, CType(flowDir, IRaster))
                        End If
                    End If
                    bRejectFeature = True
                    ' Same stepping, cost path and prefix segment as for the first line above.
                    dDistPoint = 0
                    While dDistPoint < pFlowCurve.Length
                        pFlowCurve.GetSubcurve(dDistPoint, pFlowCurve.Length, False, pNewCurve)
                        bRejectFeature = (pConfig.CheckSameCell(dtemp2, dtemp3, pNewCurve.FromPoint, _
                            pFlowCurve.FromPoint, dCellSize))
                        If bRejectFeature = False Then
                            Exit While
                        End If
                        dDistPoint = dDistPoint + stepSize
                    End While

                    ' accomodate ground elevations
                    pMultiPointColl = New Multipoint
                    pMultiPointColl.AddPoint(pNewCurve.FromPoint)
                    pCostPathColl = pDistOp1.CostPathAsPolyline(pMultiPointColl, flowDir, flowDir)
                    If pCostPathColl.GeometryCount > 0 Then
                        ' stick in a little line
                        pNewCurve1 = pCostPathColl.Geometry(0)
                        NewLine = New Line

                        ' check if feature is point because of flowdirection problem??!!
                        NewLine.PutCoords(pDstrmPoint, pNewCurve1.FromPoint)

                        pSegColl = CType(pNewCurve1, ISegmentCollection)
                        ' if newpoint is not close enough, will be null
                        Try
                            pSegColl.AddSegment(NewLine, 0)
                            pFlowCurve = CType(pSegColl, ICurve)
                            If pFlowCurve.Length > 0 Then
                                'Insert the drainage line created from the drainageapLayer
                                pCreatedFeat = pFClass.CreateFeature()
                                pCreatedFeat.Shape = CType(pSegColl, IGeometry)
                                pCreatedFeat.Store()
                            End If
                        Catch ex As Exception
                            If sCopiedFeats = "" Then
                                sCopiedFeats = CStr(pDstrmFeat.OID)
                            Else
                                sCopiedFeats = sCopiedFeats & "," & CStr(pDstrmFeat.OID)
                            End If
                        End Try

                    End If
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
                lDstrmFeat = lDstrmFeat + 1

                ' Every 500 flow split rows the operation is closed and saved, and a new session
                ' begins.
                If lDstrmFeat = 500 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(pWS)
                    ApConfig.Editor.StartOperation()
                    lDstrmFeat = 0
                End If

                pNextDownFRow = pNextDownCursor.NextRow
            End While

            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            ' split streams upstream at input point
            pFCursor = pDstrmFClass.Search(Nothing, False)
            ' Third pass: a line's start point that touches exactly two line features, counting
            ' the line itself, is treated as a pseudo node. Drainage features that
            ' pConfig.SpatialQuery returns for a two-cell buffer around that point are split
            ' there, at the point on each feature nearest the line's start.
            pDstrmFeat = pFCursor.NextFeature
            lDstrmFeat = 0

            ApConfig.Editor.StartEditing(pWS)
            ApConfig.Editor.StartOperation()
            pMouseCursor.SetCursor(2)
            app.StatusBar.Message(0) = "Splitting Drainage Line at FromPoint of the digitized stream..."

            lHeadCount = 0

            While Not pDstrmFeat Is Nothing
                lHeadCount = lHeadCount + 1
                app.StatusBar.Message(0) = "Splitting flowpaths at pseudo nodes: processing feature " & lHeadCount & " of " & dTableCount & "..."
                pFlowCurve = CType(pDstrmFeat.ShapeCopy, ICurve)
                pSpatialFilter = New SpatialFilter
                With pSpatialFilter
                    .Geometry = CType(pFlowCurve.FromPoint, IGeometry)
                    .GeometryField = "SHAPE"
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With

                If pDstrmFClass.FeatureCount(CType(pSpatialFilter, IQueryFilter)) = 2 Then
                    pFlowCurve = CType(pDstrmFeat.ShapeCopy, ICurve)

                    ' use topo op
                    pTopoOp = CType(pFlowCurve.FromPoint, ITopologicalOperator)

                    pGeom = pTopoOp.Buffer(2 * dCellSize)
                    pFCursor2 = pConfig.SpatialQuery(pFClass, pGeom, esriSpatialRelEnum.esriSpatialRelIntersects, lCount)
                    If Not pFCursor2 Is Nothing Then
                        pEvalFeat = pFCursor2.NextFeature
                        pIndexQuery.NearestFeature(CType(pFlowCurve.FromPoint, IGeometry), lDrainID, dDrainDist)
                    Else
                        pEvalFeat = Nothing
                    End If
                    lnTestShp = 0
                    sText = ""
                    Do While Not pEvalFeat Is Nothing
                        Try
                            lnTestShp = lnTestShp + 1
                            lPolyID = pEvalFeat.OID
                            sText = sText & " " & lPolyID
                            pDrainageCurve = CType(pEvalFeat.ShapeCopy, ICurve)
                            pNewPoint = New Point
                            pDrainageCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                            pFlowCurve.FromPoint, bTouch, pNewPoint, dDistAlong, dDrainDist1, _
                            bIsFromSide1)
                            ' dDrainDist comes from the index query for this point, so the <= test
                            ' splits only the nearest candidate or candidates; farther features
                            ' inside the buffer stay whole. Failed splits are ignored.
                            If dDrainDist1 <= dDrainDist Then
                                sText = sText & " " & lPolyID
                                pFeatureEdit = CType(pEvalFeat, IFeatureEdit)
                                Try
                                    pFeatureEdit.Split(CType(pNewPoint, IGeometry))
                                    lDstrmFeat = lDstrmFeat + 1
                                Catch ex As Exception
                                End Try
                            End If
                        Catch ex As Exception
                        End Try
                        pEvalFeat = pFCursor2.NextFeature
                    Loop
                    If Not pFCursor2 Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor2)
                        pFCursor2 = Nothing
                    End If
                End If
                If Not pSpatialFilter Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                    pSpatialFilter = Nothing
                End If

                Try
                    ' This counts splits rather than lines; the batch is saved once 500 or more
                    ' have built up. If that save or restart fails, a message box reports it,
                    ' editing is reopened if it was stopped, and the loop continues.
                    If lDstrmFeat >= 500 Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                        ApConfig.Editor.StartEditing(pWS)
                        ApConfig.Editor.StartOperation()
                        lDstrmFeat = 0
                    End If
                Catch ex As Exception
                    MsgBox("computehydroriver error " & ex.Message & " oid " & pDstrmFeat.OID)

                    If Not ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                        ApConfig.Editor.StartEditing(pWS)
                        ApConfig.Editor.StartOperation()
                    End If
                End Try
                pDstrmFeat = pFCursor.NextFeature
            End While

            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            ' now split each feature by intersecting features
            pFCursor = pFClass.Search(Nothing, False)
            ' Fourth pass: each drainage feature is intersected, as lines, with every other
            ' feature it touches, and the other feature is split at the start of their shared
            ' stretch. Every failure inside a pair is swallowed, and the batch is saved every 500
            ' features.
            lFeatcount = pFClass.FeatureCount(Nothing)
            pDstrmFeat = pFCursor.NextFeature
            lDstrmFeat = 0
            ApConfig.Editor.StartEditing(pWS)
            ApConfig.Editor.StartOperation()
            pMouseCursor.SetCursor(2)
            app.StatusBar.Message(0) = "Splitting flowpaths at intersections..."
            lHeadCount = 0
            While Not pDstrmFeat Is Nothing
                lHeadCount = lHeadCount + 1
                app.StatusBar.Message(0) = "Splitting flowpaths at intersection: processing feature " & lHeadCount & " of " & lFeatcount & "..."
                pFlowCurve = CType(pDstrmFeat.ShapeCopy, ICurve)
                If Not pFlowCurve Is Nothing Then
                    pFCursor2 = pConfig.SpatialQuery(pFClass, pDstrmFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, lCount)
                    pEvalFeat = pFCursor2.NextFeature
                    Do Until pEvalFeat Is Nothing
                        If pEvalFeat.OID <> pDstrmFeat.OID Then
                            pTopoOp = CType(pDstrmFeat.ShapeCopy, ITopologicalOperator)
                            Try
                                pIntersectGeom = pTopoOp.Intersect(pEvalFeat.ShapeCopy, esriGeometryDimension.esriGeometry1Dimension)
                                pCurvCurv = CType(pIntersectGeom, ICurve)
                                pFeatureEdit = CType(pEvalFeat, IFeatureEdit)
                                Try
                                    pFeatureEdit.Split(CType(pCurvCurv.FromPoint, IGeometry))
                                Catch ex As Exception
                                End Try
                            Catch ex As Exception
                            End Try
                        End If
                        pEvalFeat = pFCursor2.NextFeature
                    Loop
                    If Not pFCursor2 Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor2)
                        pFCursor2 = Nothing
                    End If
                    lDstrmFeat = lDstrmFeat + 1
                    If lDstrmFeat = 500 Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                        ApConfig.Editor.StartEditing(pWS)
                        ApConfig.Editor.StartOperation()
                        lDstrmFeat = 0
                    End If
                End If
                pDstrmFeat = pFCursor.NextFeature
            End While
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            pFCursor = pFClass.Search(Nothing, False)
            lFeatcount = pFClass.FeatureCount(Nothing)

            ' find overlaps!
            pDstrmFeat = pFCursor.NextFeature
            lDstrmFeat = 0

            ' now loop thru and for each feature, check if features with the same shape have been identified
            pMouseCursor.SetCursor(2)
            app.StatusBar.Message(0) = "Identifying overlapping flowpaths..."

            ' Fifth pass marks duplicates without editing anything. For each feature not yet
            ' marked, every other feature with an equal shape is added to pOverlapOIDs, so the
            ' first of a set in cursor order is kept. Example: with A, B and C identical, A marks
            ' B and C, and B and C are then skipped.
            pOverlapOIDs = New ArrayList
            lHeadCount = 0
            While Not pDstrmFeat Is Nothing
                lHeadCount = lHeadCount + 1
                app.StatusBar.Message(0) = "Identifying overlapping flowpaths: processing feature " & lHeadCount & " of " & lFeatcount & "..."
                If Not pOverlapOIDs.Contains(pDstrmFeat.OID) Then
                    pRelOp2 = CType(pDstrmFeat.ShapeCopy, IRelationalOperator)
                    pFCursor2 = pConfig.SpatialQuery(pFClass, pDstrmFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, lCount)
                    pEvalFeat = pFCursor2.NextFeature
                    pRelOp2 = CType(pDstrmFeat.ShapeCopy, IRelationalOperator)

                    Do While Not pEvalFeat Is Nothing
                        If pDstrmFeat.OID <> pEvalFeat.OID Then
                            ' IRelationalOperator.Equals compares the shapes spatially, not the
                            ' object references.
                            If pRelOp2.Equals(pEvalFeat.ShapeCopy) Then
                                pOverlapOIDs.Add(pEvalFeat.OID)
                            End If

                        End If
                        pEvalFeat = pFCursor2.NextFeature
                    Loop
                    If Not pFCursor2 Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor2)
                        pFCursor2 = Nothing
                    End If
                End If
                pDstrmFeat = pFCursor.NextFeature
            End While

            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            pFCursor = pFClass.Search(Nothing, False)
            pDstrmFeat = pFCursor.NextFeature
            lDstrmFeat = 0
            ApConfig.Editor.StartEditing(pWS)
            ApConfig.Editor.StartOperation()
            pMouseCursor.SetCursor(2)
            app.StatusBar.Message(0) = "Removing overlapping flowpaths..."
            lHeadCount = 0
            ' Sixth pass deletes the marked features, saving every 500 deletions. Contains
            ' searches the ArrayList linearly for each feature.
            While Not pDstrmFeat Is Nothing
                lHeadCount = lHeadCount + 1
                app.StatusBar.Message(0) = "Removing overlapping flowpaths: processing feature " & lHeadCount & " of " & lFeatcount & "..."
                If pOverlapOIDs.Contains(pDstrmFeat.OID) Then
                    pDstrmFeat.Delete()
                    lDstrmFeat = lDstrmFeat + 1
                    If lDstrmFeat = 500 Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                        ApConfig.Editor.StartEditing(pWS)
                        ApConfig.Editor.StartOperation()
                        lDstrmFeat = 0
                    End If
                End If
                pDstrmFeat = pFCursor.NextFeature
            End While


            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
            pFCursor = Nothing
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            ' sCopiedFeats only gathers OIDs from failed path inserts. When it is empty the
            ' function returns Nothing, with no message.
            If sCopiedFeats <> "" Then
                sCopiedFeats = "Drainage line feature(s) could not be created for stream feature(s) with OID= " & sCopiedFeats & "."
                ComputeHydroRiver = sCopiedFeats
            End If

        Catch ex As Exception
            ' Only the batch that is still open is discarded; batches already saved at the 500
            ' marks stay in the data.
            If Not ApConfig.Editor Is Nothing Then
                If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(False)
                End If
            End If

            ComputeHydroRiver = ex.ToString

        Finally
            ' pNextDownCursor is set once the edit phase begins. This branch therefore also
            ' closes, without saving, an edit session left open by an early exit from the flow
            ' split loop.
            If Not pNextDownCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNextDownCursor)
                pNextDownCursor = Nothing
                If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(False)
                End If
            End If
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pFCursor2 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor2)
                pFCursor2 = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes the same value into HYDROID and GRIDID of every feature in the layer's class, taken
    ''' from a block of IDs requested up front from uniqueIdMgr with one ID per feature. All writes
    ''' happen in one edit operation that is saved at the end. On an exception the open edits are
    ''' discarded and the exception text is returned. Returns Nothing on success, or a message
    ''' naming a missing field; those field checks run before editing starts.
    ''' </summary>
    Public Shared Function PopulateHydroIDGridID(ByRef app As ESRI.ArcGIS.Framework.IApplication, _
                    ByRef apLayer As ApLayer, _
                    ByVal uniqueIdMgr As ApUniqueIDMgr.IApUIDGen) As String
        Dim pFeatureCursor As IFeatureCursor
        Dim pCRF0 As IFeature
        Dim oveXNumber() As Double
        Dim lOID, lcountTotal As Long
        Dim pMouseCursor As MouseCursor
        Dim pDclass As IDataset
        Dim pClass0 As IFeatureClass
        Dim lHydroID As Integer
        Dim llayer As IFeatureLayer
        Dim pWorkspace As IWorkspace
        Dim utils As New ApUtilsGen
        Dim pStatusBar As IStatusBar
        Dim pStepProg As IStepProgressor
        Dim startedEditing As Boolean = False
        Try
            llayer = CType(apLayer.pLayer, IFeatureLayer)
            pClass0 = llayer.FeatureClass
            pDclass = CType(pClass0, IDataset)
            pWorkspace = pDclass.Workspace
            lcountTotal = pClass0.FeatureCount(Nothing)

            ' oveXNumber is passed to GetUniqueIDs for the IDs. With no manager the array stays
            ' Nothing, so for a class with features the first assignment fails into the catch.
            If Not uniqueIdMgr Is Nothing Then
                ReDim oveXNumber(1)
                uniqueIdMgr.GetUniqueIDs(apLayer.Name, CType(pClass0, ITable), _
                                                         CInt(lcountTotal), oveXNumber, "HYDROID", "", "")

            End If

            ' report progress
            pStatusBar = app.StatusBar
            pStepProg = pStatusBar.ProgressBar
            pStepProg.Show()
            If lcountTotal > 0 Then
                pStepProg.MaxRange = CInt(lcountTotal)
                pStepProg.MinRange = 0
                pStepProg.StepValue = 1
                pStepProg.Position = 0
            End If
            pStepProg.Message = "Assigning HydroID for  " & pClass0.AliasName
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
            app.StatusBar.Message(0) = "Assigning HydroID .."
            lHydroID = pClass0.FindField("HYDROID")
            If lHydroID < 0 Then
                PopulateHydroIDGridID = "HYDROID could not be found"
                Exit Function
            End If
            Dim lGridID As Integer
            lGridID = pClass0.FindField("GRIDID")
            If lGridID < 0 Then
                PopulateHydroIDGridID = "GRIDID could not be found"
                Exit Function
            End If

            ' start editing
            utils.Try2RegisterAsVersioned(pDclass, True)
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            pFeatureCursor = pClass0.Search(Nothing, False)

            pCRF0 = pFeatureCursor.NextFeature
            lOID = 0
            While Not pCRF0 Is Nothing
                ' The k-th feature read by the cursor gets the k-th ID, so which feature receives
                ' which ID depends on cursor order.
                pCRF0.Value(lHydroID) = oveXNumber(CInt(lOID))
                pCRF0.Value(lGridID) = oveXNumber(CInt(lOID))

                pCRF0.Store()

                pCRF0 = pFeatureCursor.NextFeature
                pStepProg.Step()
                lOID = lOID + 1

                pStepProg.Message = "Assigning HydroID " & lOID & ".. Hit Esc to Cancel"
            End While

            pStepProg.Hide()

            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing

            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If
        Catch ex As Exception
            PopulateHydroIDGridID = ex.ToString
        Finally

            ' Releases the last feature object that was read, which is still set only when the
            ' loop stopped early.
            If Not pCRF0 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCRF0)
            End If
            pCRF0 = Nothing
            oveXNumber = Nothing
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' Editing is still on here only after a failure, since the success path has already
            ' saved and stopped; the unsaved edits are discarded.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
        End Try

    End Function
End Class

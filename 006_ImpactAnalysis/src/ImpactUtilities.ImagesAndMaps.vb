' Helpers used when building impact reports: lookups that find tables, feature classes and map
' layers by the last dot-separated part of their names, small text formatters, and an image
' pipeline. ExportView2Image drives that pipeline: it places a layer in a temporary map created by
' AddNewMap, renders the active view to a file through ExportActiveView, and scales the result
' with ResizeImage into a temp path from GetUniqueTempFileName. Most methods catch their own
' exceptions and report through message boxes or the log. On failure they return Nothing, False or
' an empty string instead of throwing.
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display

Partial Public Class ImpactUtilities

    ''' <summary>
    ''' Expands a compass abbreviation such as "NNE" into words ("NORTH NORTH EAST"). The match is
    ''' exact and case-sensitive, so "nne" or an unlisted code matches no Case and the function
    ''' returns Nothing, the default for String.
    ''' </summary>
    Public Shared Function GetWindDirection(ByVal WindDirection As String) As String

        Try
            Select Case WindDirection
                Case "E"
                    Return "EAST"
                Case "W"
                    Return "WEST"
                Case "N"
                    Return "NORTH"
                Case "S"
                    Return "SOUTH"

                Case "ENE"
                    Return "EAST NORTH EAST"
                Case "ESE"
                    Return "EAST SOUTH EAST"
                Case "NE"
                    Return "NORTH EAST"
                Case "NNE"
                    Return "NORTH NORTH EAST"
                Case "NNW"
                    Return "NORTH NORTH WEST"
                Case "NW"
                    Return "NORTH WEST"
                Case "SE"
                    Return "SOUTH EAST"
                Case "SSE"
                    Return "SOUTH SOUTH EAST"

                Case "SSW"
                    Return "SOUTH SOUTH WEST"
                Case "SW"
                    Return "SOUTH WEST"

                Case "WNW"
                    Return "WEST NORTH WEST"
                Case "WSW"
                    Return "WEST SOUTH WEST"

            End Select
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Reports through ApConfigBasic.ShowMsg when the table is missing or, unless bCheckRecordCount
    ''' is False, when it has no rows. It only reports and returns nothing to the caller. Any
    ''' exception raised while checking is swallowed by the empty Catch.
    ''' </summary>
    Public Shared Sub VerifyTable(ByVal pTable As ITable, ByVal sTable As String, Optional ByVal bCheckRecordCount As Boolean = True)
        Try
            If pTable Is Nothing Then
                ErrMsg = "Failed to find " & sTable & " table"
                ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
            End If

            If bCheckRecordCount Then
                If pTable.RowCount(Nothing) = 0 Then
                    ErrMsg = "Failed to find any record in " & sTable & " table"
                    ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only a string of exactly 10 characters is formatted. For example "0123456789" becomes "(012)
    ''' 345-6789" from the slices 0-3, 3-6 and 6-10. Any other length, or a Nothing argument whose
    ''' Length throws into the empty Catch, returns Nothing.
    ''' </summary>
    Public Shared Function FormatPhoneNumber(ByVal phoneNumber As String) As String
        Try
            If (phoneNumber.Length = 10) Then
                Dim primaryPhone As String = "(" + phoneNumber.Substring(0, 3) + ") " + phoneNumber.Substring(3, 3) + "-" + phoneNumber.Substring(6, 4)
                Return primaryPhone
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds a table in two passes. First it scans the workspace's top-level tables. If that finds
    ''' nothing, it falls back to OpenFeatureClass, so a feature class with the same name is also
    ''' returned as an ITable.
    ''' </summary>
    Shared Function OpenSDETable(ByVal pWorkspace As IWorkspace, ByVal TableName As String) As ITable

        Dim DsName() As String
        Dim EndDsItem As Integer
        Dim pDataset As IDataset
        Dim pEnumDataset As IEnumDataset

        Try


            ' A missing workspace returns Nothing before any enumeration; the later Catch also
            ' reads pWorkspace.PathName.
            If pWorkspace Is Nothing Then
                Return Nothing
            End If

            Dim pFeatWs As IFeatureWorkspace = pWorkspace

            Try
                'Iterate through all tables in the workspace
                pEnumDataset = pWorkspace.Datasets(esriDatasetType.esriDTTable)
                pDataset = pEnumDataset.Next
                While Not pDataset Is Nothing
                    ' Qualified names such as "OWNER.Customers" are split on "." and only the last
                    ' part, "Customers", is compared, ignoring case. This makes the owner or
                    ' database prefix irrelevant.
                    DsName = pDataset.Name.Split(".")
                    EndDsItem = DsName.Length
                    If StrComp(UCase(TableName), UCase(DsName(EndDsItem - 1)), vbTextCompare) = 0 Then
                        'Success!
                        Dim pTable As ITable = pDataset
                        ApConfigBasic.ShowMsg(TableName & " found while iterating through all tables in each dataset", MsgBoxStyle.OkOnly, "", False, -1L)
                        Return pTable
                    End If
                    pDataset = pEnumDataset.Next
                End While
            Catch ex As Exception
                ApConfigBasic.ShowMsg(TableName & " found while iterating through all tables in each dataset" & vbLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
            End Try

            Try


                ' Reached when no top-level table matched or the table scan threw. The result is
                ' returned whether or not it is Nothing.
                Dim pSWFC As IFeatureClass = OpenFeatureClass(pWorkspace, TableName)
                Dim pSWFT As ITable = pSWFC
                If Not pSWFT Is Nothing Then
                    ApConfigBasic.ShowMsg(TableName & " found while iterating through all feature classes in each feature dataset", MsgBoxStyle.OkOnly, "", False, -1L)
                Else
                    ApConfigBasic.ShowMsg(TableName & " not found using any methods!", MsgBoxStyle.OkOnly, "", False, -1L)
                End If
                Return pSWFT
            Catch ex As Exception

            End Try


        Catch ex As Exception
            MsgBox("Failed to find object " & TableName & vbLf & pWorkspace.PathName & vbLf & ex.ToString)
            Return Nothing
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Returns the single feature layer whose feature class alias, after its last ".", equals
    ''' sLayerDatabaseName, ignoring case. Top-level layers and the direct children of top-level
    ''' group layers are checked. Layers deeper inside nested groups are not reached.
    ''' </summary>
    Public Shared Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) As IFeatureLayer
        Try
            Dim iPos As Integer
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass As IFeatureClass
            Dim i As Integer
            Dim pLayer As ILayer
            Dim pGroupLayer As IGroupLayer
            Dim pCompositeLayer As ICompositeLayer
            Dim j As Integer
            Dim sTemp As String
            Dim arr() As String
            Dim pReturnFeatureLayer As IFeatureLayer
            Dim lCount As Integer = 0

            For i = 0 To map.LayerCount - 1
                pLayer = map.Layer(i)
                ' A group layer is expanded through ICompositeLayer, but only its immediate
                ' members are tested. The group itself then fails the IFeatureLayer test below.
                If TypeOf pLayer Is IGroupLayer Then
                    pGroupLayer = pLayer
                    pCompositeLayer = pGroupLayer
                    For j = 0 To pCompositeLayer.Count - 1
                        If TypeOf pCompositeLayer.Layer(j) Is IFeatureLayer Then
                            pFeatureLayer = pCompositeLayer.Layer(j)
                            pFeatureClass = pFeatureLayer.FeatureClass
                            ' Layers with a broken data source have no feature class and are
                            ' skipped, so they never count as a match.
                            If Not (pFeatureClass Is Nothing) Then
                                arr = pFeatureClass.AliasName.Split(".")
                                iPos = arr.GetLength(0) - 1
                                sTemp = arr(iPos)
                                If StrComp(UCase(sTemp), UCase(sLayerDatabaseName), vbTextCompare) = 0 Then
                                    pReturnFeatureLayer = pFeatureLayer
                                    ' Every match is counted rather than returned at once, so
                                    ' duplicates can be detected after the loop ends.
                                    lCount += 1
                                End If
                            End If

                        End If
                    Next

                End If

                If TypeOf pLayer Is IFeatureLayer Then
                    pFeatureLayer = pLayer
                    pFeatureClass = pFeatureLayer.FeatureClass
                    If Not (pFeatureClass Is Nothing) Then
                        arr = pFeatureClass.AliasName.Split(".")
                        iPos = arr.GetLength(0) - 1
                        sTemp = arr(iPos)
                        If StrComp(UCase(sTemp), UCase(sLayerDatabaseName), vbTextCompare) = 0 Then
                            pReturnFeatureLayer = pFeatureLayer
                            lCount += 1
                        End If
                    End If

                End If


            Next

            ' Two or more matches make the lookup ambiguous, so the user is told and Nothing is
            ' returned. With zero matches pReturnFeatureLayer was never assigned and is also
            ' Nothing.
            If lCount > 1 Then
                ApConfigBasic.ShowMsg("More than one layer with same feature class name found in the map. Please remove the layer(s) and try again!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "ReturnFeatureLayerByDatabaseName", False, -1L)
                pReturnFeatureLayer = Nothing
            End If

            Return pReturnFeatureLayer
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, True, -1L, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Searches in two passes. First it looks inside every feature dataset, then at the workspace's
    ''' top-level datasets of any type. It returns the first dataset whose last dot-separated name
    ''' part matches featureClassName, ignoring case, and that is an IFeatureClass. If neither pass
    ''' matches, it returns Nothing.
    ''' </summary>
    Shared Function OpenFeatureClass(ByVal workspace As IWorkspace, ByVal featureClassName As String) As IFeatureClass

        Dim dsName() As String
        Dim EndDsItem As Integer
        Dim pDataset As IDataset
        Dim pEnumDataset As IEnumDataset

        Try

            Dim pFeatWs As IFeatureWorkspace = workspace
            Dim pEnumDs As IEnumDataset
            'Iterate through all feature classes in each feature dataset
            pEnumDs = workspace.Datasets(esriDatasetType.esriDTFeatureDataset)
            Dim pdSet As IDataset = pEnumDs.Next
            While Not pdSet Is Nothing
                pEnumDataset = pdSet.Subsets
                pDataset = pEnumDataset.Next
                While Not pDataset Is Nothing
                    dsName = pDataset.Name.Split(".")
                    EndDsItem = dsName.Length
                    Try
                        Dim TableName2 As String = dsName(EndDsItem - 1)
                        ' Shows a message for every dataset visited, before the name comparison,
                        ' so each enumerated item produces a dialog.
                        ApConfigBasic.ShowMsg(featureClassName & "  : " & TableName2, MsgBoxStyle.OkOnly, "", False, -1L)
                    Catch ex As Exception
                    End Try
                    If StrComp(UCase(featureClassName), UCase(dsName(EndDsItem - 1)), vbTextCompare) = 0 Then
                        'Success!
                        If TypeOf (pDataset) Is IFeatureClass Then
                            Dim pFeatureClass As IFeatureClass = pDataset
                            Return pFeatureClass
                        End If
                    End If
                    pDataset = pEnumDataset.Next
                End While
                pdSet = pEnumDs.Next
            End While

            ' esriDTAny also enumerates feature datasets and tables at the top level. The
            ' IFeatureClass test below keeps only feature classes.
            pEnumDataset = workspace.Datasets(esriDatasetType.esriDTAny)
            pDataset = pEnumDataset.Next
            While Not pDataset Is Nothing
                dsName = pDataset.Name.Split(".")
                EndDsItem = dsName.Length
                Try
                    Dim TableName2 As String = dsName(EndDsItem - 1)
                    ApConfigBasic.ShowMsg(featureClassName & "  : " & TableName2, MsgBoxStyle.OkOnly, "", False, -1L)
                Catch ex As Exception
                End Try
                If StrComp(UCase(featureClassName), UCase(dsName(EndDsItem - 1)), vbTextCompare) = 0 Then
                    'Success!
                    If TypeOf (pDataset) Is IFeatureClass Then
                        Dim pFeatureClass As IFeatureClass = pDataset
                        Return pFeatureClass
                    End If
                End If
                pDataset = pEnumDataset.Next
            End While


        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, True, -1L, True)
            Return Nothing
        Finally
            ' Runs on every exit path, including the successful returns inside the loops.
            GC.WaitForPendingFinalizers()
        End Try

    End Function
    ''' <summary>
    ''' Renders the document's active view into a BMP file at the given path, whatever its
    ''' extension, clipped to VisibleBounds. It returns True when the export finishes and False on
    ''' any exception.
    ''' </summary>
    Public Shared Function ExportActiveView(ByVal pMxDoc As IMxDocument, ByVal sExportFileName As String, ByVal iOutputResolution As Integer, ByVal VisibleBounds As IEnvelope) As Boolean
        Try
            Dim pActiveView As IActiveView
            Dim pExport As ESRI.ArcGIS.Output.IExport
            Dim rect As tagRECT
            Dim hDC As Long
            Dim iScreenResolution As Integer
            Dim pPixelBoundsEnv As IEnvelope
            pActiveView = pMxDoc.ActiveView
            pExport = New ESRI.ArcGIS.Output.ExportBMP
            pExport.ExportFileName = sExportFileName
            iScreenResolution = 96
            ' The caller's resolution is overwritten, so both resolutions are 96 and the scale
            ' ratio is always 1. For example, an ExportFrame right edge of 800 gives 800 * (96 /
            ' 96) = 800 pixels.
            iOutputResolution = 96
            pExport.Resolution = iOutputResolution

            With rect
                .left = 0
                .top = 0
                .right = pActiveView.ExportFrame.right * (iOutputResolution / iScreenResolution)
                .bottom = pActiveView.ExportFrame.bottom * (iOutputResolution / iScreenResolution)
            End With


            pPixelBoundsEnv = New ESRI.ArcGIS.Geometry.Envelope
            ' The pixel bounds given to the exporter must match the rectangle passed to Output, or
            ' the drawing and the file size disagree.
            pPixelBoundsEnv.PutCoords(rect.left, rect.top, rect.right, rect.bottom)
            pExport.PixelBounds = pPixelBoundsEnv
            ' StartExporting yields the device context that Output draws into. FinishExporting
            ' writes the file, and Cleanup then releases the exporter's resources, so the three
            ' calls must keep this order.
            hDC = pExport.StartExporting()

            pActiveView.Output(hDC, pExport.Resolution, rect, VisibleBounds, Nothing)

            pExport.FinishExporting()
            pExport.Cleanup()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces the image file with a copy in which the colour of pixel (1,1) is transparent,
    ''' treating that pixel as background. It returns True on success and False, the Boolean
    ''' default, when anything throws.
    ''' </summary>
    Public Shared Function MakeBackgroundTransparent(ByVal sExportFileName As String) As Boolean
        Try
            Dim clBackColor As System.Drawing.Color
            Dim ourGreenBitMap As System.Drawing.Bitmap
            ' Copying into a new Bitmap inside Using releases the lock that Bitmap holds on its
            ' source file. Without that copy, the File.Delete below would fail.
            Using srcBitMap As New System.Drawing.Bitmap(sExportFileName)
                ourGreenBitMap = New System.Drawing.Bitmap(srcBitMap)
            End Using
            ' Every pixel sharing this exact colour becomes transparent, including any inside the
            ' map content itself.
            clBackColor = ourGreenBitMap.GetPixel(1, 1)

            ourGreenBitMap.MakeTransparent(clBackColor)

            If File.Exists(sExportFileName) Then File.Delete(sExportFileName)
            ourGreenBitMap.Save(sExportFileName)
            Return True
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Creates a map named sMapName, adds it to the document, and places a frame for it on the page
    ''' layout. It then makes the new map the active view and returns it. On failure it shows a
    ''' message and returns Nothing.
    ''' </summary>
    Public Shared Function AddNewMap(ByVal pMxDoc As IMxDocument, ByVal sMapName As String) As IMap
        Try

            Dim pMap As IMap
            Dim pMaps As IMaps

            pMaps = pMxDoc.Maps
            pMap = pMaps.Create()
            pMaps.Add(pMap)
            pMap.Name = sMapName
            ' Refreshes the table of contents so the newly added map is listed before its frame is
            ' built.
            pMxDoc.UpdateContents()

            'Add map data frame to the page layout
            Dim pMapFrame As IMapFrame
            pMapFrame = New MapFrame
            pMapFrame.Map = pMap
            Dim pElement As IElement
            pElement = pMapFrame
            Dim pElementProperties As IElementProperties
            pElementProperties = pElement
            pElementProperties.Name = sMapName

            'Add map frame to current page layout
            Dim pEnv As IEnvelope
            pEnv = New ESRI.ArcGIS.Geometry.Envelope
            ' The frame is given a fixed 5 by 5 envelope at the page origin, in page units.
            pEnv.PutCoords(0, 0, 5, 5)
            pElement.Geometry = pEnv
            Dim pGraphicsContainer As IGraphicsContainer
            pGraphicsContainer = pMxDoc.PageLayout
            ' The map only appears on the page once its frame element is in the layout's graphics
            ' container.
            pGraphicsContainer.AddElement(pMapFrame, 0)

            ' Switching the active view to the new map means a later ExportActiveView renders this
            ' map instead of the one the user was viewing.
            pMxDoc.ActiveView = pMap
            Return pMap
        Catch ex As Exception
            MsgBox("AddNewMap: " & ex.ToString, , "Generate Report")
        End Try
    End Function
    ''' <summary>
    ''' Scales the image so that the result's width in inches becomes newHeight, and saves it to a
    ''' new temp file. It returns that file's path, or "" on failure.
    ''' </summary>
    Public Shared Function ResizeImage(ByVal inputBitmapPath As String, ByVal dpiX As Integer, ByVal dpiY As Integer, ByVal newHeight As Single) As String

        Dim inputRaster As System.Drawing.Bitmap = Nothing
        Dim outputBitMap As System.Drawing.Bitmap = Nothing
        Dim drawing As System.Drawing.Graphics = Nothing
        Try

            inputRaster = New System.Drawing.Bitmap(inputBitmapPath)


            ' Pixel counts divided by dpi give the size in inches. At 96 dpi, a 960 by 480 image
            ' measures 10 by 5 inches.
            Dim imageWidth As Single = inputRaster.Width / dpiX
            Dim imageHeight As Single = inputRaster.Height / dpiY

            ' The ratio is taken against the width. Continuing the example, newHeight 5 / width 10
            ' gives 0.5, so the output is 480 by 240 pixels with the aspect ratio kept.
            Dim resizeRatio As Single = newHeight / imageWidth

            outputBitMap = New System.Drawing.Bitmap(CInt(inputRaster.Width * resizeRatio), CInt(inputRaster.Height * resizeRatio))

            drawing = System.Drawing.Graphics.FromImage(outputBitMap)
            drawing.DrawImage(inputRaster, 0, 0, outputBitMap.Width + 1, outputBitMap.Height + 1)


            Dim fileImageFullname As String = GetUniqueTempFileName("bmp")
            outputBitMap.Save(fileImageFullname)

            Return fileImageFullname
        Catch ex As Exception
            Return ""
        Finally
            ' All three GDI objects are disposed even when an exception occurs. This also releases
            ' the file lock that the input Bitmap holds.
            If drawing IsNot Nothing Then drawing.Dispose()
            If outputBitMap IsNot Nothing Then outputBitMap.Dispose()
            If inputRaster IsNot Nothing Then inputRaster.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a temp-folder path with the requested extension from the base name of a newly created
    ''' system temp file. For example "tmpA1B2.tmp" gives "tmpA1B2.bmp". The zero-byte .tmp file
    ''' made by GetTempFileName remains on disk, and the returned path does not exist yet.
    ''' </summary>
    Public Shared Function GetUniqueTempFileName(ByVal fileExtension As String) As String
        Dim uniqueFilename As String
        Dim tempFilename As String
        Try
            uniqueFilename = System.IO.Path.GetTempFileName()
            tempFilename = System.IO.Path.GetFileNameWithoutExtension(uniqueFilename)
            tempFilename = tempFilename + "." + fileExtension
            GetUniqueTempFileName = System.IO.Path.Combine(System.IO.Path.GetTempPath, tempFilename)
        Catch ex As Exception
            GetUniqueTempFileName = ""
        End Try
    End Function
    ''' <summary>
    ''' Produces a report image of one layer without changing the user's map. It builds a temporary
    ''' map holding only featLayer, exports and resizes the view, then restores m_map as the active
    ''' view and removes the temporary map.
    ''' </summary>
    Public Shared Function ExportView2Image(ByVal m_MxDoc As IMxDocument, ByVal m_map As IMap, ByVal featLayer As IFeatureLayer, ByVal ccResolution As Integer, ByVal pVisibleBounds As IEnvelope, ByVal ccImageFormat As String, ByVal oututImageSize As Single) As String

        Dim sImageFile As String
        Dim bRet As Boolean
        Dim iOutputResolution As Integer
        Try

            ' AddNewMap also makes TempMap the active view, which is what ExportActiveView
            ' renders.
            Dim pMapTemp As IMap = AddNewMap(m_MxDoc, "TempMap")

            ' The layer is forced visible so it is drawn in the export. This also changes the
            ' shared layer object's visibility for any other map that holds it.
            featLayer.Visible = True
            pMapTemp.AddLayer(featLayer)

            iOutputResolution = ccResolution
            ' ccImageFormat only sets the file extension, because ExportActiveView always writes
            ' BMP content.
            sImageFile = GetUniqueTempFileName(ccImageFormat)
            bRet = ExportActiveView(m_MxDoc, sImageFile, iOutputResolution, pVisibleBounds)

            ' ExportActiveView writes the image at 96 dpi whatever resolution is passed to it.
            Dim pNewFileName As String = ResizeImage(sImageFile, 96, 96, oututImageSize)

            ' The original map must be made active again before the temporary one is removed by
            ' its name.
            m_MxDoc.ActiveView = m_map

            RemoveMap(m_MxDoc, pMapTemp.Name)

            Return pNewFileName
        Catch ex As Exception
            MsgBox("ExportView2Image: " & ex.ToString, , "Generate Report")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the first feature where an integer field equals fieldValue, as a where clause like
    ''' "ID = 42". A missing layer or no matching row shows a message and returns Nothing through
    ''' Exit Function.
    ''' </summary>
    Public Shared Function SelectFeatureFromLayer(ByVal featLayer As IFeatureLayer, ByVal fieldName As String, ByVal fieldValue As Integer) As Object

        Dim featCursor As IFeatureCursor

        Try
            If featLayer Is Nothing Then
                MsgBox("Failed to get layer!", , "Impact Analysis")
                Exit Function
            End If

            Dim pFeature As IFeature
            Dim pQuReachFilter As IQueryFilter
            pQuReachFilter = New QueryFilter
            pQuReachFilter.WhereClause = fieldName & " = " & fieldValue
            ' A non-recycling cursor (False) gives features that stay valid after the cursor is
            ' released in Finally.
            featCursor = featLayer.Search(pQuReachFilter, False)

            pFeature = featCursor.NextFeature

            If pFeature Is Nothing Then
                MsgBox("Failed to get feature from " & featLayer.Name & " layer " & vbLf & "where " & fieldName & " = " & fieldValue, , "Impact Analysis")
                Exit Function
            End If

            Return pFeature
        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally runs after Exit Function as well, so the cursor's COM reference is released
            ' on every path.
            If featCursor IsNot Nothing Then
                Marshal.ReleaseComObject(featCursor)
                featCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Looks up the first feature by a text field. The value is quoted and any apostrophe is
    ''' doubled, so "St. John's" becomes 'St. John''s' and stays one SQL literal.
    ''' </summary>
    Public Shared Function SelectFeatureFromLayer(ByVal featLayer As IFeatureLayer, ByVal fieldName As String, ByVal fieldValue As String) As Object

        Dim featCursor As IFeatureCursor

        Try
            If featLayer Is Nothing Then
                MsgBox("Failed to get layer!", , "Impact Analysis")
                Exit Function
            End If

            Dim pFeature As IFeature
            Dim pQuReachFilter As IQueryFilter
            pQuReachFilter = New QueryFilter
            pQuReachFilter.WhereClause = fieldName & " = '" & Replace(fieldValue, "'", "''") & "'"
            featCursor = featLayer.Search(pQuReachFilter, False)

            pFeature = featCursor.NextFeature

            If pFeature Is Nothing Then
                MsgBox("Failed to get feature from " & featLayer.Name & " layer " & vbLf & "where " & fieldName & " = " & fieldValue, , "Impact Analysis")
                Exit Function
            End If

            Return pFeature
        Catch ex As Exception
            Return Nothing
        Finally
            If featCursor IsNot Nothing Then
                Marshal.ReleaseComObject(featCursor)
                featCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks up the first feature by a numeric field compared with a floating-point value.
    ''' </summary>
    Public Shared Function SelectFeatureFromLayer(ByVal featLayer As IFeatureLayer, ByVal fieldName As String, ByVal fieldValue As Double) As Object

        Dim featCursor As IFeatureCursor

        Try
            If featLayer Is Nothing Then
                MsgBox("Failed to get layer!", , "Impact Analysis")
                Exit Function
            End If

            Dim pFeature As IFeature
            Dim pQuReachFilter As IQueryFilter
            pQuReachFilter = New QueryFilter
            ' Invariant culture keeps the decimal point, so 1.5 is written as "1.5" even where the
            ' current culture would write "1,5" and split the where clause.
            pQuReachFilter.WhereClause = fieldName & " = " & fieldValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            featCursor = featLayer.Search(pQuReachFilter, False)

            pFeature = featCursor.NextFeature

            If pFeature Is Nothing Then
                MsgBox("Failed to get feature from " & featLayer.Name & " layer " & vbLf & "where " & fieldName & " = " & fieldValue, , "Impact Analysis")
                Exit Function
            End If

            Return pFeature
        Catch ex As Exception
            Return Nothing
        Finally
            If featCursor IsNot Nothing Then
                Marshal.ReleaseComObject(featCursor)
                featCursor = Nothing
            End If
        End Try
    End Function

End Class

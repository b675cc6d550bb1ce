Imports log4net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

<Microsoft.VisualBasic.ComClass("f207c43e-3691-49a6-8f49-c67d4446b717", "031c45b1-4db7-4acc-b236-5f0c747c8e5f", "460e4ed4-eb4e-453c-b144-28ef15c3cd82")> _
<ProgId("ApMapExporter.MapExporter")> _
Public Class MapExporter
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "f207c43e-3691-49a6-8f49-c67d4446b717"
    Public Const InterfaceId As String = "031c45b1-4db7-4acc-b236-5f0c747c8e5f"
    Public Const EventsId As String = "460e4ed4-eb4e-453c-b144-28ef15c3cd82"
#End Region

    ''' <summary>
    ''' Supplies a window handle for activating the template's views, since no application window
    ''' exists when the template is opened with MapReader. user32's desktop window can't be had
    ''' here: the handle is 0, as the stand-in application's hWnd.
    ''' </summary>
    Public Shared Function GetDesktopWindow() As IntPtr
        Return IntPtr.Zero
    End Function

    Protected Shared _log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' The license must be initialized before any ArcObjects object is created. The log4net
    ''' settings are watched, so edits to log4NetConfig.xml in the application folder apply without
    ''' a restart.
    ''' </summary>
    Public Sub New()
        ApConfigMapExp.InitializeAO()
        Dim fi As IO.FileInfo
        fi = New IO.FileInfo(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "log4NetConfig.xml")
        log4net.Config.XmlConfigurator.ConfigureAndWatch(fi)
    End Sub

    ''' <summary>
    ''' exports the map
    ''' </summary>
    ''' <param name="MxtFile">template file used for export,overrides the active mxtfile</param>
    ''' <param name="outputFile">the output file</param>
    ''' <param name="sMapLayers">the list of template and runtime vAlues for layers and their additional params, ex: "POI;c:\temp\test.shp;StrName LIKE 'T%'|BUILDING;c:\temp\test1.shp;True"</param>
    ''' <param name="sMapTexts">the list of template and runtime texts, ex: "$$PAGENUMBER;15|$$CURRENTDATE;JUL 23"</param>
    ''' <param name="sMapPictures">the map pictures ex: "Image_Bottom;C:\Temp\bottom.jpg;6739730;8568090;7456800;9546700|Image_Bottom2;C:\Temp\bottom.jpg;6739730;8568090;7456800;9546700"</param>
    ''' <param name="sMapExtent">the map extent. Ex: "345307;4929751;345877;4930287"  XMin; YMin; XMax; YMax</param>
    ''' <param name="ItemSep">the items list separator. Ex: "|"</param>
    ''' <param name="KVSep">the key;value pairs separator. Ex: "; "</param>
    ''' <param name="resolution">the export resolution in dpi, 56 is a good value</param>
    ''' <param name="ExtSpRef">the spatial reference of the map extent, used to reproject if needed</param>
    ''' <returns>A string with the export file or an error messsage</returns>
    ''' <remarks></remarks>
    Public Function ExportMap(ByVal MxtFile As String, ByVal outputFile As String, _
                              ByVal sMapLayers As String, ByVal sMapTexts As String, _
                              ByVal sMapPictures As String, ByVal sMapExtent As String, _
                              Optional ByVal ItemSep As String = ApConfigMapExp.K_ItemSep, _
                              Optional ByVal KVSep As String = ApConfigMapExp.K_KVSep, _
                              Optional ByVal resolution As Integer = 60, _
                              Optional ByVal ExtSpRef As ISpatialReference = Nothing, _
                              Optional ByVal pMxDoc As IMxDocument = Nothing) As String
        Dim sRes As String
        Dim cMapLayers As ApParams = Nothing, cMapTexts As ApParams = Nothing, cMapPictures As ApParams = Nothing
        Try
            ' Empty separators fall back to "|" and ";". Split treats every character of a
            ' separator as a delimiter, so "; " splits on both the semicolon and the space.
            If ItemSep = "" Then ItemSep = ApConfigMapExp.K_ItemSep
            If KVSep = "" Then KVSep = ApConfigMapExp.K_KVSep

            Dim lstParams() As String
            Dim i As Integer
            ' Only the layer names are uppercased. Paths, filters and where clauses keep their
            ' case. Template names are matched case-insensitively anyway.
            lstParams = sMapLayers.Split(ItemSep.ToCharArray)
            cMapLayers = New ApParams
            For i = 0 To lstParams.Length - 1
                Dim sarrStuff() As String, sParamName As String
                Dim sParamRuntimeValue As String, sParamAdditionalParams As String
                Dim sShowSelected As String, cAp As ApParam
                sParamName = lstParams(i)

                sarrStuff = sParamName.Split(KVSep.ToCharArray)
                ' Items with fewer than two parts are skipped, including the single empty item
                ' from an empty list. The third part is the definition expression, and the fourth
                ' is the selection clause only when there are exactly four parts.
                If sarrStuff.Length >= 2 Then
                    sParamName = sarrStuff(0).ToUpper
                    sParamRuntimeValue = sarrStuff(1)
                    cAp = New ApParam
                    cAp.Name = sParamName
                    cAp.TemplateValue = sParamName
                    cAp.RuntimeValue = sParamRuntimeValue
                    cAp.ShowSelected = ""
                    If sarrStuff.Length >= 3 Then
                        sParamAdditionalParams = sarrStuff(2)
                        cAp.AdditionalParams = sParamAdditionalParams
                        If sarrStuff.Length = 4 Then
                            sShowSelected = sarrStuff(3)
                            cAp.ShowSelected = sShowSelected
                        End If
                    End If
                    ' A repeated layer name makes Add throw, which aborts the whole call and
                    ' returns the exception message.
                    cMapLayers.Add(sParamName, cAp)
                End If
            Next
            ' Texts keep their case and need exactly two parts, so a replacement containing a
            ' separator character is dropped.
            If sMapTexts <> "" Then
                lstParams = sMapTexts.Split(ItemSep.ToCharArray)
                cMapTexts = New ApParams
                For i = 0 To lstParams.Length - 1
                    Dim sarrStuff() As String, sParamName As String
                    Dim sParamRuntimeValue As String
                    Dim cAp As ApParam
                    sParamName = lstParams(i)

                    sarrStuff = sParamName.Split(KVSep.ToCharArray)
                    If sarrStuff.Length = 2 Then
                        sParamName = sarrStuff(0)
                        sParamRuntimeValue = sarrStuff(1)
                        cAp = New ApParam
                        cAp.Name = sParamName
                        cAp.TemplateValue = sParamName
                        cAp.RuntimeValue = sParamRuntimeValue
                        cMapTexts.Add(sParamName, cAp)
                    End If
                Next
            End If
            ' Pictures need exactly six parts: name, image path, then XMin, YMin, XMax and YMax of
            ' the element's envelope on the layout.
            If sMapPictures <> "" Then
                lstParams = sMapPictures.Split(ItemSep.ToCharArray)
                cMapPictures = New ApParams
                For i = 0 To lstParams.Length - 1
                    Dim sarrStuff() As String, sParamName As String
                    Dim sParamRuntimeValue As String
                    Dim sXMin As String, sYMin As String, sXMax As String, sYMax As String
                    Dim cAp As ApParam
                    sParamName = lstParams(i)

                    sarrStuff = sParamName.Split(KVSep.ToCharArray)
                    If sarrStuff.Length = 6 Then
                        sParamName = sarrStuff(0)
                        sParamRuntimeValue = sarrStuff(1)
                        sXMin = sarrStuff(2)
                        sYMin = sarrStuff(3)
                        sXMax = sarrStuff(4)
                        sYMax = sarrStuff(5)
                        cAp = New ApParam
                        cAp.Name = sParamName
                        cAp.TemplateValue = sParamName
                        cAp.RuntimeValue = sParamRuntimeValue
                        cAp.XMin = sXMin
                        cAp.YMin = sYMin
                        cAp.XMax = sXMax
                        cAp.YMax = sYMax
                        cMapPictures.Add(sParamName, cAp)
                    End If
                Next
            End If
            Dim pMapExt As IEnvelope
            pMapExt = Nothing
            ' The extent is split on the key/value separator, not the item separator. Fewer than
            ' four parts or any unparsable number leaves the template extent unchanged instead of
            ' failing. TryParse uses the current culture's decimal separator.
            If sMapExtent IsNot Nothing AndAlso sMapExtent.Trim <> "" Then
                'interogare
                lstParams = sMapExtent.Split(KVSep.ToCharArray)
                Dim dblXMin As Double, dblXMax As Double, dblYMin As Double, dblYMax As Double
                Try
                    If Not Double.TryParse(lstParams(0), dblXMin) Then
                        pMapExt = Nothing
                        GoTo FIN_Ext
                    End If
                    If Not Double.TryParse(lstParams(1), dblYMin) Then
                        pMapExt = Nothing
                        GoTo FIN_Ext
                    End If
                    If Not Double.TryParse(lstParams(2), dblXMax) Then
                        pMapExt = Nothing
                        GoTo FIN_Ext
                    End If
                    If Not Double.TryParse(lstParams(3), dblYMax) Then
                        pMapExt = Nothing
                        GoTo FIN_Ext
                    End If
                    pMapExt = New EnvelopeClass
                    With pMapExt
                        .XMin = dblXMin
                        .YMin = dblYMin
                        .XMax = dblXMax
                        .YMax = dblYMax
                    End With
                Catch ex As Exception
                    pMapExt = Nothing
                End Try
            End If
FIN_Ext:
            ' Errors inside the other overload are logged there, and the output path is still
            ' returned. Only exceptions raised while parsing here come back as a message.
            sRes = ExportMap(MxtFile, outputFile, cMapLayers, cMapTexts, cMapPictures, _
                             pMapExt, resolution, ExtSpRef, pMxDoc)
        Catch ex As Exception
            sRes = ex.Message
            _log.Error(Me.GetType.ToString, ex)
        End Try
        Return (sRes)
    End Function

    ''' <summary>
    ''' exports the map
    ''' </summary>
    ''' <param name="MxtFile">template file used for export,overrides the active mxtfile</param>
    ''' <param name="outputFile">the output file</param>
    ''' <param name="cMapLayers">the list of template and runtime vAlues for layers and their additional params</param>
    ''' <param name="cMapTexts">the list of template and runtime texts</param>
    ''' <param name="cMapPictures">the map pictures</param>
    ''' <param name="pExt">the map extent</param>
    ''' <param name="resolution">the export resolution in dpi, 56 is a good value</param>
    ''' <param name="ExtSpRef">the spatial reference of the map extent, used to reproject if needed</param>
    ''' <returns>A string with the export file or an error messsage</returns>
    ''' <remarks></remarks>
    Public Function ExportMap(ByVal MxtFile As String, _
                              ByVal outputFile As String, ByVal cMapLayers As ApParams, _
                              ByVal cMapTexts As ApParams, ByVal cMapPictures As ApParams, _
                              Optional ByVal pExt As IEnvelope = Nothing, _
                              Optional ByVal resolution As Integer = 96, _
                              Optional ByVal ExtSpRef As ISpatialReference = Nothing, _
                              Optional ByVal pMxDoc As IMxDocument = Nothing) As String
        Dim pMapReader As MapReader = Nothing 'api reads teh Mxd file
        Dim pExporter As IExport = Nothing 'the export object
        Dim ticks = DateTime.Now.Ticks 'to calculate the total processing time
        Dim pLayer As ILayer = Nothing
        Dim pInputDataset As IDataset = Nothing
        Dim pPageLayout As IPageLayout
        Dim pRasterDataset As IRasterDataset = Nothing
        Dim pFLayer As IFeatureLayer = Nothing
        Dim pRLayer As IRasterLayer = Nothing
        Dim pActiveView As IActiveView
        Dim pMap As IMap
        Dim lLayerCount As Integer
        Dim pParam As ApParam = Nothing

        Try
            '  get a helper object
            Dim gpUtil As IGPUtilities = New GPUtilities
            ' When a document is supplied, MxtFile is ignored and the document's own page layout
            ' and focus map are changed in place. Nothing is reverted afterwards.
            If pMxDoc Is Nothing Then
                If Not IO.File.Exists(MxtFile) Then
                    Throw New Exception(String.Format("Cannot find the MxtFile. Full path is: {0}", MxtFile))
                End If

                'open the template file and get the first (or default) map layout and map.
                'use map reader
                pMapReader = New MapReader
                pMapReader.Open(MxtFile)

                'activate the active view to workaround a bug in Desktop 9.2 with the Lyr file format
                Dim iappHwd As Integer
                iappHwd = GetDesktopWindow.ToInt32
                CType(pMapReader.PageLayout, IActiveView).Activate(iappHwd)


                ' Every map is activated, but only the first one gets layer replacement and the
                ' new extent.
                For ic As Integer = 0 To pMapReader.MapCount - 1
                    CType(pMapReader.Map(ic), IActiveView).Activate(iappHwd)
                Next


                pPageLayout = pMapReader.PageLayout
                pMap = pMapReader.Map(0)

            Else
                pPageLayout = pMxDoc.PageLayout
                pMap = pMxDoc.FocusMap
            End If

            ' Only top-level layers are visited, so layers inside a group layer are never matched.
            lLayerCount = pMap.LayerCount
            If lLayerCount > 0 Then
                Dim icountlayer As Integer
                For icountlayer = 0 To lLayerCount - 1
                    ' A failure on one layer is swallowed so the remaining layers are still
                    ' processed.
                    Try

                        pLayer = pMap.Layer(icountlayer)
                        'parametrii pentru layer
                        If cMapLayers IsNot Nothing Then
                            ' Matched first by layer name, then by feature class alias name, both
                            ' case-insensitively.
                            pParam = cMapLayers.GetApParamByTemplateValue(pLayer.Name)

                            If pParam Is Nothing AndAlso TypeOf pLayer Is IFeatureLayer Then
                                'din nume layer nu am extras sursa noua- incerca din nume clasa de intitate
                                pFLayer = CType(pLayer, IFeatureLayer)
                                ' If the layer has no feature class, reading AliasName throws and
                                ' the layer is skipped.
                                pParam = cMapLayers.GetApParamByTemplateValue(pFLayer.FeatureClass.AliasName)
                            End If

                            If pParam IsNot Nothing Then
                                Try
                                    If TypeOf pLayer Is IFeatureLayer Then
                                        pInputDataset = Nothing
                                        Try
                                            ' RuntimeValue is a dataset path string resolved by
                                            ' GPUtilities. A failed open shows a modal message
                                            ' box, which waits for a user before processing
                                            ' continues.
                                            pInputDataset = CType(gpUtil.OpenFeatureClassFromString(pParam.RuntimeValue), IDataset)
                                        Catch ex As Exception
                                            MsgBox("Cannot open feature class from string " & pParam.RuntimeValue)
                                        End Try
                                        If pInputDataset Is Nothing Then GoTo LAYERS_LOOP_END

                                        'schimba sursa pentru layer daca exista valoare pentru sursa
                                        pFLayer = CType(pLayer, IFeatureLayer)
                                        pFLayer.FeatureClass = CType(pInputDataset, IFeatureClass)
                                        ' add filter
                                        If pParam.AdditionalParams <> "" Then
                                            ' A non-empty filter replaces the template's
                                            ' definition expression. An empty one keeps it.
                                            Dim pfLayerDef As IFeatureLayerDefinition = CType(pFLayer, IFeatureLayerDefinition)
                                            pfLayerDef.DefinitionExpression = pParam.AdditionalParams
                                        End If
                                        'SHOW SELECT
                                        If pParam.ShowSelected <> "" Then
                                            Dim pQFil As IQueryFilter = New QueryFilter
                                            pQFil.WhereClause = pParam.ShowSelected
                                            Dim pFSelection As IFeatureSelection
                                            pFSelection = CType(pFLayer, IFeatureSelection)

                                            ' The result replaces any existing selection, and
                                            ' SelectionChanged reports the new selection to the
                                            ' layer.
                                            pFSelection.SelectFeatures(pQFil, esriSelectionResultEnum.esriSelectionResultNew, False)
                                            pFSelection.SelectionChanged()
                                        End If
                                        ' refresh the view to display the changes
                                        pActiveView = CType(pMap, IActiveView)
                                        pActiveView.Refresh()
                                        GoTo LAYERS_LOOP_END
                                    End If

                                    ' Raster layers use only RuntimeValue, and the filter and
                                    ' selection parts are ignored. If the dataset cannot be
                                    ' opened, the error surfaces in the message box below.
                                    If TypeOf pLayer Is IRasterLayer Then
                                        ' open the new layer's data source
                                        pRasterDataset = gpUtil.OpenRasterDatasetFromString(pParam.RuntimeValue)

                                        ' The layer is rebuilt from the new dataset's default
                                        ' raster, keeping the same layer object in the map.
                                        pRLayer = CType(pLayer, IRasterLayer)
                                        ' create a new layer with the raster dataset and do the data source replacement

                                        pRLayer.CreateFromRaster(pRasterDataset.CreateDefaultRaster)

                                        GoTo LAYERS_LOOP_END
                                    End If
LAYERS_LOOP_END:
                                Catch ex As Exception
                                    MsgBox("Error: " & ex.ToString)
                                End Try
                            End If
                        End If
                    Catch
                    End Try

                Next
            End If
            Dim pGraphicsContainer As IGraphicsContainer
            Dim pElement As IElement
            pGraphicsContainer = CType(pPageLayout, IGraphicsContainer)
            pGraphicsContainer.Reset()
            pElement = pGraphicsContainer.Next


            'parametrii pentru picture
            If cMapPictures IsNot Nothing AndAlso cMapPictures.Count > 0 Then
                CType(pGraphicsContainer, IGraphicsContainerSelect).UnselectAllElements()

                ' For each picture, the first layout element with the same name (trimmed,
                ' case-insensitive) is removed, then the new picture is added under that name. An
                ' empty image path, or an image that fails to load, only removes the template
                ' element.
                For Each sKey As String In cMapPictures.Keys
                    Dim sWheareClaus As String
                    Dim pElementProp As IElementProperties
                    Dim _name As String
                    pGraphicsContainer = CType(pPageLayout, IGraphicsContainer)
                    pGraphicsContainer.Reset()
                    pElement = pGraphicsContainer.Next
                    While Not pElement Is Nothing
                        pElementProp = CType(pElement, IElementProperties)
                        _name = pElementProp.Name
                        If Trim(UCase(_name)) = Trim(UCase(sKey)) Then
                            pGraphicsContainer.DeleteElement(pElement)
                            Exit While
                        End If
                        pElement = pGraphicsContainer.Next
                    End While
                    pParam = cMapPictures(sKey)

                    If pParam IsNot Nothing Then
                        sWheareClaus = pParam.RuntimeValue
                        If sWheareClaus <> "" Then
                            Try
                                pElement = GetJpeg(sWheareClaus)
                            Catch ex As Exception
                                _log.Error(Me.GetType.ToString, ex)
                                pElement = Nothing
                            End Try
                            If Not pElement Is Nothing Then
                                pElementProp = CType(pElement, IElementProperties)
                                pElementProp.Name = sKey
                                Dim pEnv As IEnvelope
                                pEnv = New EnvelopeClass
                                ' CDbl uses the current culture. A non-numeric corner throws and
                                ' aborts the whole export.
                                pEnv.PutCoords(CDbl(pParam.XMin), CDbl(pParam.YMin), CDbl(pParam.XMax), CDbl(pParam.YMax))
                                pElement.Geometry = pEnv
                                pGraphicsContainer.AddElement(pElement, 0)
                                CType(pGraphicsContainer, IGraphicsContainerSelect).SelectElement(pElement)
                            End If

                        End If

                    End If

                Next


                ' Every added picture is selected and sent behind the other layout elements.
                Dim pGraphicsContainerSelect As IGraphicsContainerSelect
                pGraphicsContainerSelect = CType(pGraphicsContainer, IGraphicsContainerSelect)
                If pGraphicsContainerSelect.ElementSelectionCount > 0 Then
                    Dim pEnumElement As IEnumElement = pGraphicsContainerSelect.SelectedElements
                    pGraphicsContainer.SendToBack(pEnumElement)
                End If
            End If

            'parametrii pentru text
            pGraphicsContainer.Reset()
            pElement = pGraphicsContainer.Next
            Dim pTextElement As ITextElement
            Dim sVariableText As String  'text; valoarea trebuie notificata in configmsg

            ' Every text element is checked, not only the first. Its full text is compared with
            ' the keys, then its element name, so a placeholder can be found by either.
            If cMapTexts IsNot Nothing AndAlso cMapTexts.Count > 0 Then

                While Not pElement Is Nothing
                    Try
                        If TypeOf pElement Is ITextElement Then
                            pTextElement = CType(pElement, ITextElement)
                            sVariableText = pTextElement.Text()
                            pParam = cMapTexts.GetApParamByTemplateValue(sVariableText)
                            If pParam Is Nothing Then
                                Dim pElementProp As IElementProperties
                                Dim _name As String
                                pElementProp = CType(pElement, IElementProperties)
                                _name = pElementProp.Name

                                sVariableText = _name
                                pParam = cMapTexts.GetApParamByTemplateValue(sVariableText)
                            End If
                            ' The whole text is replaced, so a template value must be the
                            ' element's entire text, not part of it.
                            If pParam IsNot Nothing Then pTextElement.Text = pParam.RuntimeValue

                        End If

                    Catch ex As Exception
                    End Try
                    pElement = pGraphicsContainer.Next
                End While
            End If

            If Not pExt Is Nothing Then

                pActiveView = CType(pMap, IActiveView)
                ' Make sure that the corner coordinates of the specified envelope are defined in the dame 
                ' coordinate system as the data frame. If this is not true then we need to do some clean-up.
                If Not pMap.SpatialReference Is Nothing And Not ExtSpRef Is Nothing Then
                    'proiectez numai daca sunt diferite
                    If pMap.SpatialReference.Name <> ExtSpRef.Name Then
                        ' Reprojection happens only when both references are set and their names
                        ' differ. Project changes the caller's envelope in place.
                        pExt.SpatialReference = ExtSpRef
                        pExt.Project(pMap.SpatialReference)
                    End If
                End If

                pActiveView.Extent = pExt
                pActiveView.Refresh()
            End If

            ' Only negative values are replaced. Zero is passed through to the exporter.
            If resolution < 0 Then
                resolution = 96
            End If
            ' A path with neither ":" nor a double backslash, nor a leading "/", is treated as
            ' relative and prefixed with the application path, so "out\map.pdf" is placed under
            ' that path.
            If outputFile.IndexOf(":") < 0 And outputFile.IndexOf("\\") < 0 And Not outputFile.StartsWith("/") Then
                outputFile = ApConfigBasic.getAppPath & outputFile
            End If
            ' The format comes from the extension, and an unknown one throws before any file is
            ' written.
            pExporter = getExporter(outputFile, resolution)

            Dim outPs As tagRECT
            outPs = New tagRECT
            outPs.left = 0
            outPs.top = 0
            ' The export frame is scaled from 96 dpi to the target resolution. For example, a 960
            ' x 720 frame at 300 dpi gives 3000 x 2250 pixels.
            outPs.right = CType(CType(pPageLayout, IActiveView).ExportFrame.right * (pExporter.Resolution / 96), Integer)
            outPs.bottom = CType(CType(pPageLayout, IActiveView).ExportFrame.bottom * (pExporter.Resolution / 96), Integer)
            Dim envir As IEnvelope = New EnvelopeClass
            envir.PutCoords(outPs.left, outPs.top, outPs.right, outPs.bottom)

            pExporter.PixelBounds = envir
            ' In order to export the graphic, you must first call the StartExporting method of the export object.
            ' This will return a handle to a device context (HDC) which can be used in the call to the Output method of the data frame.

            Dim hDC As Integer
            hDC = pExporter.StartExporting
            CType(pPageLayout, IActiveView).Output(hDC, Convert.ToInt32(pExporter.Resolution), outPs, Nothing, Nothing)

            ' Clean up the export object device context
            pExporter.FinishExporting()
            pExporter.Cleanup()

        Catch ex As Exception
            _log.Error(Me.GetType.ToString, ex)
        Finally
            ' Runs on success and failure. It releases the exporter and, when the template was
            ' opened here, closes the MapReader. A supplied document is left open.
            If Not pExporter Is Nothing Then
                Try
                    pExporter.FinishExporting()
                Catch
                Finally
                    pExporter.Cleanup()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pExporter)
                    pExporter = Nothing
                End Try
            End If
            If Not pMapReader Is Nothing Then
                pMapReader.Close()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pMapReader)
                pMapReader = Nothing
            End If
            'this line may help in unloading the maps necessary for this operation, and save
            'some ram!!!

            System.GC.Collect()

            ' DateTime ticks are 100 ns, so 10,000,000 ticks make one second.
            _log.Info(ApConfigBasic.getDSMsg(ticks, -1, 10000000, "0.00", "s"))
        End Try

        ' Returns the resolved output path even when the export failed. Failures show only in the
        ' log.
        Return outputFile
    End Function

    ''' <summary>
    ''' A dot is prepended unless the format starts with one, so "pdf" and ".pdf" both give
    ''' "&lt;guid&gt;.pdf".
    ''' </summary>
    Private Function getUniqueName(ByVal format As String) As String
        If format.IndexOf(".") <> 0 Then
            format = "." & format
        End If
        Dim sPath = System.Guid.NewGuid.ToString & format
        Return (sPath)
    End Function

    Private Function getExporter(ByVal outputFile As String, _
                                  ByVal resolution As Integer) As IExport

        Dim pExport As IExport = Nothing
        'dimmi formatul
        Dim sExtension As String = IO.Path.GetExtension(outputFile)

        ' The match is case-sensitive and exact, so ".PDF", ".jpeg" or ".tiff" are rejected.
        Select Case sExtension
            Case ".jpg"
                pExport = New ExportJPEG
            Case ".pdf"
                pExport = New ExportPDF
            Case ".svg"
                pExport = New ExportSVG
            Case ".png"
                pExport = New ExportPNG
            Case ".ps"
                pExport = New ExportPS
            Case ".tif"
                pExport = New ExportTIFF
            Case ".bmp"
                pExport = New ExportBMP
            Case ".gif"
                pExport = New ExportGIF
            Case ".ai"
                pExport = New ExportAI
            Case Else
                Throw New Exception("format not recognized")
        End Select
        pExport.ExportFileName = outputFile
        pExport.Resolution = resolution
        Return pExport
    End Function

    ''' <summary>
    ''' The element has no name or geometry yet, and the caller sets both before adding it.
    ''' </summary>
    Public Function GetJpeg(ByVal sPath As String) As IElement 'inserarea jpegului
        Dim pBasicRasterPicture As IRasterPicture
        pBasicRasterPicture = New BasicRasterPicture
        Dim pBmpPictureElement As IOlePictureElement
        pBmpPictureElement = New BmpPictureElement
        pBmpPictureElement.ImportPicture(CType(pBasicRasterPicture.LoadPicture(sPath), stdole.IPictureDisp))
        Dim pElement As IElement
        pElement = CType(pBmpPictureElement, IElement)
        GetJpeg = pElement
    End Function
End Class

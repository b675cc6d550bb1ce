' Adds an ArcMap command that fills only the DEM sinks whose drainage area is at or below a
' user-given limit, leaving larger closed depressions unfilled. OnCreate sets captions and a help
' topic. OnClick reads the focus map and active view, requires a saved document and a Spatial
' Analyst license, and then calls SinkPreScreenWp. The wrapper has the framework resolve the
' RawDEM input and the PreFillDEM and Sink outputs, and passes them to SinkPreScreenWk. That
' worker shows the area dialog, derives sinks and their watersheds, and writes the filled DEM,
' plus a screened sink grid when some watershed exceeds the limit. SinkPreScreenWk relies on
' m_app, m_map, m_activeview and m_mousecursor set by OnCreate and OnClick, so it must run after
' both.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApHydro
Imports ApFramework9

Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing

<ComClass(SinkPreScreen.ClassId, SinkPreScreen.InterfaceId, SinkPreScreen.EventsId)> _
Public Class SinkPreScreen
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "GUID"
    ''' <summary>
    ''' These COM identities are passed to the ComClass attribute; a changed value registers as a
    ''' different command.
    ''' </summary>
    Public Const ClassId As String = "56e3226e-8f48-43e9-81c5-07dffcee5bff"
    Public Const InterfaceId As String = "a46b644b-81c7-4fc4-8119-cf40ed4b3605"
    Public Const EventsId As String = "0b2ce27f-b172-47ae-9f58-e4fab0952ad9"
#End Region

#Region "Class level variable"
    ''' <summary>
    ''' Cached ArcMap objects: m_app and m_doc come from the hook in OnCreate, while m_map and
    ''' m_activeview are refreshed on every click and later used by the worker.
    ''' </summary>
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeview As IActiveView
    Dim m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Created in OnCreate with the "ApN" key and used only to add the output rasters to the map.
    ''' </summary>
    Dim m_apConfigHydro As ApConfigHydro
    Dim m_utilsGen As New ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Compiled help path built in OnCreate and handed to the framework dialog through the
    ''' parameter collection.
    ''' </summary>
    Dim m_helpTopic As String

#End Region

#Region "Class public property"


#End Region

#Region "Class constructor and destructor"

    Sub New()
        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, _
                MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class under the ArcMap commands component category so it appears in the
    ''' Customize dialog; Unreg removes it.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Overridden ApCommand Methods"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap hook initialises the command; any other host leaves m_app Nothing, so
            ' a later OnClick fails inside its Try and shows the activation warning.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = m_app.Document
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                m_caption = "Sink Prescreening"
                m_category = "ArcHydroNet" 'localizable text 
                m_message = "Sink Prescreening"
                m_toolTip = "Sink Pre-screening"
                m_name = "Sink Prescreening"
                m_helpFile = ApConfig.helpFileName
                m_helpID = 196
                ' The help topic is read from the framework configuration for the SinkPreScreen
                ' function and falls back to the caption when empty.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), "SinkPreScreen", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' For example, an empty config value gives "Sink Prescreening", which becomes
                ' "::/ARCHYDRO_rtf/Sink_Prescreening".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim bDocSaved As Boolean
        Try
            ' The document and focus map are read again on each click, so the command acts on
            ' whichever map is active at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            bDocSaved = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption)
            ' An unsaved document ends the click quietly after IsDocumentSaved has shown its own
            ' prompt.
            If Not bDocSaved Then Exit Sub
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' Zero means not silent, so the wrapper will show the worker's result text in a
            ' message box.
            SinkPreScreenWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
#End Region

#Region "wrapper function for ArcGIS tool all require the following block"
    Private Sub SinkPreScreenWp(ByVal silent As Integer)
        Try
            ' Without the framework's program manager none of the layer or config calls below can
            ' run.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim pLayers As New ApLayers
            ' build layers collections for this operation
            Dim pApLayer As ApLayer
            ' RawDEM is the one required input; PreFillDEM and Sink are outputs created with
            ' no-overwrite semantics, and their TagNames are how the worker finds them again.
            pApLayer = pLayers.Create("RawDEM", True, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite)
            pLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = pLayers.Create("PreFillDEM", False, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite)
            pLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = pLayers.Create("Sink", False, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite)
            pLayers.Add(pApLayer, pApLayer.TagName)

            ' Carries the dialog title, help file and topic, map name and config node that
            ' GetApLayersByCollection needs; the keys are resource strings from the framework.
            Dim aplayers1 As ApFramework9.dCollection = New ApFramework9.dCollection

            aplayers1.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            aplayers1.Add(ApConfigBasic.getAppPath() & _
                ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            aplayers1.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            aplayers1.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            aplayers1.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            'tool specific parameters

            aplayers1.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' load layers into collections ready for processing
            aplayers1 = ApConfig.apProgMgr.GetApLayersByCollection(pLayers, aplayers1)
            Dim sMsg As String
            Dim oError As ApError
            If aplayers1 Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                Dim ex As New System.ApplicationException(sMsg)
                Throw ex
            Else
                ' A valid result holds the resolved layers at index 0 and, when resolution failed,
                ' an ApError at index 1.
                pLayers = aplayers1.GetValue(0)
                If pLayers Is Nothing Then
                    oError = aplayers1.GetValue(1)
                    If Not oError Is Nothing Then
                        sMsg = "Problem with input themes.  Operation cancelled!"
                        ' ApCancel ends the command without a message. Any other
                        ' framework error is thrown again with its text. When neither layers nor
                        ' an error come back, nothing happens.
                        If oError.Number <> ApErrorCode.ApCancel Then
                            sMsg = oError.toString & " " & sMsg
                            Dim ex As New System.ApplicationException(sMsg)
                            Throw ex
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' An empty resolved collection means the user picked nothing usable, so it is
                    ' reported as an error instead of running the worker.
                    If pLayers.Count = 0 Then
                        sMsg = "Problem with input layers,Operation cancelled!"
                        Dim ex As New System.ApplicationException(sMsg)
                        Throw ex
                    Else
                        Dim stemp As String
                        stemp = SinkPreScreenWk(pLayers, m_caption)
                        ' The worker returns an empty string only on its silent early exit; a
                        ' nonzero silent flag also suppresses the message.
                        If stemp <> "" Then
                            If silent = 0 Then
                                MsgBox(stemp, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, m_caption)
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Every failure above, including the thrown ApplicationExceptions, ends up here as a
            ' single message box titled with the method name.
            MsgBox(ex.Message, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "SinkPreScreenWp")
        End Try
    End Sub

#End Region

#Region "Workspace function for ArcGIS command line and Python won't require the following block"
    ''' <summary>
    ''' Returns a status text instead of throwing: early-exit reasons, the prefilled count, or the
    ''' full exception text from the Catch block.
    ''' </summary>
    Function SinkPreScreenWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim strMsg As String
        Dim strVatMsg As String
        Dim PreScreenStatus As String
        Dim frmSinkPreScreen As frmSinkPreScreen
        Try

            Dim bIsNullGeo As IGeoDataset, bNotISNullGeo As IGeoDataset, demMaskGeo As IGeoDataset, demMaskRaster As IRasterDataset
            Dim fillScreenGeo As IGeoDataset, inDem As IGeoDataset
            Dim fillDem As IGeoDataset, layer As IRasterLayer
            Dim inDemLayer As ApLayer, fillDemLayer As ApLayer, sinkLayer As ApLayer
            Dim rasHydroOp As IHydrologyOp, flowDirGrid As IGeoDataset
            Dim sinkGeo As IGeoDataset, sinkRaster As IRasterDataset, sinkWatershed As IGeoDataset
            Dim sinkWatershedRaster As IRasterDataset, sinkWshCondLess As IGeoDataset, sinkWshCond As IGeoDataset, sinkWshGreater As IGeoDataset
            Dim sinksOp As IConditionalOp
            Dim sinkScreenRaster As IRasterDataset
            Dim pLogicalOp As ILogicalOp
            Dim maxSinkArea As Double
            Dim pRasterHelper As RasterHelper


            Dim tloc As String
            Dim rasWksp As IWorkspace
            Dim inDS As IDataset
            Dim bVATBuilt As Boolean
            Dim pRasStats As ESRI.ArcGIS.DataSourcesRaster.IRasterStatistics

            ' The dialog is reached through the shared ApConfigHydro.FRM_PRESCREEN, and the
            ' function exits with no status when that reference is Nothing after the dialog
            ' closes.
            frmSinkPreScreen = New frmSinkPreScreen
            ApConfigHydro.FRM_PRESCREEN = frmSinkPreScreen
            ApConfigHydro.FRM_PRESCREEN.ShowDialog()
            If ApConfigHydro.FRM_PRESCREEN Is Nothing Then
                Exit Function
            End If
            ' CDbl throws on non-numeric text, which the outer Catch turns into the returned
            ' status.
            maxSinkArea = CDbl(ApConfigHydro.FRM_PRESCREEN.txtPreScreenArea.Text)
            'Get input layers.
            inDemLayer = apLayers.GetApLayerByTagName("RawDEM")
            layer = CType(inDemLayer.pLayer, IRasterLayer)
            inDem = layer.Raster

            Dim dOutput As Double

            fillDemLayer = apLayers.GetApLayerByTagName("PreFillDEM")
            sinkLayer = apLayers.GetApLayerByTagName("Sink")
            pRasterHelper = New RasterHelper
            ' The returned environment is later masked for the partial fill and is always reset
            ' and released in Finally.
            pRasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(inDem, strMsg)
            'use the mean cell size
            dOutput = RasterHelper.GetMeanCellSize(CType(inDem, IRaster), strMsg)
            ' Convert sink area to number of cells.
            Dim minNumCells As Long = CLng(maxSinkArea / dOutput ^ 2)
            ' Compute initial sink dataset.
            rasHydroOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOpClass
            ' Flow direction grid on which all or part of the dataset is based.

            m_mousecursor.SetCursor(2)
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing flow direction from DEM"
            ' Both flags False mean no drop raster is produced and edge cells are not forced to
            ' flow outward.
            flowDirGrid = rasHydroOp.FlowDirection(inDem, False, False)
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing sinks"
            ' Sink labels each cell of a closed depression with its own sink value, and these
            ' values become the zones for Watershed below.
            sinkGeo = rasHydroOp.Sink(flowDirGrid)

            ' Obtain target location information for saving the output data.
            tloc = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName(), m_map.Name)
            rasWksp = m_utilsGen.OpenRasterWorkspace(tloc)

            'Use unique name for sink grid if necessary.
            Dim sinkGeoString As String = "sinkGeo"
            ' An existing sinkGeo raster in the workspace is deleted so the new grid can take its
            ' name; when it cannot be deleted a unique name is generated.
            inDS = m_utilsGen.GetDatasetByName(0, "", "", sinkGeoString, _
                       esriDatasetType.esriDTRasterDataset, rasWksp)
            If Not inDS Is Nothing Then
                If inDS.CanDelete Then
                    inDS.Delete()
                Else
                    sinkGeoString = m_utilsGen.GetUniqueName(sinkGeoString, rasWksp.PathName)
                End If
            End If
            'save sink grid
            sinkRaster = m_utilsGen.MakePermanentGrid(sinkGeo, rasWksp.PathName, sinkGeoString)
            ' The sink grid is persisted and given a value attribute table; the strVatMsg text is
            ' not checked.
            bVATBuilt = RasterHelper.BuildVAT(sinkRaster.CompleteName, strVatMsg)

            pRasStats = RasterHelper.GetRasterStatistics(CType(sinkGeo, IRaster), strMsg)
            ' Statistics that stay invalid after Recalculate mean the raster holds no data, so the
            ' DEM has no sinks; the Return still passes through Finally.
            If Not pRasStats.IsValid Then
                pRasStats.Recalculate()
                If Not pRasStats.IsValid Then
                    PreScreenStatus = "No sink identified in this grid."
                    Return PreScreenStatus
                End If
            End If
            ' Compute watersheds for the sinks.
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing drainage area for sinks"
            ' Each sink's drainage area is labelled with that sink's value, so one zone per sink.
            sinkWatershed = rasHydroOp.Watershed(flowDirGrid, sinkGeo)

            'Use unique name for sink watershed grid if necessary.
            Dim sinkWshString As String = "sinkWsh"
            inDS = m_utilsGen.GetDatasetByName(0, "", "", sinkWshString, _
                       esriDatasetType.esriDTRasterDataset, rasWksp)
            If Not inDS Is Nothing Then
                If inDS.CanDelete Then
                    inDS.Delete()
                Else
                    sinkWshString = m_utilsGen.GetUniqueName(sinkWshString, rasWksp.PathName)
                End If
            End If
            ' The watershed grid must be permanent with a VAT, because its Count field drives both
            ' the row filters and the Lookup below.
            sinkWatershedRaster = m_utilsGen.MakePermanentGrid(sinkWatershed, rasWksp.PathName, sinkWshString)
            bVATBuilt = RasterHelper.BuildVAT(sinkWatershedRaster.CompleteName, strVatMsg)
            Dim sinkWshRaster As IRaster
            ' Opening the saved dataset gives a raster whose first band exposes the VAT built
            ' above.
            sinkWshRaster = sinkWatershedRaster.CreateDefaultRaster
            pRasStats = RasterHelper.GetRasterStatistics(sinkWshRaster, strMsg)
            If Not pRasStats.IsValid Then
                pRasStats.Recalculate()
                If Not pRasStats.IsValid Then
                    PreScreenStatus = "No sink watershed identified for the sinks."
                    Return PreScreenStatus
                End If
            End If


            ' Find watersheds for sinks that have not been filled previously.

            Dim vatRasBand As IRasterBand
            Dim vatRasBandColl As IRasterBandCollection = CType(sinkWshRaster, IRasterBandCollection)
            vatRasBand = vatRasBandColl.Item(0)
            Dim sinkTab As ITable
            Try 'Build VAT might fail!!!!!
                ' The band is cast to ITable to read the VAT rows, one per sink watershed, each
                ' with a Count of cells.
                sinkTab = CType(vatRasBand, ITable)
            Catch ex As Exception
                PreScreenStatus = "BUILD VAT might have failed. Make sure that raster target location is not GDB and the path does not contain space!"
                Return PreScreenStatus
            End Try

            ' add drainage area condition
            Dim sinkTabQF As IQueryFilter
            sinkTabQF = New QueryFilter
            ' For example, with minNumCells = 100 the filter becomes "Count > 100" and selects the
            ' watersheds too large to prefill.
            sinkTabQF.WhereClause = "Count > " & minNumCells

            Dim sinkTabFCOrg As Long  ' interim table because requerying is needed
            sinkTabFCOrg = sinkTab.RowCount(Nothing)

            Dim sinkTabFCCond As Long
            sinkTabFCCond = sinkTab.RowCount(sinkTabQF)

            Dim prefillTab As Long
            ' Rows with Count at or below the limit are the ones prefilled; 40 rows with 6
            ' selected gives 34.
            prefillTab = sinkTabFCOrg - sinkTabFCCond

            pLogicalOp = New RasterMathOps
            sinksOp = New RasterConditionalOp
            ' Check sink watershed areas
            Dim sinkTabFreq As IGeoDataset
            Dim rasreclassop As IReclassOp
            rasreclassop = New RasterReclassOp
            ' Lookup replaces each watershed cell with its zone's cell count, so it can be
            ' compared cell by cell with the limit.
            sinkTabFreq = rasreclassop.Lookup(CType(sinkWshRaster, IGeoDataset), "Count")
            Dim rasMdCnsTF As IRasterMakerOp, sinkCntCriteria As IGeoDataset
            rasMdCnsTF = New RasterMakerOp
            ' A constant raster holding minNumCells, used as the right-hand side of the
            ' comparison.
            sinkCntCriteria = rasMdCnsTF.MakeConstant(minNumCells, True)


            ' Fill sinks with watershed areas less than the specified value.
            If sinkTab.RowCount(sinkTabQF) > 0 Then
                ' Compute watershed of all sinks that should not be prefilled
                ' i.e. sinkWatershed <= minNumCells OR not sinkWatershed .
                sinkWshCondLess = pLogicalOp.LessThanEqual(sinkTabFreq, sinkCntCriteria)
                ' With the condition used as both inputs, SetNull turns small-watershed cells to
                ' NoData and keeps 0 in large ones, so only large watersheds keep data.
                sinkWshCond = sinksOp.SetNull(sinkWshCondLess, sinkWshCondLess)
                sinkWshGreater = pLogicalOp.BooleanOr(sinkWshCond, sinkGeo)
                ' Combine filled DEM and sinks not in sinkWshGreater to get final
                ' filled DEM grid.
                bIsNullGeo = pLogicalOp.IsNull(sinkWshGreater)

                ' bNotISNullGeo is 1 wherever the screened grid has data, which marks the area
                ' that must keep its raw elevations.
                bNotISNullGeo = pLogicalOp.BooleanNot(bIsNullGeo)

                ' The DEM copy has NoData over the large watersheds and raw elevations elsewhere,
                ' so Fill cannot raise those depressions.
                demMaskGeo = sinksOp.SetNull(bNotISNullGeo, inDem)

                ' Setting the mask as the new default confines Fill to cells outside the large
                ' watersheds.
                pRasterAnalysisEnv.Mask = demMaskGeo
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                ' Need to fill the DEM to only the prescreen criteria

                m_mousecursor.SetCursor(2)
                m_app.StatusBar.Message(0) = "Filling the sinks with drainage area less than " & maxSinkArea & "..."

                ' Fill sinks included in demMask.
                fillScreenGeo = rasHydroOp.Fill(demMaskGeo)

                'not to clobber the original data set
                pRasterAnalysisEnv.Mask = inDem
                ' The mask must go back to the full DEM before Con, or the merged output would
                ' lose the large-watershed cells.
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                'add those filled sink back to the model
                fillDem = sinksOp.Con(bNotISNullGeo, inDem, fillScreenGeo)

                ' save the sink screen dataset
                tloc = fillDemLayer.TargetLocation & fillDemLayer.TargetDatasets
                ' The screened sink grid is written to the PreFillDEM target location under the
                ' Sink layer's name.
                sinkScreenRaster = m_utilsGen.MakePermanentGrid(sinkWshGreater, tloc, sinkLayer.Name)

                If sinkScreenRaster IsNot Nothing Then

                    ' The grid is added only when the save produced a dataset.
                    m_apConfigHydro.AddRasterDatasetToMap(m_app, sinkScreenRaster, sinkLayer.Name, False, False)


                End If
            Else
                ' no sink to be prescreen out. Then just fill the DEM
                ' Fill all sinks on the DEM.

                m_mousecursor.SetCursor(2)
                ' Reached when no VAT row exceeds the limit, so every sink qualifies and the whole
                ' DEM is filled without a mask.
                m_app.StatusBar.Message(0) = "Filling all sinks since all the sinks have drainage area less than " & maxSinkArea & "..."
                fillDem = rasHydroOp.Fill(inDem)
            End If


            ' Pending window messages are processed and finalizers are run before the debug layers
            ' and the final save.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            ' A positive debug level adds every intermediate raster as a layer; in the fill-all
            ' branch several of them are Nothing.
            If ApConfig.apProgMgr.iProgDebug > 0 Then

                m_utilsGen.AddRasterLayer(m_app, sinkGeo, "sinkGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, sinkWatershed, "sinkWatershed", True, True)
                m_utilsGen.AddRasterLayer(m_app, sinkWshCondLess, "sinkWshCond", True, True)
                m_utilsGen.AddRasterLayer(m_app, sinkWshCond, "sinkWshGreater", True, True)
                m_utilsGen.AddRasterLayer(m_app, sinkWshGreater, "sinkSreenGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, bIsNullGeo, "isNullGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, bNotISNullGeo, "notIsNull", True, True)
                m_utilsGen.AddRasterLayer(m_app, demMaskGeo, "demMaskGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, fillScreenGeo, "screenFillGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, fillDem, "fillScreenDEMGeo", True, True)

            End If

            ' Save filled DEM.
            demMaskRaster = m_utilsGen.MakePermanentGrid(fillDem, tloc, fillDemLayer.Name)

            If Not demMaskRaster Is Nothing Then

                m_apConfigHydro.AddRasterDatasetToMap(m_app, demMaskRaster, fillDemLayer.Name, False, False)
            End If


            ' For example, "34 out of 40 sinks prefilled!" when 6 of 40 watersheds exceed the
            ' limit.
            PreScreenStatus = prefillTab & " out of " & sinkTabFCOrg & " sinks prefilled!"
        Catch ex As Exception

            PreScreenStatus = ex.ToString

        Finally
            ' Runs after normal, early-return and failed runs alike, so the map is redrawn and the
            ' dialog disposed every time.
            m_activeview.Refresh()
            If frmSinkPreScreen IsNot Nothing Then
                frmSinkPreScreen.Dispose()
            End If
            ' Clearing the mask and re-applying the environment stops the partial-fill mask from
            ' affecting later Spatial Analyst operations in the session.
            If Not pRasterAnalysisEnv Is Nothing Then
                pRasterAnalysisEnv.Mask = Nothing
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterAnalysisEnv)
                pRasterAnalysisEnv = Nothing
            End If
        End Try
        Return PreScreenStatus

    End Function

#End Region

End Class

' Runs an ArcMap command that finds depressions in a DEM raster and writes them, with fill
' attributes, to two polygon layers: one for the sinks and one for the areas that drain into them.
' OnCreate sets the captions and help topic. OnClick checks that the document is saved and that
' Spatial Analyst is licensed, then SinkEvaluationWp resolves the DEM, SinkPoly and SinkDArea
' layers through the framework and passes them to SinkEvaluationWk. The worker derives flow
' direction, sinks, sink watersheds and fill depths, converts and dissolves the rasters into
' polygons in a temporary file geodatabase, and copies them into the targets in saved batches. It
' then joins zonal statistics tables on GRIDID, the raster zone value that links each sink to its
' drainage polygon and its statistics rows. OnClick must set m_map and m_activeview before the
' worker runs.
Imports ESRI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.DataSourcesFile
Imports ApFramework9
Imports System.IO
Imports System.Windows.Forms
Imports System.Math

''' <summary>
''' COM-visible ArcMap command. The three constants below give its class, interface and events
''' identities.
''' </summary>
<ComClass(SinkEval.ClassId, SinkEval.InterfaceId, SinkEval.EventsId)> _
Public Class SinkEval
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "7a1ea860-d3dc-42ed-9c84-d49296292cec"
    Public Const InterfaceId As String = "6e5ac3d5-6060-49a3-923a-07594134388e"
    Public Const EventsId As String = "4255484c-823d-45c8-978f-a07d4b484cea"
#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application. OnClick and the
    ''' worker both dereference it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' Set from the focus map in OnClick and refreshed in the worker's Finally block, so the worker
    ''' depends on OnClick having run first.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created on each click. The worker sets the cursor again before each long raster or copy
    ''' step.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Created in OnCreate for the "ApN" configuration. The worker uses it to dissolve polygons and
    ''' to remove joins from the sink layer.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    Dim m_utilsGen As ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Help topic path built in OnCreate and passed to the framework's layer dialog.
    ''' </summary>
    Dim m_helpTopic As String


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
#Region "COMRegister "
    ''' <summary>
    ''' Called when the assembly is registered for COM. It adds the class to the ArcMap commands
    ''' category so it can be placed on toolbars, and Unreg removes it again.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Creates the general utility helper that the worker uses for raster workspaces, dataset
    ''' lookup, unique names, permanent grids and debug layers.
    ''' </summary>
    Sub New()
        m_utilsGen = New ApFramework9.ApUtilsGen

        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Runs once when ArcMap loads the command. Captions and help are set only for an ArcMap hook.
    ''' Any exception is shown as a warning and not rethrown, so ArcMap keeps loading.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                'Initialize caption and tooltip
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                m_caption = "Sink Evaluation"
                m_category = "ArcHydroNet" 'localizable text 
                m_message = "Sink Evaluation" 'localizable text 
                m_toolTip = "Sink Evaluation" 'localizable text 
                m_name = "Sink Evaluation" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

                'title of help file
                m_helpFile = ApConfig.helpFileName
                m_helpID = 185
                ' Reads the help topic from configuration under the SinkEvaluation function and
                ' falls back to the caption when it is empty. Spaces then become underscores
                ' inside the compiled help path; for example, "Sink Evaluation" becomes
                ' "::/ARCHYDRO_rtf/Sink_Evaluation".
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "SinkEvaluation", apProgMgr.GetResString(ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Reads the document and focus map on every click because the user may have switched
            ' maps since load. The worker uses m_map for its name and m_activeview in its Finally
            ' block.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' Stops without doing anything when the document is unsaved; the framework helper
            ' shows the prompt. The license check runs before any raster operator is created.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False) Then Exit Sub
            apProgMgr.pUtils.CheckSpatialAnalystLicense()

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' A silent value of 0 means the worker's final message is shown to the user.
            SinkEvaluationWp(silent:=0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Builds a specification of the required layers and fields, lets the framework match or prompt
    ''' for them, then runs the worker. Every failure becomes an information box here, so no
    ''' exception reaches OnClick.
    ''' </summary>
    Private Sub SinkEvaluationWp(ByVal silent As Integer)

        Try
            Dim message As String
            Dim errOperation As ApError

            ' apProgMgr is the framework's program manager and is Nothing when the framework is
            ' not loaded.
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'first error checking
            Dim inputLayers As New ApLayers
            Dim layer As ApLayer
            Dim layerFields As ApFields
            Dim field As ApField
            ' The DEM must be an existing raster layer and is never overwritten. The two polygon
            ' targets are declared as must-overwrite outputs that must carry the listed fields
            ' with these types.
            layer = inputLayers.Create("DEM", True, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite)
            inputLayers.Add(layer, layer.TagName)
            layer = inputLayers.Create("SinkPoly", False, ApLayerType.apFeatureLayer, ApLayerCreation.apMustOverwrite, , esriGeometryType.esriGeometryPolygon)
            inputLayers.Add(layer, layer.TagName)
            layerFields = layer.Fields
            ' Each field is keyed by its tag name so the worker can later look up its column index
            ' with GetApFieldByTagName.
            field = layerFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("GRIDID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("DRAINID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("ISSINK", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeSmallInteger)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("FILLDEPTH", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 2)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("FILLAREA", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 2)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("FILLVOLUME", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 2)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("BOTTOMELEV", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 2)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("FILLELEV", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 2)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("DRAINAREA", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 2)
            layerFields.Add(field, field.TagName)
            ' The drainage layer only needs HYDROID and GRIDID; GRIDID later receives the
            ' watershed zone value that links it to a sink.
            layer = inputLayers.Create("SinkDArea", False, ApLayerType.apFeatureLayer, ApLayerCreation.apMustOverwrite, , esriGeometryType.esriGeometryPolygon)
            inputLayers.Add(layer, layer.TagName)
            layerFields = layer.Fields
            field = layerFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("GRIDID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(field, field.TagName)

            ' Parameters for the framework's layer dialog, each keyed by a resource string: title,
            ' help file and topic, verify flag, map name and configuration node.
            Dim apFCol As dCollection
            apFCol = New dCollection
            apFCol.Add(m_caption, apProgMgr.GetResString(ApKeyConstants.apResTitle))
            apFCol.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            apFCol.Add(m_helpTopic, apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            apFCol.Add(1, apProgMgr.GetResString(ApKeyConstants.apResVerify))
            apFCol.Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.apResMapName))
            apFCol.Add(ApConfig.configNodeName("ArcHydroTools.xml"), apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))
            ' Returns Nothing on a hard failure. Otherwise item 0 holds the resolved layers, and
            ' item 1 holds an error when item 0 is Nothing.
            apFCol = apProgMgr.GetApLayersByCollection(inputLayers, apFCol)
            If apFCol Is Nothing Then
                message = "Problem with input themes.  Operation cancelled!"
                Dim appE As New ApplicationException(message)
                Throw appE
            End If
            inputLayers = apFCol.GetValue(0)
            If inputLayers Is Nothing Then
                errOperation = apFCol.GetValue(1)
                If errOperation IsNot Nothing Then
                    message = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel exits quietly; any other error is rethrown with its own text
                    ' prefixed to the message.
                    If errOperation.Number <> ApErrorCode.ApCancel Then
                        message = errOperation.toString & " " & message
                        Dim appE As New ApplicationException(message)
                        Throw appE
                    End If
                    Exit Sub
                End If
            Else
                ' An empty layer set counts as a failure even when no error object was returned.
                If inputLayers.Count = 0 Then
                    message = "Problem with input layers,Operation cancelled!"
                    Dim appE As New ApplicationException(message)
                    Throw appE
                End If
                Dim message2 As String
                ' The worker returns a message on every path. An empty string means the user
                ' declined the unit conversion, so nothing is shown.
                message2 = SinkEvaluationWk(inputLayers, m_caption)
                If message2 <> "" Then
                    If silent = 0 Then MsgBox(message2, MsgBoxStyle.Information, m_caption)
                End If
            End If
        Catch appE As Exception
            MsgBox(appE.Message, MsgBoxStyle.Information, "SinkEvaluationWp")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole analysis and returns a message for the user instead of throwing; on an
    ''' exception it returns the exception text. The locals declared before Try are the ones that
    ''' Catch and Finally clean up: temporary datasets, cursors, the joined layer and the temporary
    ''' workspace.
    ''' </summary>
    Function SinkEvaluationWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String

        Dim sinkTemp As IDataset = Nothing
        Dim sinkDrainageTemp As IDataset = Nothing
        Dim fdissolveCursor As IFeatureCursor = Nothing
        Dim fsinkPolyCursor As IFeatureCursor = Nothing
        Dim tbnlCur As ICursor = Nothing
        Dim joinedLayer As IFeatureLayer = Nothing
        Dim tempWorkspace As IWorkspace = Nothing
        Dim tempDB As String
        ' Records that an edit session was opened, so Catch only abandons edits that this method
        ' started.
        Dim startedEditing As Boolean = False

        Try

            Dim sinkFeat As IFeature
            'get input information
            Dim drainageAreaOption As String
            ' Read from configuration and coerced to a number, defaulting to 0 when the value is
            ' empty or not numeric.
            drainageAreaOption = apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "SinkEvaluation", "DepressionAttributes", "")
            drainageAreaOption = IIf(drainageAreaOption = "", 0, drainageAreaOption)
            drainageAreaOption = IIf(IsNumeric(drainageAreaOption), drainageAreaOption, 0)

            Dim demApLayer As ApLayer = apLayers.GetApLayerByTagName("DEM")
            Dim demLayer As IRasterLayer = demApLayer.pLayer
            Dim gDEM As IGeoDataset = demLayer.Raster
            Dim dbHelper As New GDBHelper
            Dim uFactormessage As String
            ' uFactor scales every depth, elevation and volume written later. When no z unit
            ' factor is found, the user either accepts the linear unit factor or stops with an
            ' empty message. A failure of the linear factor ends the run with that message.
            Dim uFactor As Double = GDBHelper.ReturnZUnitFactor(gDEM, m_map, uFactormessage)
            If uFactormessage <> "" Then
                Dim rspns As MsgBoxResult
                Dim msgStr As String
                msgStr = "Spatial reference does not have a z unit factor,"
                msgStr = msgStr + vbCrLf + "Do you want to use the linear unit factor instead?"
                rspns = MsgBox(msgStr, MsgBoxStyle.YesNo, "Unit Conversion")
                If rspns = MsgBoxResult.No Then
                    SinkEvaluationWk = ""
                    GoTo WrapUp
                Else
                    uFactormessage = ""
                    uFactor = GDBHelper.ReturnLinearUnitFactor(gDEM, m_map, uFactormessage)
                    If uFactormessage <> "" Then
                        SinkEvaluationWk = uFactormessage
                        GoTo WrapUp
                    End If
                End If
            End If

            Dim envGDBName As String
            ' Configured raster output location for this map; the sink watershed grid is saved
            ' there.
            envGDBName = apProgMgr.GetRasterLocation(ApConfig.configNodeName(""), m_map.Name)

            ''sink feature class, polygon
            Dim sinkApLayer As ApLayer = apLayers.GetApLayerByTagName("SinkPoly")
            Dim sinkFLayer As IFeatureLayer = sinkApLayer.pLayer
            Dim sinkFC As IFeatureClass = sinkFLayer.FeatureClass
            ' Refreshes the field indexes against the actual feature classes, since the dialog may
            ' have picked or recreated the layers.
            sinkApLayer.Fields.UpdateFieldsIndex(sinkFC)
            ''drain area
            Dim drainApLayer As ApLayer = apLayers.GetApLayerByTagName("SinkDArea")
            Dim drainFLayer As IFeatureLayer = drainApLayer.pLayer
            Dim sinkDrainFC As IFeatureClass = drainFLayer.FeatureClass
            drainApLayer.Fields.UpdateFieldsIndex(sinkDrainFC)

            Dim idxHydroIDelevp As Long = drainApLayer.Fields.GetApFieldByTagName("HYDROID").index
            Dim idxGridIDelevp As Long = drainApLayer.Fields.GetApFieldByTagName("GRIDID").index

            ' Column indexes in SinkPoly, used by the copy loop and the attribute loop.
            Dim idxGridIDsink As Long = sinkApLayer.Fields.GetApFieldByTagName("GRIDID").index
            Dim idxDrainIDsink As Long = sinkApLayer.Fields.GetApFieldByTagName("DRAINID").index
            Dim idxISSINKsink As Long = sinkApLayer.Fields.GetApFieldByTagName("ISSINK").index
            Dim idxFillAreasink As Long = sinkApLayer.Fields.GetApFieldByTagName("FILLAREA").index
            Dim idxFillDepthsink As Long = sinkApLayer.Fields.GetApFieldByTagName("FILLDEPTH").index
            Dim idxFillBottomsink As Long = sinkApLayer.Fields.GetApFieldByTagName("BOTTOMELEV").index
            Dim idxFillElevsink As Long = sinkApLayer.Fields.GetApFieldByTagName("FILLELEV").index
            Dim idxFillVolumesink As Long = sinkApLayer.Fields.GetApFieldByTagName("FILLVOLUME").index
            Dim idxDrainAreasink As Long = sinkApLayer.Fields.GetApFieldByTagName("DRAINAREA").index

            Dim sinkFilDataset As IDataset = sinkFC
            Dim sinkWorkspace As IWorkspace = sinkFilDataset.Workspace
            ' Temporary polygons go into AHTemp.gdb under the user's temp folder, which is opened
            ' or created. Leftover SinkTemp and SinkDrainageTemp classes from a previous run are
            ' deleted first; one that cannot be deleted stops the run with a message.
            tempDB = System.IO.Path.GetTempPath()
            Dim gdbCreated As Boolean
            tempWorkspace = apProgMgr.pUtils.Try2OpenOrCreateFileGDB(tempDB, "AHTemp.gdb", apProgMgr.pApp.Hwnd, gdbCreated, Nothing, True)
            sinkTemp = apProgMgr.pUtils.GetDatasetByName(0, "", "", "SinkTemp", esriDatasetType.esriDTFeatureClass, tempWorkspace)
            If Not sinkTemp Is Nothing Then
                If sinkTemp.CanDelete Then
                    sinkTemp.Delete()
                Else
                    SinkEvaluationWk = "Could not delete the temporary featureclass SinkTemp from workspace " & tempWorkspace.PathName & "!"
                    Exit Function
                End If
            End If
            sinkDrainageTemp = apProgMgr.pUtils.GetDatasetByName(0, "", "", "SinkDrainageTemp", esriDatasetType.esriDTFeatureClass, tempWorkspace)
            If Not sinkDrainageTemp Is Nothing Then
                If sinkDrainageTemp.CanDelete Then
                    sinkDrainageTemp.Delete()
                Else
                    SinkEvaluationWk = "Could not delete the temporary featureclass SinkDrainageTemp from  " & tempWorkspace.PathName & "!"
                    Exit Function
                End If
            End If

            Dim rHelper As New RasterHelper
            'set raster environment from the DEM
            Dim rasterAnalysisEnvironment As IRasterAnalysisEnvironment
            ' Takes the analysis environment from the DEM so every derived raster lines up with
            ' it. The mean cell size converts cell counts into areas.
            rasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(gDEM, uFactormessage)
            Dim rasterWorkspace As IWorkspace
            rasterWorkspace = m_utilsGen.OpenRasterWorkspace(envGDBName)
            Dim meanCellSize As Double = RasterHelper.GetMeanCellSize(gDEM, uFactormessage)

            ' Spatial Analyst operators. A single RasterMathOps class serves both the arithmetic
            ' and the logical interfaces.
            Dim hydrologyOp As IHydrologyOp = New RasterHydrologyOp
            Dim makerOp As IRasterMakerOp = New RasterMakerOp
            Dim mathOp As IMathOp = New RasterMathOps
            Dim condOp As IConditionalOp = New RasterConditionalOp
            Dim logiOp As ILogicalOp = New RasterMathOps
            Dim genOp As IGeneralizeOp = New RasterGeneralizeOp
            Dim rZonalOp As IZonalOp = New RasterZonalOp
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing flow direction from DEM"
            'create flow direction grid from existing DEM
            Dim gCalculated As IGeoDataset = hydrologyOp.FlowDirection(gDEM, False, False)
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing sinks"
            ' Statistics that stay invalid after a recalculation are treated as "no sinks", and
            ' the run ends with that message.
            Dim gSink As IGeoDataset = hydrologyOp.Sink(gCalculated)
            Dim rsSinkStats As IRasterStatistics = RasterHelper.GetRasterStatistics(gSink, uFactormessage)
            If Not (rsSinkStats.IsValid) Then
                rsSinkStats.Recalculate()
                If Not (rsSinkStats.IsValid) Then
                    SinkEvaluationWk = "No sink identified in this grid."
                    GoTo WrapUp
                End If
            End If

            'generate watershed on sink
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing drainage area for sinks"
            ' Delineates a watershed for each sink zone. Every cell takes the value of the sink it
            ' drains to, and that value later becomes GRIDCODE and then GRIDID.
            Dim gSinkWsh As IGeoDataset = hydrologyOp.Watershed(gCalculated, gSink)
            'write sink watershed raster to output
            Dim sinkWshName As String = "sinkWsh"
            ' An existing sinkWsh grid is deleted. If deletion throws or is not allowed, a unique
            ' name is used instead so the write does not collide.
            sinkFilDataset = m_utilsGen.GetDatasetByName(0, "", "", "sinkWsh", esriDatasetType.esriDTRasterDataset, rasterWorkspace)
            If Not sinkFilDataset Is Nothing Then
                If sinkFilDataset.CanDelete Then
                    Try
                        sinkFilDataset.Delete()
                    Catch ex As Exception
                        sinkWshName = m_utilsGen.GetUniqueName("sinkWsh", envGDBName)
                    End Try
                Else
                    sinkWshName = m_utilsGen.GetUniqueName("sinkWsh", envGDBName)
                End If
            End If
            Dim rdSinkWsh As IRasterDataset
            ' The watershed grid is saved as a named dataset, since the VAT build and the
            ' band-table cast below work on that stored grid.
            rdSinkWsh = m_utilsGen.MakePermanentGrid(gSinkWsh, envGDBName, sinkWshName, Nothing, "", Nothing, Nothing)
            rsSinkStats = RasterHelper.GetRasterStatistics(rdSinkWsh.CreateDefaultRaster, uFactormessage)
            If Not (rsSinkStats.IsValid) Then
                rsSinkStats.Recalculate()
                If Not (rsSinkStats.IsValid) Then
                    SinkEvaluationWk = "No sink watershed identified for the sinks."
                    GoTo WrapUp
                End If
            End If
            Dim vFlag As Boolean
            Dim vatMessage As String
            ' The VAT result is not tested here. Casting the first band to ITable below is what
            ' catches a missing attribute table.
            vFlag = RasterHelper.BuildVAT(rdSinkWsh.CompleteName, vatMessage)
            Dim rBandCol As IRasterBandCollection
            rBandCol = rdSinkWsh.CreateDefaultRaster
            Dim rBand As IRasterBand
            rBand = rBandCol.Item(0)
            Dim t3 As ITable
            Try
                t3 = rBand
            Catch ex As Exception
                SinkEvaluationWk = "BUILD VAT might have failed. Make sure that raster target location is not GDB and the path does not contain space!"
                GoTo WrapUp
            End Try
            'calculate total volume
            Dim gTempSinkFill As IGeoDataset = rZonalOp.ZonalFill(rdSinkWsh.CreateDefaultRaster, gDEM)
            If apProgMgr.iProgDebug > 0 Then m_utilsGen.AddRasterLayer(m_app, gTempSinkFill, "sinkZonalFill", True, True)
            Dim sinkFillMinusDEM As IGeoDataset = mathOp.Minus(gTempSinkFill, gDEM)
            If apProgMgr.iProgDebug > 0 Then m_utilsGen.AddRasterLayer(m_app, sinkFillMinusDEM, "sinkFillMinusDEM", True, True)
            Dim constZero As IGeoDataset = makerOp.MakeConstant(0, True)
            Dim constOne As IGeoDataset = makerOp.MakeConstant(1, True)
            ' Con with no false raster keeps only the positive depths and leaves every other cell
            ' NoData. The zonal statistics below therefore count only cells that would flood.
            Dim sinkDepth As IGeoDataset = condOp.Con(logiOp.GreaterThan(sinkFillMinusDEM, constZero), sinkFillMinusDEM)
            If apProgMgr.iProgDebug > 0 Then m_utilsGen.AddRasterLayer(m_app, sinkDepth, "sinkFillExtent", True, True)

            Dim sinkVValue As ITable
            ' Per watershed zone, the depth table gives COUNT of flooded cells, MAX depth and SUM
            ' of depths. The DEM table gives MIN, the bottom elevation, and COUNT of every cell in
            ' the watershed. True ignores NoData cells.
            sinkVValue = rZonalOp.ZonalStatisticsAsTable(rdSinkWsh.CreateDefaultRaster, sinkDepth, True)
            Dim sinkElev As ITable
            sinkElev = rZonalOp.ZonalStatisticsAsTable(rdSinkWsh.CreateDefaultRaster, gDEM, True)

            Dim cnvrtOp As IConversionOp
            cnvrtOp = New RasterConversionOp
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing drainage area for sinks .."
            ' Polygons carry the zone value in GRIDCODE. The class is then reopened by name to get
            ' a usable dataset reference.
            sinkDrainageTemp = cnvrtOp.RasterDataToPolygonFeatureData(gSinkWsh, tempWorkspace, "SinkDrainageTemp", False)

            Dim sinkDrainLayer As IFeatureLayer = New FeatureLayer
            'get feature layer of sinkdrainage
            sinkDrainageTemp = m_utilsGen.GetDatasetByName(0, "", "", "SinkDrainageTemp", esriDatasetType.esriDTFeatureClass, tempWorkspace)
            sinkDrainLayer.FeatureClass = sinkDrainageTemp
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Dissolving sink drainage polygons .."
            Dim dissolveDataset As IDataset
            ' Removes any dissolve output left by a previous run, because the dissolve writes to
            ' this fixed name.
            dissolveDataset = apProgMgr.pUtils.GetDatasetByName(0, "", "", "SinkDrainDissolve", esriDatasetType.esriDTFeatureClass, tempWorkspace)
            If Not dissolveDataset Is Nothing Then
                If dissolveDataset.CanDelete Then
                    dissolveDataset.Delete()
                Else
                    SinkEvaluationWk = "Could not delete the temporary featureclass SinkDrainDissolve from workspace " & tempWorkspace.PathName & "!"
                    Exit Function
                End If
            End If

            m_mousecursor.SetCursor(2)
            ' Dissolving on GRIDCODE merges every polygon of one watershed zone into a single
            ' feature, so each zone yields one drainage feature.
            Dim dissolveFeatureLayer As IFeatureLayer = m_apConfigHydro.DissolveFeaturesGP(m_app, "SinkDrainageTemp", "SinkDrainDissolve", tempWorkspace, "GRIDCODE", vatMessage)

            If dissolveFeatureLayer Is Nothing Then
                SinkEvaluationWk = "Could not dissolve the polygon SinkDrainageTemp in " & tempWorkspace.PathName & "!"
                GoTo WrapUp
            End If
            Dim dissolveFeatureClass As IFeatureClass = dissolveFeatureLayer.FeatureClass
            fdissolveCursor = dissolveFeatureClass.Search(Nothing, False)
            Dim dissolveFeat As IFeature = fdissolveCursor.NextFeature

            ' Edits to the target feature classes run inside an edit session on the sink layer's
            ' workspace.
            m_utilsGen.Try2RegisterAsVersioned(CType(sinkFC, IDataset), True)
            apConfig.Editor.StartEditing(sinkWorkspace)
            startedEditing = True
            apConfig.Editor.StartOperation()

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Copying sink drainage area polygons to target location"
            Dim commCt As Long = 0
            Dim pctComp As Long = 0
            Dim totCount As Long = dissolveFeatureClass.FeatureCount(Nothing)
            Dim srcGridCode As Long = dissolveFeatureClass.FindField("GRIDCODE")
            ' Copies each dissolved drainage polygon into SinkDArea, storing its zone value in
            ' GRIDID.
            While Not dissolveFeat Is Nothing
                pctComp = pctComp + 1
                m_app.StatusBar.Message(0) = "Copying sink drainage area " & pctComp & " of " & totCount & "..."
                Dim sinkDrainUNFeat As IFeature
                sinkDrainUNFeat = sinkDrainFC.CreateFeature
                sinkDrainUNFeat.Shape = dissolveFeat.ShapeCopy
                'sink watershed has a link to sink through GRIDCODE
                sinkDrainUNFeat.Value(idxGridIDelevp) = dissolveFeat.Value(srcGridCode)
                sinkDrainUNFeat.Store()
                commCt = commCt + 1
                ' Every 5000 features the edit session is saved and restarted, with messages
                ' pumped and a forced collection to release COM objects. For example, 12000
                ' features are saved at 5000 and 10000, and the last 2000 after the loop.
                If commCt = 5000 Then
                    apConfig.Editor.StopOperation("")
                    apConfig.Editor.StopEditing(True)
                    Windows.Forms.Application.DoEvents()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    apConfig.Editor.StartEditing(sinkWorkspace)
                    apConfig.Editor.StartOperation()
                    commCt = 0
                End If
                dissolveFeat = fdissolveCursor.NextFeature
            End While
            ' Saves the last partial batch, including the case where the loop copied nothing.
            If apConfig.Editor.EditState = esriEditState.esriStateEditing Then
                apConfig.Editor.StopOperation("")
                apConfig.Editor.StopEditing(True)
            End If

            ' Releases the cursor at once so the file geodatabase no longer holds it open before
            ' the next dissolve.
            If Not fdissolveCursor Is Nothing Then
                Marshal.ReleaseComObject(fdissolveCursor)
                fdissolveCursor = Nothing
            End If
            Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            'create sink polyfile
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            sinkTemp = cnvrtOp.RasterDataToPolygonFeatureData(gSink, tempWorkspace, "SinkTemp", False)

            Dim sinkLayer As IFeatureLayer = New FeatureLayer
            sinkTemp = m_utilsGen.GetDatasetByName(0, "", "", "SinkTemp", esriDatasetType.esriDTFeatureClass, tempWorkspace)
            sinkLayer.FeatureClass = sinkTemp
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Dissolving sink polygons .."
            Dim dissolveDs As IDataset
            dissolveDs = apProgMgr.pUtils.GetDatasetByName(0, "", "", "SinkDissolve", esriDatasetType.esriDTFeatureClass, tempWorkspace)

            If Not dissolveDs Is Nothing Then
                If dissolveDs.CanDelete Then
                    dissolveDs.Delete()
                Else
                    SinkEvaluationWk = "Could not delete the temporary featureclass SinkDissolve from  " & tempWorkspace.PathName & "!"
                    Exit Function
                End If
            End If

            m_mousecursor.SetCursor(2)
            dissolveFeatureLayer = m_apConfigHydro.DissolveFeaturesGP(m_app, "SinkTemp", "SinkDissolve", tempWorkspace, "GRIDCODE", vatMessage)

            If dissolveFeatureLayer Is Nothing Then
                SinkEvaluationWk = "Could not dissolve the polygon SinkTemp in " & tempWorkspace.PathName & "!"
                GoTo WrapUp
            End If
            Dim sinkPolyFC As IFeatureClass = dissolveFeatureLayer.FeatureClass
            fsinkPolyCursor = sinkPolyFC.Search(Nothing, False)
            Dim sinkPolyFeat As IFeature = fsinkPolyCursor.NextFeature

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Copying sink polygons to target location"

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            apConfig.Editor.StartEditing(sinkWorkspace)
            apConfig.Editor.StartOperation()
            commCt = 0
            pctComp = 0
            totCount = sinkPolyFC.FeatureCount(Nothing)
            srcGridCode = sinkPolyFC.FindField("GRIDCODE")
            m_app.StatusBar.Message(0) = "Copying sink polygons to the target location"
            'get ready to add feature for sink watershed layer, make the update on the sink layer
            While Not sinkPolyFeat Is Nothing
                pctComp = pctComp + 1
                m_app.StatusBar.Message(0) = "Copying sink " & pctComp & " of " & totCount & "..."
                Dim sinkPolyUNFeat As IFeature
                sinkPolyUNFeat = sinkFC.CreateFeature
                sinkPolyUNFeat.Shape = sinkPolyFeat.ShapeCopy
                'sink watershed has a link to sink through GRIDCODE
                sinkPolyUNFeat.Value(idxGridIDsink) = sinkPolyFeat.Value(srcGridCode)
                sinkPolyUNFeat.Store()
                commCt = commCt + 1
                If commCt = 5000 Then
                    apConfig.Editor.StopOperation("")
                    apConfig.Editor.StopEditing(True)
                    Windows.Forms.Application.DoEvents()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    apConfig.Editor.StartEditing(sinkWorkspace)
                    apConfig.Editor.StartOperation()
                    commCt = 0
                End If
                sinkPolyFeat = fsinkPolyCursor.NextFeature
            End While
            If apConfig.Editor.EditState = esriEditState.esriStateEditing Then
                apConfig.Editor.StopOperation("")
                apConfig.Editor.StopEditing(True)
            End If
            Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            m_mousecursor.SetCursor(2)
            'join zonal statistics tables to sink feature class

            m_app.StatusBar.Message(0) = "Computing sink attributes"
            ' These casts are only used to read BrowseName, which qualifies the joined field names
            ' looked up in the loop.
            Dim sinkDrainAreaDataset As IDataset = sinkVValue
            Dim sinkZonalDataset As IDataset = sinkElev
            Dim sinkPolyDataset As IDataset = sinkDrainFC
            Dim sinkRepFeatureLayer As IGeoFeatureLayer = sinkFLayer
            joinedLayer = sinkFLayer

            ' Three left outer joins on GRIDID: the depth statistics and the DEM statistics by
            ' their zone VALUE, and the drainage polygons by their GRIDID. Sinks with no matching
            ' row get null joined values.
            JoinTableToLayer(sinkRepFeatureLayer, sinkVValue, "GRIDID", "VALUE")
            JoinTableToLayer(sinkRepFeatureLayer, sinkElev, "GRIDID", "VALUE")
            JoinTableToLayer(sinkRepFeatureLayer, sinkDrainFC, "GRIDID", "GRIDID")
            sinkFC = sinkFLayer.FeatureClass
            Dim sinkDisplayTable As IDisplayTable
            sinkDisplayTable = sinkFLayer
            Dim sinkAttributeTable As ITable
            ' The display table exposes the joined fields, and its rows keep the sink feature
            ' OIDs, which GetFeature relies on.
            sinkAttributeTable = sinkDisplayTable.DisplayTable

            apConfig.Editor.StartEditing(sinkWorkspace)
            apConfig.Editor.StartOperation()

            tbnlCur = sinkAttributeTable.Search(Nothing, False)
            Dim tbnlRow As IRow
            tbnlRow = tbnlCur.NextRow
            commCt = 0
            pctComp = 0
            totCount = sinkAttributeTable.RowCount(Nothing)
            Dim dElev As Double
            Dim lElev As Double
            While Not tbnlRow Is Nothing
                pctComp = pctComp + 1

                m_app.StatusBar.Message(0) = "Computing attributes for sink " & pctComp & " of " & totCount & "..."

                sinkFeat = sinkFC.GetFeature(tbnlRow.OID)
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                sinkFeat.Value(idxFillAreasink) = tbnlRow.Value(sinkAttributeTable.FindField(sinkDrainAreaDataset.BrowseName & ":COUNT")) * (meanCellSize ^ 2)

                ' FILLDEPTH is the deepest flooded cell. FILLVOLUME is the sum of depths times the
                ' cell area; for example, depths 1, 2 and 0.5 with cell size 10 and a factor of 1
                ' give 350.
                dElev = tbnlRow.Value(sinkAttributeTable.FindField(sinkDrainAreaDataset.BrowseName & ":MAX")) * uFactor
                sinkFeat.Value(idxFillDepthsink) = dElev
                sinkFeat.Value(idxFillVolumesink) = tbnlRow.Value(sinkAttributeTable.FindField(sinkDrainAreaDataset.BrowseName & ":SUM")) * (meanCellSize ^ 2) * uFactor

                ' BOTTOMELEV is the lowest DEM value in the watershed zone. DRAINAREA counts every
                ' cell of that zone, not just the flooded ones.
                lElev = tbnlRow.Value(sinkAttributeTable.FindField(sinkZonalDataset.BrowseName & ":MIN")) * uFactor
                sinkFeat.Value(idxFillBottomsink) = lElev

                sinkFeat.Value(idxDrainAreasink) = tbnlRow.Value(sinkAttributeTable.FindField(sinkZonalDataset.BrowseName & ":COUNT")) * (meanCellSize ^ 2)
                ' FILLELEV is the bottom plus the maximum depth; for example, 100.0 + 2.5 = 102.5.
                ' ISSINK is written as 0 for every sink.
                sinkFeat.Value(idxFillElevsink) = lElev + dElev
                sinkFeat.Value(idxISSINKsink) = 0
                ' DRAINID takes the HYDROID of the drainage polygon joined on the same GRIDID.
                ' Joined feature class fields are qualified with "." and table fields with ":".
                sinkFeat.Value(idxDrainIDsink) = tbnlRow.Value(sinkAttributeTable.FindField(sinkPolyDataset.BrowseName & ".HYDROID"))
                sinkFeat.Store()
                commCt = commCt + 1
                ' Saves and restarts the edit session every 2500 rows here, not every 5000.
                If commCt = 2500 Then
                    apConfig.Editor.StopOperation("")
                    apConfig.Editor.StopEditing(True)
                    Windows.Forms.Application.DoEvents()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    apConfig.Editor.StartEditing(sinkWorkspace)
                    apConfig.Editor.StartOperation()
                    commCt = 0
                End If

                tbnlRow = tbnlCur.NextRow
            End While
            If Not tbnlCur Is Nothing Then
                Marshal.ReleaseComObject(tbnlCur)
                tbnlCur = Nothing
            End If
            If apConfig.Editor.EditState = esriEditState.esriStateEditing Then
                apConfig.Editor.StopOperation("")
                apConfig.Editor.StopEditing(True)
            End If
            ' Removes the joins so the sink layer shows only its own fields again.
            m_apConfigHydro.RemoveAllJoinsLayer(sinkFLayer)
            Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            If apProgMgr.iProgDebug > 0 Then m_utilsGen.AddRasterLayer(m_app, rdSinkWsh.CreateDefaultRaster, "sinkWatershed", True, True)

            SinkEvaluationWk = "Sink evaluation successfully completed!"
            GoTo WrapUp

        Catch ex As Exception
            ' On failure, abandons the current edit operation without saving; batches saved
            ' earlier stay in the targets. It also releases the row cursor and removes any joins.
            If startedEditing AndAlso apConfig.Editor.EditState = esriEditState.esriStateEditing Then
                apConfig.Editor.StopOperation("")
                apConfig.Editor.StopEditing(False)
            End If
            If Not tbnlCur Is Nothing Then
                Marshal.ReleaseComObject(tbnlCur)
                tbnlCur = Nothing
            End If
            If Not joinedLayer Is Nothing Then m_apConfigHydro.RemoveAllJoinsLayer(joinedLayer)
            ' Returns the full exception text as the user message.
            SinkEvaluationWk = ex.ToString
            GoTo WrapUp
        Finally
            ' Runs on every exit, including GoTo and Exit Function. It refreshes the view,
            ' releases the cursors, deletes the temporary polygon classes and removes the
            ' framework's temporary files and AHTemp files.
            m_activeview.Refresh()
            If Not fdissolveCursor Is Nothing Then
                Marshal.ReleaseComObject(fdissolveCursor)
                fdissolveCursor = Nothing
            End If
            If Not fsinkPolyCursor Is Nothing Then
                Marshal.ReleaseComObject(fsinkPolyCursor)
                fsinkPolyCursor = Nothing
            End If
            If Not tbnlCur Is Nothing Then
                Marshal.ReleaseComObject(tbnlCur)
                tbnlCur = Nothing
            End If
            If Not sinkTemp Is Nothing Then
                If sinkTemp.CanDelete Then sinkTemp.Delete()
            End If
            If Not sinkDrainageTemp Is Nothing Then
                If sinkDrainageTemp.CanDelete Then sinkDrainageTemp.Delete()
            End If
            apProgMgr.pUtils.try2RemoveTempFiles("", "")
            If Not tempWorkspace Is Nothing Then apProgMgr.pUtils.try2RemoveTempFiles(tempWorkspace.PathName, "AHTemp")
        End Try
WrapUp:
    End Function


    ''' <summary>
    ''' Joins a table to a layer through an in-memory one-to-one relationship class as a left outer
    ''' join, so every feature is kept. Opening it on DisplayFeatureClass lets each join build on
    ''' the earlier ones, as the worker's three calls require. Returns False on any error instead of
    ''' throwing.
    ''' </summary>
    Public Function JoinTableToLayer( _
        ByVal pFeatureLayer As IGeoFeatureLayer, _
        ByVal pTable As ITable, _
        ByVal sLayerField As String, _
        ByVal sTableField As String) As Boolean

        Try
            Dim pRelationshipClass As IRelationshipClass
            Dim pMemoryRelFact As IMemoryRelationshipClassFactory
            Dim pDisplayRC As IDisplayRelationshipClass

            ' Create a new in memory relationship class.
            pMemoryRelFact = New MemoryRelationshipClassFactory

            pRelationshipClass = pMemoryRelFact.Open("Join", _
                                                     pFeatureLayer.DisplayFeatureClass, _
                                                     sLayerField, _
                                                     pTable, _
                                                     sTableField, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

            pDisplayRC = pFeatureLayer
            pDisplayRC.DisplayRelationshipClass(pRelationshipClass, _
                                                esriJoinType.esriLeftOuterJoin)

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function


End Class

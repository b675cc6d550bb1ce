' Builds a levelled DEM in ArcMap: cells inside lake polygons get a fill elevation, and all other
' cells keep the raw DEM values. OnCreate sets the captions and the help topic. OnClick checks
' that the document is saved and that Spatial Analyst is licensed, then calls SinkBurnWp.
' SinkBurnWp resolves the RawDEM, Lake and LevelDEM layers through the framework and passes them
' to SinkBurnWk. SinkBurnWk asks for the fill source: a numeric lake field, or "None" to derive
' each lake's rim minimum from the DEM and also write it to LEVELELEV. It then saves the result as
' a permanent grid and adds it to the map.
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.System
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports ESRI.APWR.ApHydro

Imports Microsoft.VisualBasic

Imports ApFramework9

''' <summary>
''' The ComClass GUIDs expose this BaseCommand to COM; the inherited m_caption, m_category and help
''' fields are filled in OnCreate.
''' </summary>
<ComClass(SinkBurn.ClassId, SinkBurn.InterfaceId, SinkBurn.EventsId)> _
Public Class SinkBurn
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration to add the class to the ArcMap commands component category,
    ''' so ArcMap can list the command.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Mirror of Reg: removes the class from the ArcMap commands category when it is unregistered.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Unregister(regKey)

    End Sub

#End Region

#Region "Variables"
    ''' <summary>
    ''' These GUIDs identify the class, its interface and its events interface to COM; changing them
    ''' makes ArcMap see a different command.
    ''' </summary>
    Public Const ClassId As String = "B0389458-AEB8-4840-9E48-6E538B576A97"
    Public Const InterfaceId As String = "321BCE5B-F9A2-42E9-B0AB-127F940C4C26"
    Public Const EventsId As String = "C0BC7043-661E-4001-9314-67A56AD521C3"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Set only in OnCreate; SinkBurnWk uses it for the selection cursor, interior points, adding
    ''' the output raster and restoring the selection.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Built once in OnCreate and handed to the layer-picking dialog in SinkBurnWp.
    ''' </summary>
    Private m_helpTopic As String
#End Region

#Region "Constructor"
    Public Sub New()
        ' Used by SinkBurnWk to add debug rasters and to write the permanent output grid.
        m_utilsGen = New ApFramework9.ApUtilsGenClass
        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Fields are initialised only for an ArcMap hook; with any other hook m_app stays
            ' Nothing, so OnClick fails into its own Catch.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                m_caption = "Level DEM"
                m_category = "ArcHydroNet" 'localizable text
                m_message = "Level DEM"   'localizable text
                m_toolTip = "Level DEM" 'localizable text
                m_name = "Level DEM"
                m_helpFile = ApConfig.helpFileName
                m_helpID = ApKeyConstantsHydro.CmdSinkBurn
                ' The help topic comes from the "SinkBurn" function parameter in the
                ' configuration.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "SinkBurn", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
                ' An empty setting falls back to the caption.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Example: caption "Level DEM" gives "::/ARCHYDRO_rtf/Level_DEM", because spaces
                ' become underscores after trimming.
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try


    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The document and focus map are read again on each click, so the run uses the map
            ' that is active now, not the one active at creation.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)


            Dim pUtils As ApUtilsGen
            pUtils = ApConfig.apProgMgr.pUtils
            ' The run stops here unless the helper reports the document as saved.
            If Not pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False) Then Exit Sub

            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 means the final status message is shown to the user.
            SinkBurnWp(0)


        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Private Sub SinkBurnWp(Optional ByVal silent As Integer = 0)
        ' ArcHydro workflow
        'This workflow scales the rim of the lake polygons down to their minimum value
        Try
            ' Without the framework's program manager, none of the layer, config or utility calls
            ' below can work.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim layers As ApLayers
            layers = New ApLayers

            Dim layer As ApLayer
            'Create new layers for the Level DEM

            layer = layers.Create("RawDEM", True, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite)
            ' Layers are keyed by tag name; SinkBurnWk looks them up as "RawDEM", "Lake" and
            ' "LevelDEM", so the tags must match there.
            layers.Add(layer, layer.TagName)
            layer = layers.Create("Lake", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon)
            layers.Add(layer, layer.TagName)

            Dim field As ApField
            Dim fields As ApFields
            ' `layer` still refers to Lake here, so both fields belong to the lake layer: FILLELEV
            ' is optional and LEVELELEV must exist.
            fields = layer.Fields
            field = fields.Create("FILLELEV")
            fields.Add(field, field.TagName)
            field = fields.Create("LEVELELEV", ApFieldMustExist.apMustExist)
            fields.Add(field, field.TagName)

            ' The output layer's TargetLocation, TargetDatasets and Name later decide where the
            ' Level DEM grid is written and what it is called.
            layer = layers.Create("LevelDEM")
            layers.Add(layer, layer.TagName)


            'Get the required input grids and feature layers  choose existing apLayers filtering layers for raster and feature layers
            Dim dict As dCollection
            ' The settings for the layer picker (title, help, verify flag, map name, config node)
            ' are keyed by resource strings.
            dict = New dCollection
            dict.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            dict.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            dict.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            dict.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            dict.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            Dim configFile As String
            configFile = "ArcHydroTools.xml"
            dict.Add(ApConfig.configNodeName(configFile), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' The returned collection holds the resolved ApLayers at item 0 and an ApError at item
            ' 1.
            dict = ApConfig.apProgMgr.GetApLayersByCollection(layers, dict)

            If dict Is Nothing Then
                Dim strMsg As String
                strMsg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(strMsg)
            End If

            layers = CType(dict.GetValue(0), ApLayers)
            If layers Is Nothing Then
                Dim err As ApError
                err = CType(dict.GetValue(1), ApError)
                If Not err Is Nothing Then
                    Dim strMsg As String
                    strMsg = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel exits quietly; any other error becomes an exception that the
                    ' Catch below reports.
                    If err.Number <> ApErrorCode.ApCancel Then
                        strMsg = err.toString & " " & strMsg
                        Throw New ApplicationException(strMsg)
                    Else ' do nothing
                        Exit Sub
                    End If
                End If
            Else
                If layers.Count = 0 Then
                    Dim strMsg As String
                    strMsg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(strMsg)
                End If

                'Now we have the apLayers we need
                Dim thisMsg As String = SinkBurnWk(layers, m_caption)
                ' In VB a Nothing string equals "", so a cancelled form in SinkBurnWk produces no
                ' message box.
                If thisMsg <> "" AndAlso silent = 0 Then
                    MsgBox(thisMsg, MsgBoxStyle.Information, m_caption)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "SinkBurnWp")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the levelling and returns a status or error text instead of throwing. It needs m_app,
    ''' m_map, m_activeview and m_mousecursor already set by OnCreate and OnClick.
    ''' </summary>
    Public Function SinkBurnWk(ByVal apLayers As ApLayers, ByVal title As String) As String


        Dim lakeCursor As IFeatureCursor
        Dim springCursor As IFeatureCursor
        Dim frmSink As frmSinkBurn = Nothing
        ' Lets the Catch abandon the edit session only when this call started one.
        Dim startedEditing As Boolean = False
        Try
            'First the raw DEM
            Dim pRasterLayer As IRasterLayer
            Dim cellValue As String
            Dim rawDemLayer As ApLayer
            rawDemLayer = apLayers.GetApLayerByTagName("RawDEM")
            pRasterLayer = rawDemLayer.pLayer
            Dim pGeoDataset As IGeoDataset
            pGeoDataset = pRasterLayer.Raster
            'Add the ApLayer for the LevelDEM
            Dim apLayerLevelDEM As ApLayer
            apLayerLevelDEM = apLayers.GetApLayerByTagName("LevelDEM")

            'Now the feature class of lakes
            Dim apLayerLake As ApLayer
            Dim lakeLayer As IFeatureLayer
            Dim lakeFC As IFeatureClass

            apLayerLake = apLayers.GetApLayerByTagName("Lake")
            lakeLayer = apLayerLake.pLayer
            lakeFC = lakeLayer.FeatureClass

            ' Re-reads the field indexes against the lake feature class, so the .index values used
            ' below are valid; a missing FILLELEV gets -1.
            apLayerLake.Fields.UpdateFieldsIndex(lakeFC)

            Dim apFieldFillElev As ApField
            Dim ifieldFillElevindex As Long
            apFieldFillElev = apLayerLake.Fields.GetApFieldByTagName("FILLELEV")

            ifieldFillElevindex = apFieldFillElev.index
            Dim apFieldLevelElev As ApField
            apFieldLevelElev = apLayerLake.Fields.GetApFieldByTagName("LEVELELEV")

            Dim field As IField
            Dim fields As IFields
            Dim showFields As ArrayList
            Dim i As Integer
            showFields = New ArrayList
            fields = lakeFC.Fields

            ' Determine which lake fields are valid to show in Form
            If ifieldFillElevindex > -1 Then showFields.Add(apFieldFillElev.Name)

            ' Only numeric fields are offered. Example: FILLELEV and AREA (double) plus NAME
            ' (string) give FILLELEV, AREA, None. The case-insensitive compare keeps FILLELEV from
            ' being listed twice.
            For i = 0 To fields.FieldCount - 1
                field = fields.Field(i)
                If (field.Type = esriFieldType.esriFieldTypeDouble Or _
                   field.Type = esriFieldType.esriFieldTypeInteger Or _
                   field.Type = esriFieldType.esriFieldTypeSmallInteger) AndAlso _
                   String.Compare(field.Name, apFieldFillElev.Name, True) <> 0 Then showFields.Add(field.Name)
            Next i
            ' "None" is always last; picking it selects the DEM-derived branch below.
            showFields.Add("None")

            frmSink = New frmSinkBurn(showFields)
            frmSink.txtDepression.Text = apLayerLake.Name
            ' The form is kept in the shared FRM_SINKBURN, which is read after ShowDialog for
            ' bCancel and cboFillField.
            ApConfigHydro.FRM_SINKBURN = frmSink
            ApConfigHydro.FRM_SINKBURN.ShowDialog()
            If ApConfigHydro.FRM_SINKBURN Is Nothing Then Exit Function
            If ApConfigHydro.FRM_SINKBURN.bCancel = True Then Exit Function

            Dim pDataset As IDataset
            Dim pWorkspace As IWorkspace
            pDataset = lakeFC
            pWorkspace = pDataset.Workspace

            ' Utilize the APWR RasterHelper to set the default environment
            Dim apRasterHelper As New RasterHelper
            Dim pEnvironment As IRasterAnalysisEnvironment
            Dim cellSizeString As String
            ' The raster environment is taken from the raw DEM, so every derived raster shares its
            ' cells. cellSizeString is passed by reference and reused later for messages.
            pEnvironment = RasterHelper.SetNewDefaultEnvironment(CType(pGeoDataset, IGeoDataset), cellSizeString)

            ' Determine if the selection set should be used.
            Dim pCount As Long
            Dim pSelSet As ISelectionSet
            Dim pUsingSelSet As Boolean
            ' Fills lakeCursor, pSelSet and pUsingSelSet; a non-empty return means the selection
            ' could not be read.
            cellValue = m_apConfigHydro.GetSelectionFeatureLayer(lakeLayer, lakeCursor, pCount, pSelSet, pUsingSelSet)

            If cellValue <> "" Then
                SinkBurnWk = "Could not get the selection set for " & apLayerLake.Name & ",Operation cancelled!"
                Exit Function
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing zone grid for lakes"

            ' Create a feature class descriptor based on the existing feature class.
            Dim pFCDescriptor As IFeatureClassDescriptor
            pFCDescriptor = New FeatureClassDescriptor

            ' Create the area of interest from the lake layer. Use the OBJECTID field for the 
            ' function to return the value for each feature.
            If pUsingSelSet = True Then
                ' When pUsingSelSet is True, the zones come from the whole feature class;
                ' otherwise they come from pSelSet. Only the whole-class path checks for zero
                ' features.
                If lakeFC.FeatureCount(Nothing) = 0 Then
                    SinkBurnWk = lakeFC.AliasName & " is an empty feature class."
                    Exit Function
                End If

                pFCDescriptor.Create(lakeFC, Nothing, lakeFC.OIDFieldName)
            Else
                pFCDescriptor.CreateFromSelectionSet(pSelSet, Nothing, lakeFC.OIDFieldName)
            End If



            Dim pConvertOp As IRasterConvertHelper
            pConvertOp = New RasterConvertHelper

            Dim zoneGeo As IGeoDataset
            ' Each lake polygon becomes a zone whose value is its OID. Cells outside all lakes are
            ' NoData, which the IsNull step relies on.
            zoneGeo = pConvertOp.ToRaster1(pFCDescriptor, "GRID", pEnvironment)

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing fill elevation for lakes"

            'Create the fill elevation grid first
            Dim fillElevGeo As IGeoDataset
            If ApConfigHydro.FRM_SINKBURN.cboFillField.Text = "None" Then
                Dim factor As String
                factor = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "SinkEvaluation", "IntegerFactor")
                ' Example: an empty setting gives 1000, a non-numeric setting such as "abc" gives
                ' 1000, and "100" stays 100.
                factor = IIf(factor = "", 1000, factor)
                factor = IIf(IsNumeric(factor), factor, 1000)
                Dim pRasterConstGeo As IGeoDataset
                Dim pRasterMathOps As IMathOp
                Dim pRasterMaker As IRasterMakerOp
                pRasterMaker = New RasterMakerOp
                pRasterConstGeo = pRasterMaker.MakeConstant(CDbl(factor), False)

                pRasterMathOps = New RasterMathOps
                ' The constant is made float, so the later Divide returns fractional elevations.
                pRasterConstGeo = pRasterMathOps.Float(pRasterConstGeo)
                Dim pIntegerDEM As IGeoDataset
                ' Example with a factor of 1000: 123.4567 × 1000 = 123456.7, and Int gives 123456.
                ' Elevations keep 1/factor precision.
                pIntegerDEM = pRasterMathOps.Int(pRasterMathOps.Times(pGeoDataset, pRasterConstGeo))
                'Create a mask for the lake polygons
                Dim pRasterZonalOp As IZonalOp
                pRasterZonalOp = New RasterZonalOp

                Dim newzoneGeo As IGeoDataset
                Dim pGeneralizeOp As IGeneralizeOp
                pGeneralizeOp = New RasterGeneralizeOp
                ' Splits each lake zone into groups of connected cells, so separate pieces of one
                ' zone are filled independently.
                newzoneGeo = pGeneralizeOp.RegionGroup(zoneGeo, True, True, False)
                ' ZonalFill gives each region the minimum weight found along its boundary, which
                ' is the lowest rim elevation.
                fillElevGeo = pRasterZonalOp.ZonalFill(newzoneGeo, pIntegerDEM)
                ' Scales back to elevation units. Example: 123456 / 1000 = 123.456.
                fillElevGeo = pRasterMathOps.Divide(fillElevGeo, pRasterConstGeo)

                'Now make sure that there aren't any other depressions in the DEM
                'Not sure that this part is necessary
                'will use raster  lets get 0.1*meancellsize
                Dim lnewFeature As Long
                Dim pRasterLayer2 As IRasterLayer
                pRasterLayer2 = New RasterLayer
                ' The fill raster is wrapped in a layer because GetCellValue samples a raster
                ' layer at a point.
                pRasterLayer2.CreateFromRaster(fillElevGeo)
                Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
                Dim zBuffer, meanCellSize As Double
                meanCellSize = RasterHelper.GetMeanCellSize(pGeoDataset, cellSizeString)
                ' Example: a mean cell size of 30 gives an interior buffer of 3.
                zBuffer = meanCellSize * 0.1

                'Now read the value for each of the lake polygons from the fillElevGrid
                Dim apGdbHelper As New GDBHelper
                ' Determine the z conversion factor.
                Dim zFactor As Double
                ' cellSizeString serves as the message output; if it is non-empty, no z unit
                ' factor was found.
                zFactor = GDBHelper.ReturnZUnitFactor(pGeoDataset, m_map, cellSizeString)
                If cellSizeString <> "" Then
                    Dim msgString As String = "Spatial reference does not have a z unit factor,"
                    msgString &= vbNewLine & "Do you want to use the linear unit factor instead?"
                    If MsgBox(msgString, MsgBoxStyle.YesNo, "Unit Conversion") = MsgBoxResult.No Then
                        ' Answering No returns "", so the caller shows nothing.
                        SinkBurnWk = ""
                        Exit Function
                    Else
                        cellSizeString = ""
                        zFactor = GDBHelper.ReturnLinearUnitFactor(pGeoDataset, m_map, cellSizeString)
                        If cellSizeString <> "" Then
                            SinkBurnWk = cellSizeString
                            Exit Function
                        End If
                    End If
                End If
                ' Edits are made in the lake feature class's workspace. startedEditing tells the
                ' Catch that there may be edits to discard.
                ApConfig.Editor.StartEditing(pWorkspace)
                startedEditing = True
                ApConfig.Editor.StartOperation()

                Dim lakeFeature As IFeature
                lakeFeature = lakeCursor.NextFeature
                Do Until lakeFeature Is Nothing
                    m_app.StatusBar.Message(0) = "Assigning Level Elevation for the lakes..."

                    ' A point inside the polygon makes the sample fall within that lake's filled
                    ' region.
                    pPoint = m_apConfigHydro.GetCentroidWithinPoly(lakeFeature, zBuffer)
                    cellValue = RasterHelper.GetCellValue(pPoint, pRasterLayer2, cellSizeString)
                    ' A non-numeric sample leaves LEVELELEV unchanged, but the feature is still
                    ' stored.
                    If IsNumeric(cellValue) Then lakeFeature.Value(apFieldLevelElev.index) = Val(cellValue) * zFactor

                    lakeFeature.Store()
                    lnewFeature = lnewFeature + 1
                    ' Every 2500 stores, the edits are saved and a new session starts. Example:
                    ' 6000 lakes are saved at 2500 and 5000, and the last 1000 are saved after the
                    ' loop.
                    If lnewFeature = 2500 Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)

                        ' Between chunks, pending messages are processed and COM wrappers are
                        ' collected before editing restarts.
                        System.Windows.Forms.Application.DoEvents()
                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()

                        ApConfig.Editor.StartEditing(pWorkspace)
                        ApConfig.Editor.StartOperation()

                        lnewFeature = 0
                    End If
                    lakeFeature = lakeCursor.NextFeature
                Loop
                ' Saves the remainder only if a session is still open.
                If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                End If

                If Not lakeCursor Is Nothing Then
                    ' The cursor is released as soon as editing ends; setting it to Nothing stops
                    ' Finally from releasing it a second time.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(lakeCursor)
                    lakeCursor = Nothing
                End If

                System.Windows.Forms.Application.DoEvents()
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            Else
                'Make the feature class into a raster
                Dim pFCDescriptorSpring As IFeatureClassDescriptor
                pFCDescriptorSpring = New FeatureClassDescriptor

                ' Create the area of interest from the lake layer. Use the OBJECTID field for the 
                ' function to return the value for each feature.
                If pUsingSelSet = True Then
                    ' In the field branch, lake cells take the chosen field's value directly;
                    ' LEVELELEV is not written and no edit session is opened.
                    pFCDescriptorSpring.Create(lakeFC, Nothing, ApConfigHydro.FRM_SINKBURN.cboFillField.Text)
                Else
                    pFCDescriptorSpring.CreateFromSelectionSet(pSelSet, Nothing, ApConfigHydro.FRM_SINKBURN.cboFillField.Text)
                End If

                pConvertOp = New RasterConvertHelper

                fillElevGeo = pConvertOp.ToRaster1(pFCDescriptorSpring, "GRID", pEnvironment)

            End If

            Dim pconditionalOps As IConditionalOp
            pconditionalOps = New RasterConditionalOp

            Dim pMathOps As ILogicalOp
            pMathOps = New RasterMathOps
            'Have to return the location of Nulls
            Dim isNullGeo As IGeoDataset
            ' IsNull is true for cells outside every lake zone.
            isNullGeo = pMathOps.IsNull(zoneGeo)

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing Level DEM"

            Dim burnGeo As IGeoDataset
            ' Where IsNull is true the raw DEM is kept; elsewhere the fill elevation is used.
            ' Example: 130.2 outside a lake stays 130.2, and a lake cell becomes 123.456.
            burnGeo = pconditionalOps.Con(isNullGeo, pGeoDataset, fillElevGeo)

            'Add the Level DEM to the ArcMap table of contents
            'Need this just to get the extension

            If ApConfig.apProgMgr.iProgDebug > 0 Then
                ' The intermediate rasters are added to the map only when debugging is enabled.
                m_utilsGen.AddRasterLayer(m_app, CType(zoneGeo, IRaster), "zoneGeo")
                m_utilsGen.AddRasterLayer(m_app, CType(isNullGeo, IRaster), "condGeo")
                m_utilsGen.AddRasterLayer(m_app, CType(fillElevGeo, IRaster), "fillElevGeo")
                m_utilsGen.AddRasterLayer(m_app, CType(burnGeo, IRaster), "burnGeo")

            End If

            Dim pRasterDataset As IRasterDataset
            ' The output is written to TargetLocation & TargetDatasets under the LevelDEM name,
            ' and added to the map only if a dataset comes back.
            pRasterDataset = m_utilsGen.MakePermanentGrid(CType(burnGeo, IRaster), _
                apLayerLevelDEM.TargetLocation & apLayerLevelDEM.TargetDatasets, apLayerLevelDEM.Name)
            If Not pRasterDataset Is Nothing Then
                m_apConfigHydro.AddRasterDatasetToMap(m_app, pRasterDataset, apLayerLevelDEM.Name, False, False)
            End If

            If pUsingSelSet = False Then
                ' When the selection set was used, it is reapplied to the lake layer.
                m_apConfigHydro.ReAssignSelectionSet(m_map, lakeLayer, pSelSet)
            End If

            SinkBurnWk = "Level DEM operation successfully completed!"

        Catch ex As Exception
            ' StopEditing(False) discards only the edits since the last save; chunks of 2500 saved
            ' earlier remain.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The full exception text becomes the returned message, which SinkBurnWp displays.
            SinkBurnWk = ex.ToString
        Finally
            ' Finally also runs after each early Exit Function, so the form is disposed and the
            ' cursors are released on cancel as well.
            m_activeview.Refresh()
            If Not frmSink Is Nothing Then
                frmSink.Dispose()
            End If
            If Not lakeCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(lakeCursor)
                lakeCursor = Nothing
            End If
            If Not springCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(springCursor)
                springCursor = Nothing
            End If
        End Try
    End Function


End Class

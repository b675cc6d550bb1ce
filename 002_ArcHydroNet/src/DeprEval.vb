' Adds an ArcMap command that finds depressions in a DEM and writes their polygons, drainage areas
' and attributes into two chosen polygon layers. OnCreate sets the captions and builds the help
' topic. OnClick refreshes the document and map references, checks that the document is saved,
' checks the Spatial Analyst license, creates the shared mouse cursor and calls deprEvaluationWp.
' That routine describes the required layers and fields, lets the framework resolve them through a
' selection dialog, and passes the result to DeprEvaluationWk. DeprEvaluationWk does the raster
' analysis, builds temporary polygons in a scratch file geodatabase, copies them into the targets
' in batched edit sessions, and fills attributes through joins made by JoinTableToLayer. It reads
' m_map, m_mousecursor and m_activeview, so OnClick must run before it.
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.APWR.ApHydro
Imports ApHydro = ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.Editor

Imports ApFramework9

''' <summary>
''' The ComClass attribute uses the three identifiers below to expose the class to COM, which lets
''' ArcMap create it as a command.
''' </summary>
<ComClass(DeprEval.ClassId, DeprEval.InterfaceId, DeprEval.EventsId)> _
Public Class DeprEval
	Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"

    ''' <summary>
    ''' Changing any of these identifiers makes COM register the command as a different class.
    ''' </summary>
    Public Const ClassId As String = "525cc90e-b343-4f3b-980b-fa0f15f29a97"
    Public Const InterfaceId As String = "f9dd7b68-9b41-4681-a938-5c1f5045ac60"
    Public Const EventsId As String = "759927b2-beb6-408d-a2e2-9f4db43884fb"

#End Region

    'This is a global declaration area
    'These are your variable declarations that you can use anywhere in this
    'class.
    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are read again on every click, so they always refer to the map
    ''' that has focus when the command runs.
    ''' </summary>
    Private m_doc As IMxDocument
    ''' <summary>
    ''' The worker uses the map's name to find the raster output location and passes the map to the
    ''' unit-factor helpers.
    ''' </summary>
    Private m_map As IMap
    ''' <summary>
    ''' This is set to the focus map through its IActiveView interface, and the worker's Finally
    ''' block refreshes it after every run, whether it succeeds or fails.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' This is created in OnClick and used by the worker at each long step, so the worker cannot
    ''' run before the first click.
    ''' </summary>
    Private m_mousecursor As IMouseCursor 'mouse cursor
    ''' <summary>
    ''' Built in OnCreate. It supplies the geoprocessing dissolve and the join removal that the
    ''' worker uses.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro

    ''' <summary>
    ''' General helper used to open the raster workspace, pick unique grid names, make permanent
    ''' grids and add debug layers.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass
    ''' <summary>
    ''' Holds the help path built in OnCreate. It is passed to the layer-selection dialog.
    ''' </summary>
    Private m_helpTopic As String

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' COM registration calls this and adds the class to the ArcMap commands category so it appears
    ''' among the available commands. Unreg below removes it again.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)

    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Construction only runs the base command constructor. All real setup waits for OnCreate,
    ''' which receives the application hook.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
        Catch errorObject As Exception
            MsgBox("ApCommand construction failure: " & errorObject.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Setup happens only when the hook is an ArcMap application. Under any other host the caption,
    ''' category and help topic stay unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then

                m_app = DirectCast(hook, IApplication)
                m_doc = m_app.Document

                m_apConfigHydro = New ApConfigHydro(m_app, False)

                m_caption = "Depression Evaluation"   'localizable text
                m_category = "ArcHydroNet"
                m_message = "Depression Evaluation"
                m_toolTip = "Depression Evaluation"
                m_name = "Depression Evaluation" 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

                m_helpFile = ApConfig.helpFileName
                m_helpID = 198
                ' Reads a configured help topic for this function, using the resource help-topic
                ' string as the lookup default.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DepressionEvaluation", _
                       DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).GetResString(ApKeyConstants.apResHelpTopic))
                ' An empty configured topic falls back to the caption. For example, "Depression
                ' Evaluation" becomes "::/ARCHYDRO_rtf/Depression_Evaluation" after trimming and
                ' replacing spaces.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If

        Catch errorObject As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & errorObject.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' The command stops quietly when the document is unsaved. Any exception during activation,
    ''' including one from the license check, is shown as an activation failure.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The map is used as an IActiveView here, so the later Refresh redraws the focus map.
            m_activeview = m_map
            If Not DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.IsDocumentSaved(m_app, _
                    "Please save the ArcMap document before continuing.", m_caption, False) Then Exit Sub
            'check spatial analyst extension
            DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.CheckSpatialAnalystLicense()

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 means the result message from the worker is shown to the user.
            Call deprEvaluationWp(0)
        Catch errorObject As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & errorObject.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the layers and fields the worker needs and hands them, with dialog settings, to the
    ''' framework. It then reads the returned collection: key "0" holds the chosen layers and key
    ''' "1" holds an error. A cancel exits quietly. Every other failure is thrown and shown in a
    ''' message box titled with this routine's name, even when silent is nonzero.
    ''' </summary>
    Private Sub deprEvaluationWp(ByVal silent As Integer)
        'the arguments to this routine are:
        '   silent=0, the routine shows a message
        '   silent>0, the routine works silently
        '
        Dim pApFld As ApField
        Dim pApFlds As ApFields
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim pCollSelLayer As dCollection
        Dim myappException As System.ApplicationException
        Dim strExp As String
        Dim errLocal As ApError
        Dim strResult As String

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            pApLayers = New ApLayers
            With pApLayers
                ' These tag names are how DeprEvaluationWk finds each layer. Fields created with
                ' apMustExist must already exist in the chosen layer.
                pApLayer = .Create("DEM", True, ApLayerType.apRasterLayer)
                .Add(pApLayer)
                ' Target polygon class for the depressions. The worker creates one feature in it
                ' per depression region and then writes its attributes.
                pApLayer = .Create("Depression", False, ApLayerType.apFeatureLayer, ApLayerCreation.apCanAppendToFC, Nothing, esriGeometryType.esriGeometryPolygon)
                .Add(pApLayer)
            End With
            ' pApLayer still holds the Depression layer, because it was the last one created, so
            ' these fields attach to it. Reordering the Create calls would attach them to the
            ' wrong layer.
            pApFlds = pApLayer.Fields
            With pApFlds
                ' Every field must already exist in the chosen layer. The worker writes all of
                ' them except HYDROID, and reads the drainage layer's HYDROID into DRAINID
                ' instead.
                pApFld = .Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApFld)
                pApFld = .Create("GRIDID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApFld)
                pApFld = .Create("DRAINID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApFld)
                pApFld = .Create("ISSINK", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApFld)
                pApFld = .Create("FILLDEPTH", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApFld)
                pApFld = .Create("FILLAREA", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApFld)
                pApFld = .Create("FILLVOLUME", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApFld)
                pApFld = .Create("BOTTOMELEV", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApFld)
                pApFld = .Create("FILLELEV", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApFld)
                pApFld = .Create("DRAINAREA", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApFld)
            End With
            ' This layer receives one polygon per depression drainage area. Its GRIDID is the join
            ' key back to the Depression layer, and its HYDROID is copied into DRAINID.
            pApLayer = pApLayers.Create("DepressionDArea", False, ApLayerType.apFeatureLayer, ApLayerCreation.apCanAppendToFC, Nothing, esriGeometryType.esriGeometryPolygon)
            pApLayers.Add(pApLayer)
            pApFlds = pApLayer.Fields
            With pApFlds
                pApFld = .Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApFld)
                pApFld = .Create("GRIDID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApFld)
            End With

            ' The keys are resource strings from the program manager, so the dialog recognises the
            ' title, help file path, help topic, verify flag, map name and configuration node.
            pCollSelLayer = New dCollection
            With pCollSelLayer
                .Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
                .Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, _
                        ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))

                .Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
                .Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
                .Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
                .Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))
            End With
            ' The framework replaces the settings collection with its result. Nothing means the
            ' selection could not be carried out at all.
            pCollSelLayer = ApConfig.apProgMgr.GetApLayersByCollection(pApLayers, pCollSelLayer)
            If pCollSelLayer Is Nothing Then
                strExp = "Problem with input themes.  Operation cancelled!"
                myappException = New System.ApplicationException(strExp)
                Throw myappException
            End If
            pApLayers = pCollSelLayer.GetValue(CStr(0))
            If pApLayers Is Nothing Then
                ' Without chosen layers, the error stored under key "1" tells a user cancel apart
                ' from a real failure.
                errLocal = pCollSelLayer.GetValue(CStr(1))
                If Not errLocal Is Nothing Then
                    strExp = "Problem with input themes.  Operation cancelled!"
                    ' A cancel from the dialog ends the command with no message. Any other error
                    ' code is prefixed to the text and raised.
                    If errLocal.Number <> ApErrorCode.ApCancel Then  'cancel selected
                        strExp = errLocal.toString & " " & strExp
                        myappException = New System.ApplicationException(strExp)
                        Throw myappException
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' An empty layer set is treated as a failure, so the worker never runs without its
                ' three tagged layers.
                If pApLayers.Count = 0 Then
                    strExp = "Problem with input layers,Operation cancelled!"
                    myappException = New System.ApplicationException(strExp)
                    Throw myappException
                End If
                ' The worker reports both success and failure as text. It returns an empty string
                ' only when the user declines the unit fallback, and then nothing is shown.
                strResult = DeprEvaluationWk(pApLayers, m_caption)
                If strResult <> "" Then
                    If silent = 0 Then
                        MsgBox(strResult, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "deprEvaluationWp")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole analysis on the layers tagged DEM, Depression and DepressionDArea and returns
    ''' a message instead of throwing. Every early exit and every exception still passes through the
    ''' Finally block, which refreshes the view, releases cursors and deletes the two temporary
    ''' polygon classes. After an exception, only an open edit session is discarded; batches already
    ''' saved stay in the targets.
    ''' </summary>
    Public Function DeprEvaluationWk(ByVal apLayers As ApLayers, ByVal title As String) As String

        'the arguments to this routine are:
        '   apLayers = the input layers
        '   title = the form title
        Dim pStreamsFtrCursor As IFeatureCursor
        Dim pFeatureClass As IFeatureClass
        Dim pGridFtrCursor As IFeatureCursor
        Dim pVElayer As IFeatureLayer

        Dim pGeoDataset As IGeoDataset
        Dim pGeoDataset1 As IGeoDataset
        Dim pGeoDataset2 As IGeoDataset
        Dim pGeoDataset3 As IGeoDataset
        Dim pGeoDataset4 As IGeoDataset
        Dim pGeoDataset5 As IGeoDataset
        Dim pGeoDataset6 As IGeoDataset
        Dim pGeoDataset7 As IGeoDataset
        Dim pMathOP As IMathOp
        Dim pCondOp As IConditionalOp
        Dim pLogicalOp As ILogicalOp
        Dim pGeneralizeOp As IGeneralizeOp
        Dim pZonOp As IZonalOp
        Dim pConstGrid As IGeoDataset
        Dim pConstGrid1 As IGeoDataset


        Dim destFeatureWS As IWorkspace
        Dim pEditWorkspace As IWorkspace
        Dim pRasterWS As IWorkspace

        Dim pDataset As IDataset
        Dim pDLayerDataset As IDataset
        Dim pVEGridFeatureClass As IFeatureClass
        Dim pDeprDataset As IDataset
        Dim pDrainDataset As IDataset
        Dim pDrainDissolveDataset As IDataset
        Dim pDissolveDataset As IDataset

        Dim indexINGRID As Long
        Dim indexGridID As Long
        Dim indexTGridID As Long
        Dim indexDrainID As Long
        Dim indexIsSink As Long
        Dim indexFillarea As Long
        Dim indexFilldepth As Long
        Dim indexFillbottomelev As Long
        Dim indexFillelev As Long
        Dim indexFillvolume As Long
        Dim indexDepressionDArea As Long

        Dim pVEFtr As IFeature
        Dim pVEFtrBuffer As IFeature
        Dim pTFtrBuffer As IFeature
        Dim pStreamsTFtr As IFeature

        Dim counter As Long
        Dim numRecords As Long
        Dim recordCount As Long

        Dim strError As String
        Dim strError2 As String = ""
        Dim pVElayerDEM As ApLayer
        Dim pDLayer As ApLayer
        Dim pDAreaLayer As ApLayer
        Dim pDAreaFLayer As IFeatureLayer
        Dim pRasterLayer As IRasterLayer
        Dim pRasGeoDS As IGeoDataset
        Dim pCursor As ICursor
        Dim startedEditing As Boolean = False

        Try
            ' check the result parameter
            Dim resultstr As String = ApConfig.apProgMgr.GetFunctionParam( _
                ApConfig.configNodeName(""), "deprEvaluation", "DepressionAttributes", "")
            ' A missing or non-numeric DepressionAttributes parameter is normalised to 0.
            resultstr = IIf(resultstr = "", 0, resultstr)
            resultstr = IIf(IsNumeric(resultstr), resultstr, 0)
            Dim gridUnitConv As Double
            pVElayerDEM = apLayers.GetApLayerByTagName("DEM")
            pRasterLayer = pVElayerDEM.pLayer
            pRasGeoDS = pRasterLayer.Raster
            Dim apGDBHelper As New ApHydro.GDBHelper
            ' gridUnitConv scales every elevation-derived attribute: depth, volume and bottom
            ' elevation. For example, a factor of 0.5 turns a maximum fill of 10 raster units into
            ' a depth of 5. If the z factor is missing, the user may accept the linear factor
            ' instead. Choosing No returns an empty string, so the caller shows nothing.
            gridUnitConv = ApHydro.GDBHelper.ReturnZUnitFactor(pRasGeoDS, m_map, strError2)
            If strError2 <> "" Then
                Dim ss As String
                ss = "Spatial reference does not have a z unit factor,"
                ss += vbCrLf + "Do you want to use the linear unit factor instead?"
                If MsgBox(ss, MsgBoxStyle.YesNo, "Unit Conversion") = MsgBoxResult.No Then
                    DeprEvaluationWk = ""
                    Exit Function
                Else
                    strError2 = ""
                    gridUnitConv = ApHydro.GDBHelper.ReturnLinearUnitFactor(pRasGeoDS, m_map, strError2)
                    If strError2 <> "" Then
                        DeprEvaluationWk = strError2
                        Exit Function
                    End If
                End If

            End If

            Dim primaryStr As String
            ' The permanent depression-watershed grid is written to this configured raster
            ' location for the current map.
            primaryStr = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName(""), m_map.Name)
            pDLayer = apLayers.GetApLayerByTagName("Depression")
            pVElayer = pDLayer.pLayer
            pFeatureClass = pVElayer.FeatureClass
            ' Resolves each tag to its real column position in the chosen feature class. The index
            ' lookups below depend on this call coming first.
            pDLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            pDAreaLayer = apLayers.GetApLayerByTagName("DepressionDArea")
            pDAreaFLayer = pDAreaLayer.pLayer
            pVEGridFeatureClass = pDAreaFLayer.FeatureClass
            pDAreaLayer.Fields.UpdateFieldsIndex(pVEGridFeatureClass)

            ' These positions are used by the Value calls in the copy loops and the attribute
            ' loop.
            indexTGridID = pDAreaLayer.Fields.GetApFieldByTagName("HYDROID").index
            indexINGRID = pDAreaLayer.Fields.GetApFieldByTagName("GRIDID").index
            With pDLayer.Fields
                indexGridID = .GetApFieldByTagName("GRIDID").index
                indexDrainID = .GetApFieldByTagName("DRAINID").index
                indexIsSink = .GetApFieldByTagName("ISSINK").index
                indexFillarea = .GetApFieldByTagName("FILLAREA").index
                indexFilldepth = .GetApFieldByTagName("FILLDEPTH").index
                indexFillbottomelev = .GetApFieldByTagName("BOTTOMELEV").index
                indexFillelev = .GetApFieldByTagName("FILLELEV").index
                indexFillvolume = .GetApFieldByTagName("FILLVOLUME").index
                indexDepressionDArea = .GetApFieldByTagName("DRAINAREA").index
            End With

            ' Every edit session in this method is opened on the Depression feature class's
            ' workspace.
            pDataset = pFeatureClass
            pEditWorkspace = pDataset.Workspace 'copy of previous workspace
            Dim strTempWorkspace As String
            strTempWorkspace = System.IO.Path.GetTempPath
            Dim blnOpenExist As Boolean
            ' A scratch file geodatabase named AHTemp.gdb in the system temp folder holds the
            ' intermediate polygon classes. It is opened if it exists and created otherwise.
            destFeatureWS = DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.Try2OpenOrCreateFileGDB(strTempWorkspace, "AHTemp.gdb", _
                   DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pApp.hWnd, blnOpenExist)

            'delete the temporary feature classes if required
            pDeprDataset = DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.GetDatasetByName _
                                            (0, "", "", "deprTemp", esriDatasetType.esriDTFeatureClass, _
                                             destFeatureWS)
            ' Raster-to-polygon conversion writes under a fixed name, so a leftover deprTemp from
            ' an earlier run must go first. If it cannot be deleted, the method stops before any
            ' raster work.
            If Not pDeprDataset Is Nothing Then
                If pDeprDataset.CanDelete Then
                    pDeprDataset.Delete()
                Else
                    DeprEvaluationWk = "Could not delete the temporary featureclass deprTemp from workspace " & _
                        destFeatureWS.PathName & "!"
                    Exit Function
                End If
            End If
            pDrainDataset = DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.GetDatasetByName _
                                            (0, "", "", "deprDrainageTemp", esriDatasetType.esriDTFeatureClass, _
                                             destFeatureWS)
            ' The same rule applies to the leftover drainage polygons.
            If Not pDrainDataset Is Nothing Then
                If pDrainDataset.CanDelete Then
                    pDrainDataset.Delete()
                Else
                    DeprEvaluationWk = "Could not delete the temporary featureclass deprDrainageTemp from  " & _
                        destFeatureWS.PathName & "!"
                    Exit Function
                End If
            End If

            Dim pRasterHelper As New ApHydro.RasterHelper
            Dim gridSize As Double


            ' The Depression.Fill in Arc 10 has a different behavior.
            ' It must be the problem of the Environments
            ' All the other things remain.
            Dim rasEnv As IRasterAnalysisEnvironment = ApHydro.RasterHelper.SetNewDefaultEnvironment(pRasGeoDS, strError2)
            ' The mean cell size is squared to turn cell counts into areas. For example, 12 cells
            ' of size 30 give 12 × 900 = 10800.
            gridSize = ApHydro.RasterHelper.GetMeanCellSize(pRasGeoDS, strError2)
            Dim pHO As IHydrologyOp = New RasterHydrologyOp
            Dim pMO As IRasterMakerOp = New RasterMakerOp

            Dim pRasterStats As IRasterStatistics
            Dim blnBuildVAT As Boolean
            Dim pVAT As ITable
            Dim pDEDBarrier As IGeoDataset

            Dim pRasterDataset As IRasterDataset
            Dim pRasterBandCollection As IRasterBandCollection
            Dim pRasterBand As IRasterBand
            Dim pDBTable As ITable

            pMathOP = New RasterMathOps
            pCondOp = New RasterConditionalOp
            ' The logical operator comes from the RasterMathOps object, so that object must also
            ' implement ILogicalOp.
            pLogicalOp = New RasterMathOps
            pGeneralizeOp = New RasterGeneralizeOp
            pZonOp = New RasterZonalOp


            'Fill Sinks
            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Filling the DEM"

            ' Fill raises every sink to its spill level. Cells that fill raised therefore mark
            ' depressions.
            pGeoDataset2 = pHO.Fill(pRasGeoDS)

            'Identify deprs
            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing depressions"
            ' GreaterThan gives 1 only where filling raised the cell. Con then keeps the filled
            ' elevation there and leaves NoData elsewhere. Int truncates the values for
            ' RegionGroup. For example, a cell at 101.2 filled to 103.7 becomes 103, while an
            ' unchanged cell becomes NoData.
            pGeoDataset = pLogicalOp.GreaterThan(pGeoDataset2, pRasGeoDS)
            pGeoDataset1 = pCondOp.Con(pGeoDataset, pGeoDataset2)
            pGeoDataset1 = pMathOP.Int(pGeoDataset1)

            'check if a depression has been identified
            pRasterStats = ApHydro.RasterHelper.GetRasterStatistics(pGeoDataset1, strError2)
            ' If the statistics stay invalid after recalculation, the raster has no valid cells,
            ' which means filling raised nothing.
            If Not pRasterStats.IsValid Then
                pRasterStats.Recalculate()
                If Not pRasterStats.IsValid Then
                    DeprEvaluationWk = "No depression identified in this grid."
                    Exit Function
                End If
            End If

            'Ensure seperate depression groups are assigned unique zone numbers
            pGeoDataset3 = pGeneralizeOp.RegionGroup(pGeoDataset1, True, True, False)

            'Compute flow direction for DEM
            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing flow direction from DEM"

            pGeoDataset7 = pHO.FlowDirection(pRasGeoDS, False, False)

            'Compute flow direction for filled DEM
            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing flow direction from fill DEM"

            ' Flow direction is computed on the filled DEM so that flow continues across
            ' depression floors. It is made without a drop raster and without forcing flow at the
            ' edges.
            pGeoDataset6 = pHO.FlowDirection(pGeoDataset2, False, False)

            'Compute drainage area for depressions
            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing drainage area for depressions"
            ' Using the depression regions as pour zones, Watershed labels each cell with the
            ' number of the region it drains into. Cells that drain to no depression stay NoData.
            pGeoDataset5 = pHO.Watershed(pGeoDataset6, pGeoDataset3)

            ' open grid workspaces
            pRasterWS = m_utilsGen.OpenRasterWorkspace(primaryStr)

            ' save to a permanent raster dataset

            Dim deprWshGridName As String

            ' The watershed grid is saved as DeprWsh. If an existing DeprWsh cannot be deleted, a
            ' unique name in the same location is used instead.
            deprWshGridName = "DeprWsh"
            ' delete wsh grid
            pDataset = m_utilsGen.GetDatasetByName _
                                        (0, "", "", "DeprWsh", esriDatasetType.esriDTRasterDataset, _
                                         pRasterWS)
            If Not pDataset Is Nothing Then
                If pDataset.CanDelete Then
                    pDataset.Delete()
                Else
                    deprWshGridName = m_utilsGen.GetUniqueName("DeprWsh", primaryStr)
                End If
            End If

            ' make raster data set
            pRasterDataset = m_utilsGen.MakePermanentGrid(pGeoDataset5, primaryStr, deprWshGridName)

            ' Invalid statistics here mean no cell drains to any depression.
            pRasterStats = ApHydro.RasterHelper.GetRasterStatistics(pRasterDataset.CreateDefaultRaster, strError2)
            If Not pRasterStats.IsValid Then
                pRasterStats.Recalculate()
                If Not pRasterStats.IsValid Then
                    DeprEvaluationWk = "No depr watershed identified for the deprs."
                    Exit Function
                End If
            End If
            ' Build VAT
            blnBuildVAT = ApHydro.RasterHelper.BuildVAT(pRasterDataset.CompleteName, strError)

            pRasterBandCollection = pRasterDataset.CreateDefaultRaster
            pRasterBand = pRasterBandCollection.Item(0)
            ' If the band cannot be used as a table, the cast throws and the method returns the
            ' message below instead.
            Try
                pDBTable = pRasterBand
            Catch ex As Exception
                DeprEvaluationWk = "BUILD VAT might have failed. " + _
                    "Make sure that raster target location is not GDB and " + _
                    "the path does not contain space!"
                Exit Function
            End Try

            ' With debug level above zero, intermediate rasters are added to the map so they can
            ' be inspected.
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer( _
                    m_app, _
                    pRasterDataset.CreateDefaultRaster, _
                    deprWshGridName, _
                    True, _
                    True)
            End If
            ' ZonalFill gives every watershed zone the lowest DEM value found along its boundary,
            ' which is the level at which that zone spills.
            pDEDBarrier = pZonOp.ZonalFill(pRasterDataset.CreateDefaultRaster, pRasGeoDS)
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer( _
                    m_app, _
                    pDEDBarrier, _
                    "deprZonalFill", _
                    True, _
                    True)
            End If

            ' Compute difference
            pDEDBarrier = pMathOP.Minus(pDEDBarrier, pRasGeoDS)

            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer( _
                    m_app, _
                    pDEDBarrier, _
                    "deprFillMinusDEM", _
                    True, _
                    True)
            End If

            ' extract the fill area
            pConstGrid = pMO.MakeConstant(0, True)
            pConstGrid1 = pMO.MakeConstant(1, True)

            ' Only positive depths are kept and all other cells become NoData, so the cells left
            ' are exactly the cells a filled depression would cover.
            pGeoDataset4 = pCondOp.Con(pLogicalOp.GreaterThan(pDEDBarrier, pConstGrid), pDEDBarrier)
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer( _
                    m_app, _
                    pGeoDataset4, _
                    "deprFillExtent", _
                    True, _
                    True)
            End If
            ' zonal statistics of the fill area and the DEM
            pDBTable = pZonOp.ZonalStatisticsAsTable(pRasterDataset.CreateDefaultRaster, pGeoDataset4, True)
            ' Over the raw DEM, the same zones give the lowest elevation (MIN) and the total cell
            ' COUNT of each drainage area.
            pVAT = pZonOp.ZonalStatisticsAsTable(pRasterDataset.CreateDefaultRaster, pRasGeoDS, True)

            ' Initialize new Conversion Op
            Dim pRasterConversionOp As IConversionOp
            pRasterConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing drainage area for deprs .."

            ' The watershed grid becomes polygons in deprDrainageTemp, with the zone number in
            ' GRIDCODE. The class is then reopened by name as a feature class.
            pDrainDataset = pRasterConversionOp.RasterDataToPolygonFeatureData(pGeoDataset5, destFeatureWS, "deprDrainageTemp", False)
            Dim pVEGridFLayer As IFeatureLayer
            pVEGridFLayer = New FeatureLayer
            pDrainDataset = m_utilsGen.GetDatasetByName _
                                            (0, "", "", "deprDrainageTemp", esriDatasetType.esriDTFeatureClass, _
                                             destFeatureWS)
            pVEGridFLayer.FeatureClass = pDrainDataset

            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Dissolving depression drainage polygons .."

            pDrainDissolveDataset = DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.GetDatasetByName _
                                            (0, "", "", "deprDrainDissolve", esriDatasetType.esriDTFeatureClass, _
                                             destFeatureWS)
            ' A leftover dissolve output from an earlier run must be removed before the dissolve
            ' writes under the same name.
            If Not pDrainDissolveDataset Is Nothing Then
                If pDrainDissolveDataset.CanDelete Then
                    pDrainDissolveDataset.Delete()
                Else
                    DeprEvaluationWk = "Could not delete the temporary featureclass deprDrainDissolve from workspace " & _
                        destFeatureWS.PathName & "!"
                    Exit Function
                End If
            End If
            Call m_mousecursor.SetCursor(2)

            ' Dissolving on GRIDCODE merges the separate polygons of a zone, giving one drainage
            ' feature per depression. A Nothing result means the dissolve failed.
            Dim apFtrlyrGP As IFeatureLayer = m_apConfigHydro.DissolveFeaturesGP(m_app, "deprDrainageTemp", "deprDrainDissolve", _
                destFeatureWS, "GRIDCODE", strError)
            If apFtrlyrGP Is Nothing Then
                DeprEvaluationWk = "Could not dissolve the polygon deprDrainageTemp in " & _
                    destFeatureWS.PathName & "!"
                Exit Function
            End If
            Dim pDissoloveGridFeatureClass As IFeatureClass
            pDissoloveGridFeatureClass = apFtrlyrGP.FeatureClass
            pGridFtrCursor = pDissoloveGridFeatureClass.Search(Nothing, False)
            pVEFtr = pGridFtrCursor.NextFeature

            m_utilsGen.Try2RegisterAsVersioned(DirectCast(pFeatureClass, IDataset), True)
            ' startedEditing lets the Catch block discard only edit sessions that this method
            ' opened.
            ApConfig.Editor.StartEditing(pEditWorkspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Copying depr drainage area polygons to target location"
            counter = 0
            numRecords = 0
            recordCount = pDissoloveGridFeatureClass.FeatureCount(Nothing)

            Dim strGridCode As Long
            strGridCode = pDissoloveGridFeatureClass.FindField("GRIDCODE")
            ' Each dissolved drainage polygon becomes a new DepressionDArea feature, and its
            ' GRIDID is set to the zone number.
            Do While Not pVEFtr Is Nothing
                numRecords = numRecords + 1
                m_app.StatusBar.Message(0) = "Copying depression drainage area " & numRecords & " of " _
                    & recordCount & "..."
                pVEFtrBuffer = pVEGridFeatureClass.CreateFeature
                pVEFtrBuffer.Shape = pVEFtr.ShapeCopy
                pVEFtrBuffer.Value(indexINGRID) = pVEFtr.Value(strGridCode)
                pVEFtrBuffer.Store()
                counter = counter + 1
                ' Every 5000 features the edits are saved and the session is reopened, pumping
                ' messages and collecting garbage to release COM objects. For example, 12000
                ' features are saved at 5000 and 10000, and the final 2000 are saved after the
                ' loop.
                If counter = 5000 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    System.Windows.Forms.Application.DoEvents()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    ApConfig.Editor.StartEditing(pEditWorkspace)
                    ApConfig.Editor.StartOperation()
                    counter = 0
                End If
                pVEFtr = pGridFtrCursor.NextFeature
            Loop

            ' Saves the last partial batch.
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If
            If Not pGridFtrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGridFtrCursor)
                pGridFtrCursor = Nothing
            End If
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()


            'Convert DEM derived depressions to polygon features
            pDeprDataset = pRasterConversionOp.RasterDataToPolygonFeatureData(pGeoDataset3, destFeatureWS, "deprTemp", False)
            Dim epFLayer As IFeatureLayer
            epFLayer = New FeatureLayer
            pDeprDataset = m_utilsGen.GetDatasetByName _
                                            (0, "", "", "deprTemp", esriDatasetType.esriDTFeatureClass, _
                                             destFeatureWS)
            epFLayer.FeatureClass = pDeprDataset

            'Dissolve the depression polygons by grid code
            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Dissolving depr polygons .."

            pDissolveDataset = DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.GetDatasetByName _
                                            (0, "", "", "deprDissolve", esriDatasetType.esriDTFeatureClass, _
                                             destFeatureWS)
            If Not pDissolveDataset Is Nothing Then
                If pDissolveDataset.CanDelete Then
                    pDissolveDataset.Delete()
                Else
                    DeprEvaluationWk = "Could not delete the temporary featureclass deprDissolve from  " & _
                        destFeatureWS.PathName & "!"
                    Exit Function
                End If
            End If
            Call m_mousecursor.SetCursor(2)

            ' One Depression feature per region, again dissolved on GRIDCODE.
            apFtrlyrGP = m_apConfigHydro.DissolveFeaturesGP(m_app, "deprTemp", "deprDissolve", _
            destFeatureWS, "GRIDCODE", strError)
            If apFtrlyrGP Is Nothing Then
                DeprEvaluationWk = "Could not dissolve the polygon deprTemp in " & _
                    destFeatureWS.PathName & "!"
                Exit Function
            End If
            Dim pDiffGridFeatureClass As IFeatureClass
            pDiffGridFeatureClass = apFtrlyrGP.FeatureClass
            pStreamsFtrCursor = pDiffGridFeatureClass.Search(Nothing, False)
            pStreamsTFtr = pStreamsFtrCursor.NextFeature

            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Copying depr polygons to target location"

            ' The same batched edit pattern is used to copy the depression polygons. Each new
            ' feature's GRIDID is the region number that the joins match on.
            ApConfig.Editor.StartEditing(pEditWorkspace)
            ApConfig.Editor.StartOperation()
            counter = 0
            numRecords = 0
            recordCount = pDiffGridFeatureClass.FeatureCount(Nothing)
            strGridCode = pDiffGridFeatureClass.FindField("GRIDCODE")

            m_app.StatusBar.Message(0) = "Copying depression polygons to the target location"
            Do While Not pStreamsTFtr Is Nothing
                numRecords = numRecords + 1
                m_app.StatusBar.Message(0) = "Copying depr " & numRecords & " of " _
                    & recordCount & "..."
                pTFtrBuffer = pFeatureClass.CreateFeature
                pTFtrBuffer.Shape = pStreamsTFtr.ShapeCopy
                pTFtrBuffer.Value(indexGridID) = pStreamsTFtr.Value(strGridCode)
                pTFtrBuffer.Store()
                counter = counter + 1
                If counter = 5000 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    System.Windows.Forms.Application.DoEvents()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    ApConfig.Editor.StartEditing(pEditWorkspace)
                    ApConfig.Editor.StartOperation()
                    counter = 0
                End If
                pStreamsTFtr = pStreamsFtrCursor.NextFeature
            Loop

            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            Call m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing depression attributes"
            Dim pZonalFds As IDataset
            Dim pvarSelNames As IDataset
            Dim pFeatureLayer As IGeoFeatureLayer
            ' The BrowseName values of the two statistics tables and of the drainage class form
            ' the qualified names of the joined fields, such as name:COUNT.
            pZonalFds = pDBTable
            pvarSelNames = pVAT
            pDLayerDataset = pVEGridFeatureClass
            pFeatureLayer = pVElayer

            ' Three one-to-one left outer joins on GRIDID attach the fill statistics, the DEM
            ' statistics and the drainage feature to each depression. A depression with no match
            ' gets null joined values.
            JoinTableToLayer(pFeatureLayer, pDBTable, "GRIDID", "VALUE")
            JoinTableToLayer(pFeatureLayer, pVAT, "GRIDID", "VALUE")
            JoinTableToLayer(pFeatureLayer, pVEGridFeatureClass, "GRIDID", "GRIDID")
            pFeatureClass = pFeatureLayer.FeatureClass

            Dim pDisplayTable As IDisplayTable
            Dim pTable As ITable
            Dim pRow As IRow
            Dim VEdrainAVGelev As Double
            Dim VEdrainMINelev As Double
            ' The display table of the joined layer has one row per depression, and each row's OID
            ' selects the matching editable feature.
            pDisplayTable = pFeatureLayer
            pTable = pDisplayTable.DisplayTable
            ApConfig.Editor.StartEditing(pEditWorkspace)
            ApConfig.Editor.StartOperation()
            pCursor = pTable.Search(Nothing, False)
            pRow = pCursor.NextRow
            counter = 0
            numRecords = 0
            recordCount = pTable.RowCount(Nothing)

            Do While Not pRow Is Nothing
                numRecords = numRecords + 1
                m_app.StatusBar.Message(0) = "Computing attributes for depr " & numRecords & " of " _
                    & recordCount & "..."
                pStreamsTFtr = pFeatureClass.GetFeature(pRow.OID)

                '''' attribute values
                pStreamsTFtr.Value(indexFillarea) = pRow.Value(pTable.FindField(pZonalFds.BrowseName + ":COUNT")) * gridSize ^ 2
                ' compute fill depth
                VEdrainAVGelev = pRow.Value(pTable.FindField(pZonalFds.BrowseName + ":MAX")) * gridUnitConv
                pStreamsTFtr.Value(indexFilldepth) = VEdrainAVGelev
                pStreamsTFtr.Value(indexFillvolume) = pRow.Value(pTable.FindField(pZonalFds.BrowseName + ":SUM")) * gridSize ^ 2 * gridUnitConv
                ' compute bottom elevation
                VEdrainMINelev = pRow.Value(pTable.FindField(pvarSelNames.BrowseName + ":MIN")) * gridUnitConv
                pStreamsTFtr.Value(indexFillbottomelev) = VEdrainMINelev
                pStreamsTFtr.Value(indexDepressionDArea) = pRow.Value(pTable.FindField(pvarSelNames.BrowseName + ":COUNT")) * gridSize ^ 2
                pStreamsTFtr.Value(indexFillelev) = VEdrainMINelev + VEdrainAVGelev
                pStreamsTFtr.Value(indexIsSink) = 0
                ' DRAINID takes the HYDROID of the joined DepressionDArea feature.
                pStreamsTFtr.Value(indexDrainID) = pRow.Value(pTable.FindField(pDLayerDataset.BrowseName + ".HYDROID"))
                '''' attribute values

                pStreamsTFtr.Store()
                counter = counter + 1
                ' The attribute loop saves its edits every 2500 rows instead of every 5000.
                If counter = 2500 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    System.Windows.Forms.Application.DoEvents()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    ApConfig.Editor.StartEditing(pEditWorkspace)
                    ApConfig.Editor.StartOperation()
                    counter = 0
                End If
                pRow = pCursor.NextRow
            Loop


            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            ' The joins are removed after the cursor is released, so the layer goes back to
            ' showing only its own fields.
            m_apConfigHydro.RemoveAllJoinsLayer(pVElayer)
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer( _
                    m_app, _
                    pRasterDataset.CreateDefaultRaster, _
                    "deprWatershed", _
                    True, _
                    True)
            End If


            DeprEvaluationWk = "Depression evaluation successfully completed!"
            Exit Function

        Catch ex As Exception
            ' On an error, any open session is stopped without saving, and the full exception text
            ' becomes the returned message.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            DeprEvaluationWk = ex.ToString
            Exit Function
        Finally
            ' This runs on every exit path, including the early Exit Function returns, so cleanup
            ' also happens after validation failures.
            m_activeview.Refresh()
            'release memory
            If Not pGridFtrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGridFtrCursor)
                pGridFtrCursor = Nothing
            End If
            If Not pStreamsFtrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStreamsFtrCursor)
                pStreamsFtrCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Only the two undissolved temporary classes are deleted here. The dissolve outputs
            ' are cleared at the start of the next run.
            If Not pDeprDataset Is Nothing Then
                If pDeprDataset.CanDelete Then pDeprDataset.Delete()
            End If
            If Not pDrainDataset Is Nothing Then
                If pDrainDataset.CanDelete Then pDrainDataset.Delete()
            End If
            DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.try2RemoveTempFiles()
            If Not destFeatureWS Is Nothing Then
                DirectCast(ApConfig.apProgMgr, _ApProgWorkMgr).pUtils.try2RemoveTempFiles _
                    (destFeatureWS.PathName, "AHTemp")
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds an in-memory one-to-one relationship between the layer's display feature class and
    ''' the table on the two named fields, then shows it on the layer as a left outer join. It
    ''' returns False when any step throws.
    ''' </summary>
    Public Function JoinTableToLayer(ByVal pFeatureLayer As IGeoFeatureLayer, _
                                     ByVal pTable As ITable, _
                                ByVal sLayerField As String, ByVal sTableField As String) As Boolean
        Try
            Dim pMemoryRelFact As IMemoryRelationshipClassFactory
            Dim pRelationshipClass As IRelationshipClass
            Dim pDisplayRelQueryTable As IDisplayRelationshipClass

            pMemoryRelFact = New MemoryRelationshipClassFactory
            pRelationshipClass = pMemoryRelFact.Open("Join", pFeatureLayer.DisplayFeatureClass, _
               sLayerField, pTable, sTableField, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

            pDisplayRelQueryTable = pFeatureLayer
            pDisplayRelQueryTable.DisplayRelationshipClass(pRelationshipClass, esriJoinType.esriLeftOuterJoin)
            JoinTableToLayer = True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

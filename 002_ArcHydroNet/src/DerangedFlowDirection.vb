' Builds a flow direction grid for a DEM whose sinks are kept rather than filled, as an ArcMap
' command under the ArcHydroNet category. OnCreate stores the application and document and builds
' the caption and help topic. OnClick makes sure the document is saved and checks the Spatial
' Analyst license, then calls DerangedFlowDirectionWp. That method declares the RawDEM input,
' FillFlowDir output and SinkPoly output and has the framework resolve them before passing them to
' DerangedFlowDirectionWk. The work method builds one synthetic surface per sink watershed,
' derives a flow direction from each, merges them and saves the result. It uses m_mousecursor and
' m_activeview, which only OnClick sets, so it must run after OnClick.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Utility.CATIDs

Imports System.IO
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath
Imports ApFramework9
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.DataSourcesGDB

''' <summary>
''' The ComClass attribute exposes the command to COM under the three GUID constants below, and
''' BaseCommand supplies the command fields (m_caption, m_category and the rest) that OnCreate fills
''' in.
''' </summary>
<ComClass(DerangedFlowDirection.ClassId, DerangedFlowDirection.InterfaceId, DerangedFlowDirection.EventsId)> _
Public Class DerangedFlowDirection
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' This is the COM class identity the command is registered under; a new value makes it a
    ''' different command to ArcMap.
    ''' </summary>
    Public Const ClassId As String = "5602DA0F-8E47-4D7B-9082-F9297AC45E22"
    Public Const InterfaceId As String = "BAE0272C-E972-4B74-9D2D-D4CFB76F94CF"
    Public Const EventsId As String = "1EDF6A64-579E-45FF-A9E0-EBF2D9DC555F"
#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook; OnClick and the work method reach the document and the status
    ''' bar through it.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Read again on every click, because the application may hold a different document than it did
    ''' at creation.
    ''' </summary>
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Set on each click to the focus map; its name is passed to the layer-selection step.
    ''' </summary>
    Private m_map As IMap
    ''' <summary>
    ''' The same object as m_map seen as a view; the work method's Finally block refreshes it, so it
    ''' must be set before that method runs.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnClick; the work method calls SetCursor on it before each long step and fails if
    ''' it is still Nothing.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Built once in OnCreate; the work method uses it to merge per-watershed rasters and to add
    ''' the saved grid to the map.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' Created with the command; the work method uses it to reopen feature classes by name, add
    ''' raster layers and save the final grid.
    ''' </summary>
    Private m_utilsGen As New ApUtilsGen
    ''' <summary>
    ''' Built in OnCreate and passed to the layer-selection dialog through the dCollection.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' Required method for ArcGIS COM Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the COM component as a member of the following component categories:
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS COM Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the COM component as a member of the following component categories:
        MxCommands.Unregister(regKey)

    End Sub
    ''' <summary>
    ''' Only the base constructor does real work here; all setup that needs the application waits
    ''' for OnCreate, which receives the hook.
    ''' </summary>
    Sub New()
        MyBase.New()

        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the hook is an ArcMap application; any other hook leaves m_app as Nothing, so
    ''' a later click throws and its Catch reports the failure.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If (TypeOf hook Is IMxApplication) Then

                'Put your initialization logic here (if you have any)...
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                ' One helper per command instance, tied to the application.
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                '
                'Start
                'Necessary trivial setup.
                '
                m_caption = "Deranged Flow Direction"
                ' Groups the command under ArcHydroNet when ArcMap lists commands by category.
                m_category = "ArcHydroNet"
                m_message = "Deranged Flow Direction"
                m_toolTip = "Deranged Flow Direction"
                m_name = "Deranged Flow Direction"
                m_helpFile = ApConfig.helpFileName

                ' Looks up a help topic for this function in the configuration, keyed by the
                ' resource string for help topics, with "" as the default when none is set.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DerangedFlowDirection", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic) 'Set HelpTopic to caption if none is found in the config file.
                ' Example: with no configured topic the caption "Deranged Flow Direction" gives
                ' "::/ARCHYDRO_rtf/Deranged_Flow_Direction", after trimming and replacing spaces
                ' with underscores.
                m_helpTopic = "::/ARCHYDRO_rtf/" + Replace(Trim(m_helpTopic), " ", "_")

                '
                'End
                'Necessary trivial setup.
                '
            End If
        Catch ex As Exception
            ' Failures are reported, not rethrown, so ArcMap still creates the command with
            ' whatever fields were set before the error.
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Each click rechecks the document, the save state and the license before running the workflow
    ''' in non-silent mode.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            '
            'Start
            'Modification to this sub as necessary
            '

            Dim pDwIsSaved As Boolean

            'Call this to ensure that we have the current reference:
            ' Add reference even if it is embeded.
            '
            m_doc = CType(m_app.Document, IMxDocument)



            ' Taking the focus map on each click makes the command act on the map the user is
            ' viewing now.
            m_map = m_doc.FocusMap
            m_activeview = m_map
            ' The helper shows the given prompt when the document is unsaved; a False result ends
            ' the click with no further action.
            pDwIsSaved = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False)
            If Not pDwIsSaved Then
                Exit Sub
            End If
            ' Runs before any Spatial Analyst operator is created; a failure here reaches the
            ' Catch below only as an exception.
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()
            m_mousecursor = New MouseCursor
            ' The same cursor call comes before each long step in the work method, so the cursor
            ' stays set through the run.
            m_mousecursor.SetCursor(2)
            ' Passing 0 makes the workflow show the text returned by the work method.
            DerangedFlowDirectionWp(0) 'No silent mode
            '
            'End Modification
            '
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally

        End Try
    End Sub

#Region "Work Flow"

    ''' <summary>
    ''' Describes the layers the tool needs, has the framework resolve them against the map, and
    ''' runs the work method. With silent nonzero the text the work method returns is not shown, but
    ''' exceptions are still shown by the Catch.
    ''' </summary>
    Private Sub DerangedFlowDirectionWp(ByVal silent As Integer)

        Try
            '
            '
            '
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            '
            'Setup apLayers.
            '
            Dim pApLayers As ApLayers
            Dim pApLayer As ApLayer
            Dim pDCollection As dCollection

            Dim pApField As ApField
            Dim pApFields As ApFields

            pApLayers = New ApLayers

            Dim RawDEM As ApLayer

            ' RawDEM is the input raster and apNoOverwrite keeps it from being replaced; the tags
            ' given here are the ones the work method looks up by name.
            RawDEM = pApLayers.Create("RawDEM", True, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite, Nothing, _
                esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", _
                ApHas.apNo, ApHas.apNo, "", True)
            ' Layers are stored by tag name; the work method retrieves "RawDEM", "FillFlowDir" and
            ' "SinkPoly" by these exact tags, so renaming a tag needs the same change there.
            pApLayers.Add(RawDEM, RawDEM.TagName)

            Dim FillFlowDir As ApLayer

            ' FillFlowDir is the output raster, set with apMustOverwrite; its target location,
            ' dataset and name decide where the final grid is saved.
            FillFlowDir = pApLayers.Create("FillFlowDir", False, ApLayerType.apRasterLayer, ApLayerCreation.apMustOverwrite, Nothing, _
                esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", _
                ApHas.apNo, ApHas.apNo, "", True)
            pApLayers.Add(FillFlowDir, FillFlowDir.TagName)

            Dim SinkPoly As ApLayer
            ' SinkPoly is a polygon output that may be appended to, and the work method adds one
            ' feature to it for each dissolved sink.
            SinkPoly = pApLayers.Create("SinkPoly", False, ApLayerType.apFeatureLayer, ApLayerCreation.apCanAppendToFC, Nothing, _
                esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", _
                ApHas.apNo, ApHas.apNo, "", True)
            pApLayers.Add(SinkPoly, SinkPoly.TagName)

            'FieldsForWsp
            pApFields = SinkPoly.Fields
            ' The integer HYDROID field is added to the SinkPoly class if it is missing.
            pApField = pApFields.Create("HYDROID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)

            '
            'Setup collection
            '
            pDCollection = New dCollection
            ' Each dCollection entry is keyed by a resource string; the title, help file path,
            ' help topic, verify flag, map name and configuration node travel together to the
            ' layer-selection step.
            pDCollection.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))

            pDCollection.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))

            'hlp
            pDCollection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            pDCollection.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            pDCollection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            ' The configuration node is taken from ArcHydroTools.xml, the same source as the
            ' parameters read in the work method.
            pDCollection.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))
            '
            'Set up appropriate layers and pass to dCollection
            '
            pDCollection = ApConfig.apProgMgr.GetApLayersByCollection(pApLayers, pDCollection)
            ' A Nothing result becomes an exception, which the Catch below shows to the user.
            If pDCollection Is Nothing Then
                Dim aMsg As String = "Problem with input themes.  Operation cancelled!"
                Dim appExcept As New System.ApplicationException(aMsg)
                Throw appExcept
            End If

            ' Slot 0 of the returned collection holds the resolved layers, and slot 1 holds an
            ' ApError when they could not be resolved.
            pApLayers = pDCollection.GetValue(0)
            If pApLayers Is Nothing Then
                Dim aErr As ApError = pDCollection.GetValue(1)
                If Not aErr Is Nothing Then
                    Dim aMsg As String = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel ends the workflow quietly, while any other error is prefixed
                    ' to the message and raised; if no layers and no error come back, the method
                    ' ends with no message.
                    If aErr.Number <> ApErrorCode.ApCancel Then
                        aMsg = aErr.toString & " " & aMsg
                        Dim appExcept As New System.ApplicationException(aMsg)
                        Throw appExcept
                    Else
                        Exit Sub
                    End If

                End If
            ElseIf pApLayers.Count = 0 Then
                ' Resolution succeeded but no layers were matched, so nothing can be computed.
                Dim aMsg As String = "Problem with input layers,Operation cancelled!"
                Dim appExcept As New System.ApplicationException(aMsg)
                Throw appExcept
            Else
                '
                '
                Dim retstr As String = DerangedFlowDirectionWk(pApLayers, m_caption)
                '
                If (retstr <> "" AndAlso silent = 0) Then
                    ' The returned text is either the success message or the exception text from
                    ' the work method; both are shown as information.
                    MsgBox(retstr, vbInformation, m_caption)
                End If
            End If

        Catch ex As Exception
            ' Every exception ends here with the method name as the title, and none is rethrown,
            ' so OnClick's Catch sees only failures from before this call.
            MsgBox(ex.Message, vbInformation, "DerangedFlowDirectionWp")
            Exit Sub
        End Try
    End Sub
    'Function that does the work

    Public Function DerangedFlowDirectionWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        ' Works on the resolved layers and returns a status string, either a success message or
        ' the exception text, and never throws. Sinks and their watersheds come from the DEM's
        ' flow direction. For each watershed a surface that falls toward the sink's interior is
        ' built, and its flow direction is merged into one grid. Cells outside every sink keep the
        ' DEM's flow direction. Temporary feature classes are written to the workspace of the
        ' SinkPoly class.
        Dim pDenLayer As ApLayer
        Dim pFillLayer As ApLayer
        Dim pSinkPoly As ApLayer

        Dim pHydroRaster As IGeoDataset
        Dim pActiveView As IActiveView
        Dim pMxDoc As IMxDocument

        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeature As IFeature, pFeature2 As IFeature
        Dim pFCursor As IFeatureCursor

        Dim pDTarget As IDataset
        Dim pDFeatureClass As IDataset
        Dim pSinkDissolve As IDataset
        Dim pSinkTemp As IDataset
        Dim pWshDissolve As IDataset
        Dim pSinkWshTemp As IDataset
        Dim pFtClassSinkWshTemp As IFeatureClass

        Dim pRasterLayer As IRasterLayer
        Dim pHydroOp As IHydrologyOp
        Dim pDenRaster As IGeoDataset
        Dim pFlowDirRaster As IGeoDataset
        Dim pFillFlowDirRaster As IGeoDataset
        Dim pLargeConstant As IGeoDataset
        Dim pLargeNumber As IGeoDataset
        Dim pSmallNumber As IGeoDataset
        Dim pOne As IGeoDataset
        '
        Dim pSinkRaster As IGeoDataset
        Dim pWshRaster As IGeoDataset
        Dim pRasterCleaned As IGeoDataset
        Dim pRasterCleaned2 As IGeoDataset
        Dim pRasterCleanedElev As IGeoDataset
        Dim pFlowDirCond As IGeoDataset
        Dim pFlowDirCleaned As IGeoDataset
        '
        Dim pInputFeatureClass As IFeatureClass
        Dim pRasterLayer1 As IFeatureLayer
        Dim pRasterLayer2 As IFeatureLayer
        Dim pFlowDirGeo As IGeoDataset
        Dim pConvertOp As IConversionOp
        '
        Dim pFlowDirSet As IGeoDataset
        Dim pFlowDirSetNot As IGeoDataset
        Dim pFlowDir As IGeoDataset
        '
        '
        '
        Dim pHydonDir As IGeoDataset = Nothing
        Dim pHydonDirOut As IRasterDataset
        '
        Dim pSinkGeo As IGeoDataset
        '
        '
        Dim pDistanceOp As IDistanceOp
        Dim pEucDistance As IGeoDataset
        Dim pEucDistanceAdd As IGeoDataset
        '
        Dim pMathOp As IMathOp
        Dim pLogicalOp As ILogicalOp
        Dim pConditionalOp As IConditionalOp
        Dim pConOp As IConditionalOp

        'Loop objects
        Dim pFillRasterFull As IGeoDataset = Nothing
        Dim pFlowDirRasterFull As IGeoDataset = Nothing
        Dim pFlowDirRasterTemp As IGeoDataset
        Dim pFlowDirRasterFinal As IGeoDataset
        Dim pFillRasterFinal As IGeoDataset
        Dim pSinkWshFill As IGeoDataset
        Dim pFakeSink As IGeoDataset
        Dim pFakeElev As IGeoDataset
        Dim pCondBurned As IGeoDataset
        Dim pQFilter As IQueryFilter
        Dim bFirst As Long
        Dim pFtCursor As IFeatureCursor
        Dim pFtCheck As IFeature
        Dim pFtEnv As IEnvelope
        Dim shapeFtName As String = ""
        Dim vPoint As Object
        Dim vNeg As Long
        Dim vzero As Object
        Dim iShapeIDfld As Long
        '
        Dim pConvertHelper As IRasterConvertHelper
        Dim pRasterHelper As RasterHelper
        Dim pRasterMaker As IRasterMakerOp
        Dim pRasterMaker1 As IRasterMakerOp
        Dim pSinkMin As IGeoDataset
        Dim pFtClass As IFeatureClass
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pDName As IGeoDataset
        Dim pDNameLayer As IFeatureLayer
        Dim pSinkWatershed As IGeoDataset
        Dim pConvertWshop As IConversionOp
        Dim pFilter As IQueryFilter
        Dim pFeatureDescriptor As IFeatureClassDescriptor
        Dim reMask As Boolean = False
        Dim defaultMask As IGeoDataset = Nothing
        Dim dEnv As IRasterAnalysisEnvironment = Nothing
        Dim errorMessage As String
        Dim pFillRasterWj As IGeoDataset
        Dim fDataset As IGeoDataset
        Dim pZonalStat As IZonalOp
        Dim fGeometry As IGeoDataset
        Dim pTimesOp As IMathOp
        Dim startedEditing As Boolean = False
        Try

            '
            'denitionDef layers first
            '
            pFillLayer = apLayers.GetApLayerByTagName("RawDEM")
            ' The RawDEM layer must be a raster layer, since its Raster is read as the DEM for
            ' every later operator.
            pRasterLayer = pFillLayer.pLayer
            pHydroRaster = pRasterLayer.Raster
            '
            '
            '
            pDenLayer = apLayers.GetApLayerByTagName("FillFlowDir")
            '
            pSinkPoly = apLayers.GetApLayerByTagName("SinkPoly")
            pFeatureLayer = pSinkPoly.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            'update field indexes for pFeatureClass
            pSinkPoly.Fields.UpdateFieldsIndex(pFeatureClass) 'To speed up retrieval of field index values.
            pDTarget = pFeatureClass
            '
            pWorkspace = pDTarget.Workspace

            ' A SinkTemp left by an earlier run is removed, because the conversion below writes a
            ' new class with that name into the same workspace.
            pSinkTemp = ApConfig.apProgMgr.pUtils.GetDatasetByName(0, "", "", "SinkTemp", esriDatasetType.esriDTFeatureClass, pWorkspace)
            '
            If Not pSinkTemp Is Nothing Then
                If pSinkTemp.CanDelete Then
                    pSinkTemp.Delete()
                Else
                    Return "Could not delete the temporary faetureclass SinkTemp from workspace " & pWorkspace.PathName & "!"
                End If
            End If

            ' The same cleanup for the watershed polygons converted later.
            pSinkWshTemp = ApConfig.apProgMgr.pUtils.GetDatasetByName(0, "", "", "SinkWshTemp", esriDatasetType.esriDTFeatureClass, pWorkspace)
            '
            If Not pSinkWshTemp Is Nothing Then
                If pSinkWshTemp.CanDelete Then
                    pSinkWshTemp.Delete()
                Else
                    Return "Could not delete the temporary featureclass SinkTemp from workspace " & pWorkspace.PathName & "!"
                End If
            End If


            '
            'Here Calculations
            '
            'large number set
            '
            ' Default version
            '   For each sink cell
            '       value = large number
            '       
            Dim pLargeValue As String
            Dim pFillLimitFactor As String
            Dim limitFraction As Double

            ' LargeNumber is the top of the synthetic surface; a blank or non-numeric value falls
            ' back to 10000, so "abc" becomes 10000.
            pLargeValue = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DerangedFlowDirection", "LargeNumber", "")
            pLargeValue = IIf(pLargeValue = "", 10000, pLargeValue)
            pLargeValue = IIf(IsNumeric(pLargeValue), pLargeValue, 10000)
            '
            pFillLimitFactor = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DerangedFlowDirection", "FillLimitFactor", "")
            ' FillLimitFactor defaults to 0.99 the same way; it becomes the floating-point
            ' constant pSmallNumber.
            pFillLimitFactor = IIf(pFillLimitFactor = "", 0.99, pFillLimitFactor)
            pFillLimitFactor = IIf(IsNumeric(pFillLimitFactor), pFillLimitFactor, 0.99)

            '
            'Get statistics
            'Get dem and flow direction
            '
            pRasterHelper = New RasterHelper
            ' The returned environment starts from the DEM's settings; the loop changes its extent
            ' and mask, and the Finally block puts the DEM mask back.
            dEnv = RasterHelper.SetNewDefaultEnvironment(pHydroRaster, errorMessage)
            Dim cellSize As Double
            cellSize = RasterHelper.GetMeanCellSize(pHydroRaster, errorMessage)
            '
            pHydroOp = New RasterHydrologyOp
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing flow direction from DEM"
            ' The DEM's own flow direction is the source of the sinks and watersheds and is kept
            ' for every cell outside a sink.
            pFlowDirRaster = pHydroOp.FlowDirection(pHydroRaster, False, False)
            '
            ' Compute the sinks
            '
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing sinks"
            ' The Sink output holds an id for each sink and NoData elsewhere; these ids are the
            ' GRIDCODE values used in the loop.
            pSinkRaster = pHydroOp.Sink(pFlowDirRaster)


            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing watersheds for sinks"
            ' Each sink's watershed takes its sink's id, so a watershed polygon and the sink
            ' inside it share one GRIDCODE value.
            pWshRaster = pHydroOp.Watershed(pFlowDirRaster, pSinkRaster)
            '
            ' Convert the sinks(centers only) to polygons
            '
            pConvertOp = New RasterConversionOp
            ' Only sink cells have values, so only sink areas become polygons.
            pSinkTemp = pConvertOp.RasterDataToPolygonFeatureData(pSinkRaster, pWorkspace, "SinkTemp", False)
            pFeatureLayer = New FeatureLayer
            ' The class is reopened by name from the workspace and becomes the source of the
            ' dissolve.
            pSinkTemp = m_utilsGen.GetDatasetByName(0, "", "", "SinkTemp", esriDatasetType.esriDTFeatureClass, pWorkspace)
            pFeatureLayer.FeatureClass = pSinkTemp
            'Dissolve the sink polygons by their grid code
            '
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Dissolving sink polygons .."
            ' An existing SinkDissolve would block the dissolve output, so it is deleted first or
            ' the method returns a message.
            pSinkDissolve = ApConfig.apProgMgr.pUtils.GetDatasetByName(0, "", "", "SinkDissolve", esriDatasetType.esriDTFeatureClass, pWorkspace)
            If Not pSinkDissolve Is Nothing Then
                If pSinkDissolve.CanDelete Then
                    pSinkDissolve.Delete()
                Else
                    Return "Could not delete the temporary featureclass SinkDissolve from workspace " & pWorkspace.PathName & "!"
                End If
            End If

            ' Changed to base classes 1/12/11
            m_mousecursor.SetCursor(2)
            ' Dissolving on GRIDCODE merges all polygons of one sink into a single feature.
            pFeatureLayer = ApConfig.DissolveFeatures(pFeatureLayer, pWorkspace, "GRIDCODE", "Dissolve.Shape,Minimum.GRIDCODE", "SinkDissolve")
            If pFeatureLayer Is Nothing Then
                Return "Could not dissolve the polygon SinkTemp in " & pWorkspace.PathName & "!"

            End If
            pFtClass = pFeatureLayer.FeatureClass
            pSinkDissolve = pFtClass
            ' A Nothing filter returns every dissolved sink.
            pFCursor = pFtClass.Search(Nothing, False)
            pFtCheck = pFCursor.NextFeature
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Copying sink polygons to target location"


            '
            'Copy features in SinkDissolve to polygons in the target layer
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()

            ' Only the geometry is copied into SinkPoly, and no attribute values are set on the
            ' new features.
            While Not pFtCheck Is Nothing
                pFeature = pFeatureClass.CreateFeature()
                pFeature.Shape = pFtCheck.ShapeCopy
                pFeature.Store()
                pFtCheck = pFCursor.NextFeature

            End While
            ApConfig.Editor.StopOperation("")
            ' Passing True saves the new SinkPoly features before the raster work begins.
            ApConfig.Editor.StopEditing(True)
            If Not pFCursor Is Nothing Then
                ' Setting the variable to Nothing after the release keeps the Finally block from
                ' releasing the same cursor again.
                Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            '=====================================

            'Calculate flow direction for one sink watershed at a time
            'Add fake sink to all cells and calculate flow direction for all cells in the watershed of the sink
            'Aggregate the resulting flow direction rasters to a single flow direction grid. 
            '
            '
            pRasterMaker = New RasterMakerOp
            pConditionalOp = New RasterConditionalOp
            pLogicalOp = New RasterMathOps
            '====================================================================
            'Make the constant rasters for the large number, one and the fill limit factor
            pLargeConstant = pRasterMaker.MakeConstant(pLargeValue, True)
            pOne = pRasterMaker.MakeConstant(1, True)
            pSmallNumber = pRasterMaker.MakeConstant(pFillLimitFactor, False)
            '
            ' Convert the sink watersheds to polygons
            '
            pSinkWshTemp = pConvertOp.RasterDataToPolygonFeatureData(pWshRaster, pWorkspace, "SinkWshTemp", False)
            pFeatureLayer = New FeatureLayer
            pSinkWshTemp = m_utilsGen.GetDatasetByName(0, "", "", "SinkWshTemp", esriDatasetType.esriDTFeatureClass, pWorkspace)
            pFeatureLayer.FeatureClass = pSinkWshTemp
            'Dissolve the watershed polygons by their grid code
            '
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Dissolving sink watershed polygons .."
            pWshDissolve = ApConfig.apProgMgr.pUtils.GetDatasetByName(0, "", "", "SinkWshDissolve", esriDatasetType.esriDTFeatureClass, pWorkspace)
            If Not pWshDissolve Is Nothing Then
                If pWshDissolve.CanDelete Then
                    pWshDissolve.Delete()
                Else
                    Return "Could not delete the temporary featureclass SinkWshDissolve from workspace " & pWorkspace.PathName & "!"
                End If
            End If

            ' Changed to base classes 1/12/11
            m_mousecursor.SetCursor(2)
            ' After the dissolve there is one feature per watershed id.
            pFeatureLayer = ApConfig.DissolveFeatures(pFeatureLayer, pWorkspace, "GRIDCODE", "Dissolve.Shape,Minimum.GRIDCODE", "SinkWshDissolve")
            If pFeatureLayer Is Nothing Then
                Return "Could not dissolve the polygon SinkTemp in " & pWorkspace.PathName & "!"

            End If
            pFtClassSinkWshTemp = pFeatureLayer.FeatureClass
            pWshDissolve = pFtClassSinkWshTemp
            pFtCursor = pFtClassSinkWshTemp.Search(Nothing, False)
            pFeature2 = pFtCursor.NextFeature
            ' GRIDCODE holds the watershed id, which equals the id of the sink that drains it.
            iShapeIDfld = pFtClassSinkWshTemp.FindField("GRIDCODE")
            While Not pFeature2 Is Nothing
                pFtEnv = pFeature2.Extent.Envelope
                ' The extent is set to this watershed's bounding box so the rasters below are
                ' computed only over it.
                dEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pFtEnv)
                dEnv.SetAsNewDefaultEnvironment()
                pRasterMaker1 = New RasterMakerOp
                vNeg = pFeature2.Value(iShapeIDfld)
                ' vNeg is the current watershed id; the constant raster lets it be compared cell
                ' by cell with the sink raster.
                pSinkWatershed = pRasterMaker1.MakeConstant(vNeg, True)
                'Limit the analysis to the current sink watershed
                pFilter = New QueryFilter
                pFilter.WhereClause = "GRIDCODE = " & vNeg
                pFeatureDescriptor = New FeatureClassDescriptor
                pFeatureDescriptor.Create(pFtClassSinkWshTemp, pFilter, "GRIDCODE")
                pConvertHelper = New RasterConvertHelper
                ' The selected watershed polygon is turned into a raster that serves as the mask,
                ' so the operators that follow leave NoData outside this watershed.
                pDName = pConvertHelper.ToRaster1(pFeatureDescriptor, "GRID", dEnv) 'Name based on value
                dEnv.Mask = pDName
                dEnv.SetAsNewDefaultEnvironment()
                pConOp = New RasterConditionalOp
                pLogicalOp = New RasterMathOps
                ' EqualTo gives 1 on this sink's cells, 0 on other sinks and NoData where the sink
                ' raster has none. The nested Con and IsNull on the next line then produce 1 on
                ' every cell not in this sink and NoData on its cells.
                pFlowDirSet = pLogicalOp.EqualTo(pSinkRaster, pSinkWatershed)
                pSinkMin = pConOp.Con(pLogicalOp.IsNull(pConOp.Con(pFlowDirSet, pOne)), pOne)
                pDistanceOp = New RasterDistanceOp
                ' The cells with a value are the distance sources, so each cell of this sink gets
                ' its distance to the nearest cell outside it, and every other cell gets 0.
                pEucDistance = pDistanceOp.EucDistance(pSinkMin)
                ''
                pMathOp = New RasterMathOps
                ' Example: with LargeNumber 10000 and 30 m cells, a sink cell two cells in from
                ' the edge gets 10000 - 60 = 9940, while cells outside the sink stay at 10000.
                pLargeNumber = pMathOp.Minus(pLargeConstant, pEucDistance)
                '=========================================================================

                'Calculate the flow direction  for all cells in the watershed at once(each one)
                pHydroOp = New RasterHydrologyOp
                ' Within the sink the synthetic surface falls toward the cells farthest from its
                ' edge, so flow is drawn into the sink's interior.
                pFlowDirRasterTemp = pHydroOp.FlowDirection(pLargeNumber, False, False)
                '
                ' Compute watershed for the fake sink
                pFillRasterWj = pHydroOp.Sink(pFlowDirRasterTemp)
                pSinkWshFill = pHydroOp.Watershed(pFlowDirRasterTemp, pFillRasterWj)
                pZonalStat = New RasterZonalOp
                ' The centroid of each new sink zone decides where the fake sink is burned in on
                ' the next lines.
                fGeometry = pZonalStat.ZonalGeometry(pFillRasterWj, esriGeoAnalysisZonalGeometryEnum.esriGeoAnalysisZonalCentroid)
                ''Use a multiple of 10% of the largenumber for the fake sink
                pFakeSink = pMathOp.Times(pRasterMaker1.MakeConstant(pLargeValue * 0.1, True), pFillRasterWj)
                ''
                pFakeElev = pConOp.Con(pLogicalOp.IsNull(fGeometry), pLargeNumber, pFakeSink)
                ''
                pFlowDirRasterFinal = pHydroOp.FlowDirection(pFakeElev, False, False)
                ''
                ''restore the working environment so the mask covers the entire raster
                dEnv.Mask = pHydroRaster
                ' With the DEM mask restored, the merge below and the next watershed's
                ' rasterization are not clipped to this watershed.
                dEnv.SetAsNewDefaultEnvironment()

                ' bFirst counts the watersheds done: the first result is taken as is, and each
                ' later one is merged into the running grids.
                If bFirst = 0 Then
                    pFillRasterFull = pFillRasterFinal
                    pFlowDirRasterFull = pFlowDirRasterFinal
                Else
                    pFillRasterFull = m_apConfigHydro.Merge2Rasters(pFillRasterFull, pFillRasterFinal)
                    pFlowDirRasterFull = m_apConfigHydro.Merge2Rasters(pFlowDirRasterFull, pFlowDirRasterFinal)

                End If

                'We are done with this sink
                bFirst += 1
                ' On each pass these four intermediate rasters are added to the map under the same
                ' names.
                m_utilsGen.AddRasterLayer(m_app, pFillRasterWj, "fakeSink", True, True)
                m_utilsGen.AddRasterLayer(m_app, pSinkWshFill, "fakeSinkWsh", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFakeSink, "fakeSinkBurn", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFakeElev, "fakeElevBurn", True, True)
                pFeature2 = pFtCursor.NextFeature
            End While
            'End Loop
            If Not pFtCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFtCursor)
                pFtCursor = Nothing
            End If
            'Restore environment
            dEnv = RasterHelper.SetNewDefaultEnvironment(pHydroRaster, errorMessage)
            ' A fresh environment from the DEM drops the extent set for the last watershed before
            ' the final grids are combined over the whole DEM.
            dEnv.Mask = pHydroRaster
            dEnv.SetAsNewDefaultEnvironment()
            ' pFlowDirSet marks the cells outside every sink over the full DEM. Those cells
            ' keep the DEM flow direction, and the sink cells take the merged grid. If there were
            ' no watersheds, the DEM flow direction is used for all cells.
            pFlowDirSet = pLogicalOp.IsNull(pSinkRaster)
            If pFlowDirRasterFull Is Nothing Then pFlowDirRasterFull = pFlowDirRaster
            pFlowDir = pConditionalOp.Con(pFlowDirSet, pFlowDirRaster, pFlowDirRasterFull)
            '
            m_utilsGen.AddRasterLayer(m_app, pFlowDir, "fillFlowDirFinal", True, True)
            ''
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                ' Shown only when debugging is on; rasters made inside the loop hold the last
                ' watershed processed.
                m_utilsGen.AddRasterLayer(m_app, pSinkRaster, "sinkGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFlowDirRaster, "flowDirGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, pWshRaster, "sinkWatershed", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFlowDirSet, "condGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, pDName, "sinkWshCurr", True, True)
                m_utilsGen.AddRasterLayer(m_app, pSinkMin, "set1Not", True, True)
                m_utilsGen.AddRasterLayer(m_app, pEucDistance, "eucDist", True, True)
                m_utilsGen.AddRasterLayer(m_app, pLargeNumber, "fakeElev", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFlowDirRasterTemp, "fakeFlowDir", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFillRasterWj, "fakeSink", True, True)
                m_utilsGen.AddRasterLayer(m_app, pSinkWshFill, "fakeSinkWsh", True, True)
                m_utilsGen.AddRasterLayer(m_app, pCondBurned, "fakeSinkMin", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFillRasterFinal, "fillFakeElev", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFillRasterFull, "fillFakeElevTotal", True, True)
                m_utilsGen.AddRasterLayer(m_app, pFlowDirRasterFinal, "fillFlowDir", True, True)
            End If

            ' The grid is saved under the FillFlowDir layer's target location joined to its target
            ' datasets, named after the layer, and added to the map only when the save returns a
            ' dataset.
            pHydonDirOut = m_utilsGen.MakePermanentGrid(pFlowDir, pDenLayer.TargetLocation & pDenLayer.TargetDatasets, pDenLayer.Name, Nothing, "", Nothing, Nothing)
            If Not pHydonDirOut Is Nothing Then
                m_apConfigHydro.AddRasterDatasetToMap(m_app, pHydonDirOut, pDenLayer.Name, False, False)
            End If

            ' Setting the function name gives the return value, and the Finally block still runs
            ' after it.
            DerangedFlowDirectionWk = "Deranged Flow Direction successfully completed!"


        Catch ex As Exception
            ' startedEditing stays True after the save at the copy step, so the EditState check
            ' keeps an already closed session from being stopped again; StopEditing(False) throws
            ' away unsaved SinkPoly features.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The full exception text, stack included, goes back to the workflow, which shows it.
            Return ex.ToString()

        Finally
            ' The view is refreshed in every case so new layers and features appear; this needs
            ' m_activeview from OnClick.
            m_activeview.Refresh()

            ' On the normal path both cursors are already released and Nothing, so this only acts
            ' when an exception cut a loop short.
            If Not pFCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            If Not pFtCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFtCursor)
                pFtCursor = Nothing
            End If

            ' Only SinkTemp and SinkDissolve are deleted here; SinkWshTemp and SinkWshDissolve
            ' stay in the workspace until the next run deletes them before making them again.
            If Not pSinkTemp Is Nothing AndAlso pSinkTemp.CanDelete Then _
                pSinkTemp.Delete()

            If Not pSinkDissolve Is Nothing AndAlso pSinkDissolve.CanDelete Then _
                pSinkDissolve.Delete()

            ' The DEM mask is put back so Spatial Analyst operations run later in the session are
            ' not limited to the last watershed, and the environment's COM object is then
            ' released.
            If Not dEnv Is Nothing Then
                dEnv.Mask = pHydroRaster
                dEnv.SetAsNewDefaultEnvironment()
                Runtime.InteropServices.Marshal.ReleaseComObject(dEnv)
                dEnv = Nothing

            End If


        End Try


    End Function

#End Region

End Class

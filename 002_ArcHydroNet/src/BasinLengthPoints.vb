' Implements an ArcMap command that writes two points per drainage-area polygon into a point
' feature class. The points sit at the trimmed ends of the polygon's longest flow path, snapped
' onto cells of a basin length grid clipped to that polygon. OnCreate sets the button text and
' help topic. OnClick checks the document and license, then calls BasinLengthPointsWp. That method
' describes the four layers and fields it needs, resolves them through the framework, and passes
' them to BasinLengthPointsWk, which does the edits. The worker reads m_map, m_activeview and
' m_mousecursor, which OnClick assigns, so it relies on OnClick having run first.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters
Imports ESRI.ArcGIS.SystemUI
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports ApUniqueIDMgr
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApHydro
Imports ESRI.APWR.ApHydro.RasterHelper
Imports ESRI.ArcGIS.SpatialAnalyst

''' <summary>
''' The three GUID constants below are the class, interface and events identifiers that this
''' attribute exposes to COM, and the registration functions add the command to the ArcMap commands
''' category.
''' </summary>
<ComClass(BasinLengthPoints.ClassId, BasinLengthPoints.InterfaceId, BasinLengthPoints.EventsId)> _
Public Class BasinLengthPoints
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "9F799DFA-AAA5-44F0-A28E-F59741104C58"
    Public Const InterfaceId As String = "FB5683C0-2C58-437E-AFF9-C9B92B7B02C9"
    Public Const EventsId As String = "54D7D882-394B-4078-843D-98CED744C7CB"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register and unregister the command within the ArcMap commands category
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Called when the assembly is unregistered from COM; it removes the command from the same
    ''' ArcMap commands category that Reg added it to.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Private variables"

    ''' <summary>
    ''' Application hook captured in OnCreate; OnClick and the worker read the document and the
    ''' status bar through it, so neither works unless OnCreate received an IMxApplication.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Focus map captured in OnClick; BasinLengthPointsWp reads its name and the worker passes it
    ''' to ReAssignSelectionSet.
    ''' </summary>
    Private m_map As IMap
    ''' <summary>
    ''' The focus map viewed as an active view; the worker's Finally block refreshes it after every
    ''' run, including failed ones.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnClick and reused by the worker, which calls SetCursor on it before and during
    ''' processing.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Help topic path built at the end of OnCreate and handed to the framework's progress dialog
    ''' through the property collection in BasinLengthPointsWp.
    ''' </summary>
    Private m_helpTopic As String

#End Region

#Region "Class Constructor"

    Public Sub New()
        MyBase.New()

        Try
        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

#End Region

#Region "Overridden Class Methods"



    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Properties are only set when the hook is an ArcMap application; any other hook leaves
        ' m_app and the captions unset, and the failure is reported by message rather than thrown.
        Try
            If (TypeOf hook Is IMxApplication) Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                ' Helper object whose selection, snapping and selection-restore methods the worker
                ' depends on.
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                'set properties for the command button
                m_caption = "Basin Length Points"  'localizable text 
                m_category = "ArcHydroNet"  'localizable text 
                m_message = "Basin Length Points"
                m_toolTip = "Basin Length Points"
                m_name = "Basin Length Points"  'unique id, non-localizable (e.g. "MyCategory_MyCommand")
                ' The help file name and help ID come from shared configuration; only the topic is
                ' built locally below.
                m_helpFile = ApConfig.helpFileName
                m_helpID = 177

                'order of property settings is important

                'WARNING: hard-coding m_helpTopic due to IsDefaultTopic()=False
                'Although MS TOC suggests IsDefaultTopic()=False requires explicit setting of topic
                'Oddly, IsDefaultTopic()=True required for topic to work
                'MS addressing this issue in SP1 (6/2004)
                'default settings in ApConfig.xml and defaultProj.apu in effects
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "BasinLengthPoints", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic), "")
                'next line shd use GetMapCommandDefault but no override based on function name
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                'set new help topic, localized for these topics
                m_helpTopic = "::/ARCHYDRO_rtf/" & VB.Replace(VB.Trim(m_helpTopic), " ", "_")


            End If
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try


    End Sub

    ''' <summary>
    ''' Assigns the document, map and view fresh on every click so the worker acts on whichever map
    ''' currently has focus.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim bOk As Boolean
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            ' Stops here when the document has not been saved; nothing is created or edited in
            ' that case.
            bOk = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False)
            If Not bOk Then Return

            ' Checked before any work because the worker relies on raster analysis calls such as
            ' clipping the grid by polygon.
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passes 0 as the silent flag, so the final result message is shown in a message box.
            BasinLengthPointsWp(0)

        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds the layer and field specification for the framework, resolves it to real map layers,
    ''' and runs the worker on the result. A nonzero silent value suppresses only the final result
    ''' message; errors are still shown by the Catch block.
    ''' </summary>
    Private Sub BasinLengthPointsWp(ByVal silent As Integer)
        Try

            ' Without the program manager none of the configuration or layer lookups below can
            ' run, so the method stops early.
            If (ApConfig.apProgMgr Is Nothing) Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' Each ApLayer added below is stored under its tag name; the worker retrieves the
            ' layers by those same tags, so the tags must stay in sync.
            Dim apLayers As ApFramework9.ApLayers = New ApFramework9.ApLayers
            Dim dLayer As ApFramework9.ApLayer
            Dim dFields As ApFramework9.ApFields = Nothing
            Dim dField As ApFramework9.ApField

            ' Input raster holding basin length values; the worker clips it to each drainage
            ' polygon before snapping points.
            dLayer = apLayers.Create("BasinLengthGrid", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            apLayers.Add(dLayer, dLayer.TagName)

            ' Input drainage polygons; their HYDROID values are the keys used to match flow paths
            ' and to tag output points.
            dLayer = apLayers.Create("DrainageArea", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            apLayers.Add(dLayer, dLayer.TagName)
            dFields = dLayer.Fields
            dField = dFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            dFields.Add(dField, dField.TagName)

            ' Input longest flow path lines; each one is matched to a polygon when its DRAINID
            ' equals that polygon's HYDROID.
            dLayer = apLayers.Create("LongestFlowpath", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            apLayers.Add(dLayer, dLayer.TagName)
            dFields = dLayer.Fields
            dField = dFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            dFields.Add(dField, dField.TagName)


            ' The point layer is created with apMustOverwrite, and all three of its fields are created
            ' as apMustExist.
            dLayer = apLayers.Create("BasinLengthPoint", False, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            apLayers.Add(dLayer, dLayer.TagName)
            dFields = dLayer.Fields
            dField = dFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            dFields.Add(dField, dField.TagName)

            ' The worker writes the polygon's HYDROID into this DRAINID field, and it also uses
            ' this field to find and delete the earlier points of the same polygon.
            dField = dFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            dFields.Add(dField, dField.TagName)
            dField = dFields.Create("SRCTYPE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            dFields.Add(dField, dField.TagName)

            ' Property collection read by GetApLayersByCollection; each value is keyed by a
            ' resource string fetched from the program manager.
            Dim dCol As ApFramework9.dCollection = New ApFramework9.dCollection
            '
            'set property for Progress Bar
            '
            dCol.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle)) 'property
            ' The help file path is the application folder joined to the configured help file
            ' name.
            dCol.Add(ApConfigBasic.getAppPath + ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            dCol.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))

            'return found apLayer with just one element, name not changed
            dCol.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            dCol.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            dCol.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))
            ' The collection is replaced by the lookup result: element 0 holds the resolved layers
            ' and element 1 holds an error, as read below.
            dCol = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dCol)
            If ((dCol Is Nothing)) Then
                Dim msg As String
                msg = "Problem with input themes.  Operation cancelled!"
                Dim e As New System.ApplicationException(msg)
                Throw e
            End If
            ' A missing layer set means the lookup failed or was cancelled; the error object in
            ' element 1 tells the two cases apart.
            apLayers = dCol.GetValue(0)
            If ((apLayers Is Nothing)) Then
                Dim eError As ApFramework9.ApError = dCol.GetValue(1)
                If (Not (eError Is Nothing)) Then
                    Dim msg As String
                    msg = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel exits quietly; any other error is raised with the framework's
                    ' text placed before the generic message. If no error object is returned
                    ' either, the method simply ends without a message.
                    If eError.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        msg = eError.toString & " " & msg
                        Dim e As New System.ApplicationException(msg)
                        Throw e
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' A non-null but empty layer set is treated as a failure, because the worker
                ' expects all four tagged layers to be present.
                If (apLayers.Count = 0) Then
                    Dim msg As String
                    msg = "Problem with input layers,Operation cancelled!"
                    Dim e As New System.ApplicationException(msg)
                    Throw e
                End If

                Dim ret As Long
                Dim msgReturn As String
                ' The worker's return code is not inspected here; only its message text is shown,
                ' and only when it is not empty.
                ret = BasinLengthPointsWk(apLayers, m_caption, msgReturn)
                If Not msgReturn = "" Then
                    If silent = 0 Then
                        MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)
                    End If
                End If

            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "BasinLengthPointsWp")
        End Try
    End Sub

    ''' <summary>
    ''' Places an inlet and an outlet point for each drainage polygon the selection helper returns.
    ''' It returns 20003 when the raster analysis environment cannot be set, and otherwise returns
    ''' the default of 0. Errors and early exits report only through msgReturn. Edits run inside an
    ''' edit session on the point layer's workspace and are saved every 100 polygons and at the end.
    ''' On an exception or an early exit, edits made since the last save are stopped without saving.
    ''' </summary>
    Public Function BasinLengthPointsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim SelectedFeatures As IFeatureCursor = Nothing
        Dim fCursor As IFeatureCursor = Nothing
        Dim fCursorLN As IFeatureCursor = Nothing
        Dim stepPro As IStepProgressor = Nothing
        Dim hasSelectionSet As Boolean
        Dim numSelected As Long
        Dim mySelectionSet As ISelectionSet = Nothing
        Dim transactionCount As Long = 0
        Dim editStarted As Boolean = False

        Try
            ' Each layer is looked up by the tag given in BasinLengthPointsWp; its pLayer is then
            ' cast to the raster or feature interface the tag was created for.
            Dim basinLengthGridLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("BasinLengthGrid")

            Dim basinLengthRasterLayer As IRasterLayer = basinLengthGridLayer.pLayer
            Dim geoDataBasinLength As IGeoDataset = basinLengthRasterLayer.Raster
            Dim drainageAreaLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("DrainageArea")
            Dim drainageAreaFeatureLayer As IFeatureLayer = CType(drainageAreaLayer.pLayer, IFeatureLayer)
            Dim DrainageAreaFeatureClass As IFeatureClass
            DrainageAreaFeatureClass = drainageAreaFeatureLayer.FeatureClass
            ' Field indexes are refreshed against the actual feature class so that the index
            ' values read below match the table's real column positions.
            drainageAreaLayer.Fields.UpdateFieldsIndex(DrainageAreaFeatureClass)


            Dim drainageFlowLine As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
            Dim lfpFeatureLayer As IFeatureLayer = CType(drainageFlowLine.pLayer, IFeatureLayer)
            Dim lfpFeatureClass As IFeatureClass
            lfpFeatureClass = lfpFeatureLayer.FeatureClass
            drainageFlowLine.Fields.UpdateFieldsIndex(lfpFeatureClass)


            Dim blPointLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("BasinLengthPoint")
            Dim blFeatureLayer As IFeatureLayer = CType(blPointLayer.pLayer, IFeatureLayer)
            Dim blFeatureClass As IFeatureClass
            blFeatureClass = blFeatureLayer.FeatureClass
            blPointLayer.Fields.UpdateFieldsIndex(blFeatureClass)

            Dim hydroIdFieldIndexDrainageArea As Long = 0
            hydroIdFieldIndexDrainageArea = drainageAreaLayer.Fields.GetApFieldByTagName("HYDROID").index

            Dim hydroIdFieldIndex As Long = 0
            ' Despite their names, hydroIdFieldIndex and hydroIdFieldName refer to the point
            ' layer's DRAINID field, which is where the polygon's HYDROID is written.
            hydroIdFieldIndex = blPointLayer.Fields.GetApFieldByTagName("DRAINID").index
            Dim hydroIdFieldName As String
            hydroIdFieldName = blPointLayer.Fields.GetApFieldByTagName("DRAINID").Name
            Dim srcTypeIdFieldIndex As Long = 0
            srcTypeIdFieldIndex = blPointLayer.Fields.GetApFieldByTagName("SRCTYPE").index


            Dim drainIdFieldIndex As Long = 0
            drainIdFieldIndex = drainageFlowLine.Fields.GetApFieldByTagName("DRAINID").index
            Dim drainIdFieldName As String
            drainIdFieldName = drainageFlowLine.Fields.GetApFieldByTagName("DRAINID").Name


            ' A fresh tracker is checked once per polygon, so a cancel takes effect between
            ' polygons, never partway through one.
            Dim trackCancel As ITrackCancel = New CancelTracker
            Dim i As Long

            m_mousecursor.SetCursor(2)

            stepPro = m_app.StatusBar.ProgressBar
            stepPro.Show()


            Dim errorMessage As String

            ' A nonempty error from the helper aborts the run before any edit session is started.
            errorMessage = m_apConfigHydro.GetSelectionFeatureLayer(drainageAreaFeatureLayer, SelectedFeatures, numSelected, mySelectionSet, hasSelectionSet)
            If errorMessage <> "" Then
                msgReturn = "Could not get the selection set for " & drainageAreaFeatureLayer.Name & ",Operation cancelled!"
                Exit Function
            End If

            ' When this flag is True the user is told no features are selected and is asked to
            ' process all of them; Cancel returns with an empty message, so the wrapper shows
            ' nothing.
            If hasSelectionSet = True Then
                Dim response As Long
                response = MsgBox("There are no selected features in the layer " & drainageAreaFeatureLayer.Name & "." & vbCrLf & _
                "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                If response = MsgBoxResult.Cancel Then
                    msgReturn = ""
                    Exit Function
                End If
            End If


            ' The progress range is set only for more than one feature; a single feature runs
            ' without progress steps.
            If numSelected > 1 Then
                stepPro.MaxRange = CInt(numSelected)
                stepPro.MinRange = 0
                stepPro.Message = "Computing basin length points.."
                stepPro.StepValue = 1
                stepPro.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing basin length points.."

            Dim workspace As IWorkspace
            Dim dataset As IDataset
            dataset = blFeatureClass
            workspace = dataset.Workspace
            ' Registration is attempted before editing starts, and the edit session is opened on
            ' the workspace of the output point class, so the deletes and inserts below all fall
            ' inside it.
            m_utilsGen.Try2RegisterAsVersioned(dataset, True)
            ApConfig.Editor.StartEditing(workspace)
            ApConfig.Editor.StartOperation()
            editStarted = True

            i = 0

            Dim FeatureDrainage As IFeature
            Dim rasterExtraction As IGeoDataset
            Dim basinPolygon As IPolygon
            Dim hydroId As Object
            Dim FeatureCurve As ICurve
            Dim cellSizeOne As Double
            Dim myRasterAnalysisEnvironment As IRasterAnalysisEnvironment

            FeatureDrainage = SelectedFeatures.NextFeature


            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing basin length points"

            Dim rasterProperties As IRasterProps
            rasterProperties = geoDataBasinLength
            ' Uses the larger cell dimension as the working cell size, e.g. X 10 and Y 12 give 12.
            ' That value sets the end trim and the snap search size below.
            cellSizeOne = IIf(rasterProperties.MeanCellSize.X > rasterProperties.MeanCellSize.Y, rasterProperties.MeanCellSize.X, rasterProperties.MeanCellSize.Y)

            ' Any message set here means the environment could not be prepared; the method returns
            ' 20003 before any feature is read.
            myRasterAnalysisEnvironment = SetNewDefaultEnvironment(geoDataBasinLength, msgReturn)
            If msgReturn <> "" Then
                Return 20003
            End If

            While Not FeatureDrainage Is Nothing

                i = i + 1

                ' A cancel exits with an empty message; the Finally block then stops editing
                ' without saving the current batch.
                If trackCancel.Continue = False Then
                    msgReturn = ""
                    Exit Function
                End If


                ' A null HYDROID on any polygon stops the whole run, leaving earlier saved batches
                ' in place.
                hydroId = FeatureDrainage.Value(hydroIdFieldIndexDrainageArea)
                If IsDBNull(hydroId) Then
                    msgReturn = "HydroId is not assigned to the watershed feature!"
                    Exit Function
                End If

                Dim queryFilter1 As IQueryFilter
                Dim qfeature As IFeature

                queryFilter1 = New QueryFilter
                ' The value is concatenated straight into the where clause, so HYDROID 42 gives
                ' "DRAINID = 42". Only the first matching flow path is used.
                queryFilter1.WhereClause = drainIdFieldName & " = " & hydroId & ""
                fCursorLN = lfpFeatureClass.Search(queryFilter1, False)
                qfeature = fCursorLN.NextFeature
                If qfeature Is Nothing Then
                    msgReturn = "There is no longest flow path feature with " & drainIdFieldName & " = " & hydroId & "."
                    Exit Function
                End If

                ' The cursor is released right away inside the loop, so per-polygon cursors do not
                ' build up across many features.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursorLN)
                fCursorLN = Nothing


                Dim queryFilter As IQueryFilter
                queryFilter = New QueryFilter
                ' Deletes every existing point whose DRAINID matches this polygon, so re-running
                ' the command replaces that polygon's inlet and outlet points instead of
                ' duplicating them.
                queryFilter.WhereClause = hydroIdFieldName & " = " & hydroId & ""
                Dim feature As IFeature

                fCursor = blFeatureClass.Search(queryFilter, False)
                feature = fCursor.NextFeature
                While Not feature Is Nothing
                    feature.Delete()
                    feature = fCursor.NextFeature
                End While

                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing


                Dim curve As ICurve
                Dim FeatFudnameTol As IFeature
                Dim ret As Boolean
                Dim pPoint As IPoint

                curve = qfeature.ShapeCopy
                FeatFudnameTol = blFeatureClass.CreateFeature
                ' Trims a quarter cell from each end of the flow path. With a cell size of 30 and
                ' a length of 1000, the subcurve runs from 7.5 to 992.5, so its ends lie inside
                ' the path rather than on its endpoints.
                curve.GetSubcurve(0.25 * cellSizeOne, curve.Length - 0.25 * cellSizeOne, False, FeatureCurve)
                pPoint = FeatureCurve.FromPoint

                basinPolygon = FeatureDrainage.ShapeCopy
                ' The grid is clipped to this polygon so that identify and snapping only see cells
                ' belonging to the current basin.
                rasterExtraction = m_utilsGen.extractByPolygon(geoDataBasinLength, basinPolygon, 6, 0)


                If ApConfig.apProgMgr.iProgDebug > 0 Then
                    m_utilsGen.AddRasterLayer(m_app, rasterExtraction, "BLGridCut", True, True)
                End If
                Dim tmpRasterLayerDrainage As IRasterLayer
                tmpRasterLayerDrainage = New RasterLayer
                ' A temporary raster layer wraps the clipped raster, because identify and the
                ' snapping helpers work on a layer.
                tmpRasterLayerDrainage.CreateFromRaster(CType(rasterExtraction, IRaster))

                ' The trimmed start point is first moved to the center of the cell it falls in,
                ' then checked against the clipped raster's value at that spot.
                pPoint = ApConfig.apProgMgr.pUtils.SnapToCellCenter(pPoint, CType(rasterExtraction, IRaster))

                Dim rasterIdentify As IIdentify
                Dim pArray As IArray

                rasterIdentify = tmpRasterLayerDrainage
                pArray = rasterIdentify.Identify(pPoint)
                If (pArray Is Nothing) = False Then
                    Dim rasterIdentifyObject As IRasterIdentifyObj
                    Dim IdStr As String

                    rasterIdentifyObject = pArray.Element(0)
                    IdStr = rasterIdentifyObject.MapTip
                    ' A NoData cell means the point fell outside the clipped basin, so it is moved
                    ' to the closest cell within the polygon. A numeric cell is kept only if
                    ' CheckClosestCells accepts it; otherwise it is moved to another close cell.
                    ' Any other map tip text leaves the snapped point as it is.
                    If IsNumeric(IdStr) = False Then
                        If UCase(IdStr) = "NODATA" Then
                            ret = m_apConfigHydro.SnapToClosestCellWithinPoly1(pPoint, curve.FromPoint, tmpRasterLayerDrainage, cellSizeOne)
                        End If
                    Else
                        ret = m_apConfigHydro.CheckClosestCells(pPoint, curve.FromPoint, tmpRasterLayerDrainage, cellSizeOne)
                        If ret = False Then
                            ret = m_apConfigHydro.SnapToClosestOtherCellWithinPoly1(pPoint, curve.FromPoint, tmpRasterLayerDrainage, cellSizeOne)
                        End If
                    End If
                End If

                ' The first point is stored as an inlet, with the polygon's HYDROID in its DRAINID
                ' field.
                FeatFudnameTol.Shape = pPoint
                FeatFudnameTol.Value(hydroIdFieldIndex) = hydroId
                FeatFudnameTol.Value(srcTypeIdFieldIndex) = ApConfigHydro.SrcType.Inlet
                FeatFudnameTol.Store()

                FeatFudnameTol = blFeatureClass.CreateFeature
                ' The outlet uses the trimmed end point and goes through the same snap-and-check
                ' steps as the inlet, measured against the untrimmed curve's end.
                pPoint = FeatureCurve.ToPoint
                pPoint = ApConfig.apProgMgr.pUtils.SnapToCellCenter(pPoint, CType(rasterExtraction, IRaster))

                rasterIdentify = tmpRasterLayerDrainage
                pArray = rasterIdentify.Identify(pPoint)
                If (pArray Is Nothing) = False Then
                    Dim rasterIdentifyObject As IRasterIdentifyObj
                    Dim IdStr As String

                    rasterIdentifyObject = pArray.Element(0)
                    IdStr = rasterIdentifyObject.MapTip
                    If IsNumeric(IdStr) = False Then
                        If UCase(IdStr) = "NODATA" Then
                            ret = m_apConfigHydro.SnapToClosestCellWithinPoly1(pPoint, curve.ToPoint, tmpRasterLayerDrainage, cellSizeOne)
                        End If
                    Else
                        ret = m_apConfigHydro.CheckClosestCells(pPoint, curve.ToPoint, tmpRasterLayerDrainage, cellSizeOne)
                        If ret = False Then
                            ret = m_apConfigHydro.SnapToClosestOtherCellWithinPoly1(pPoint, curve.ToPoint, tmpRasterLayerDrainage, cellSizeOne)
                        End If
                    End If
                End If

                ' The second point is stored with the same DRAINID but typed as an outlet, giving
                ' exactly two points per processed polygon.
                FeatFudnameTol.Shape = pPoint
                FeatFudnameTol.Value(hydroIdFieldIndex) = hydroId
                FeatFudnameTol.Value(srcTypeIdFieldIndex) = ApConfigHydro.SrcType.Outlet
                FeatFudnameTol.Store()


                ' Every 100 polygons the edits are saved and a new session is opened. With 250
                ' polygons, saves happen after 100 and 200, and the last 50 are saved after the
                ' loop.
                transactionCount = transactionCount + 1
                If transactionCount = 100 Then
                    ApConfig.Editor.StopOperation("basinlength")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(workspace)
                    ApConfig.Editor.StartOperation()
                    transactionCount = 0
                End If

                ' Steps the progress bar only when its range was set above, keeping it consistent
                ' with the numSelected check.
                If numSelected > 1 Then
                    stepPro.Step()
                    stepPro.Message = "Computing basin length points " & i
                End If
                FeatureDrainage = SelectedFeatures.NextFeature


            End While

            ' The success message is set before the final save, so the Catch block overwrites it
            ' with the exception text if saving fails.
            msgReturn = "Basin Length Points computation successfully completed."

            ' Saves the last partial batch; after this the Finally block finds no active session
            ' and does nothing further to the edits.
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            ' When the flag is False, the helper's saved selection set is reassigned to the
            ' drainage layer in the map.
            If hasSelectionSet = False Then
                m_apConfigHydro.ReAssignSelectionSet(m_map, drainageAreaFeatureLayer, mySelectionSet)
            End If

            stepPro.Hide()

        Catch ex As Exception
            ' Stops without saving, discarding only the edits made since the last batch save; the
            ' exception text becomes the message shown to the user.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            msgReturn = ex.ToString
        Finally
            ' Reached after an early Exit Function while still editing, such as a cancel, a null
            ' HYDROID or a missing flow path; those unsaved edits are discarded the same way.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            If Not (stepPro Is Nothing) Then
                stepPro.Hide()
            End If
            ' The refresh and cursor releases run on every path, including the 20003 return and
            ' all the early exits.
            m_activeview.Refresh()
            If Not (SelectedFeatures Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(SelectedFeatures)
                SelectedFeatures = Nothing
            End If
            If Not (fCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            If Not (fCursorLN Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursorLN)
                fCursorLN = Nothing
            End If
        End Try

    End Function

#End Region

End Class

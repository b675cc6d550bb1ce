' Implements an ArcMap command that builds a stream link grid by sampling points along drainage
' lines and rasterizing them. OnCreate sets captions and the help topic, OnClick checks that the
' document is saved, and StreamlinkHydroRiverWp collects and validates the input and output layers
' through the ApFramework9 program manager. StreamlinkHydroRiverWk then walks every drainage line,
' snaps points at a fixed spacing to DEM cell centres, and writes them to the HydroRiverPoints
' class with each line's id in LINKID. It converts those points to a grid whose cells carry the
' LINKID values. The map, document and cursor fields are set in OnClick and are read later by the
' worker method, so the worker relies on OnClick having run first.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.APWR.ApHydro

<ComClass(StreamLinkHydroRiver.ClassId, StreamLinkHydroRiver.InterfaceId, StreamLinkHydroRiver.EventsId)> _
Public Class StreamLinkHydroRiver
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Adds this class to the ArcMap commands component category when the assembly is
    ''' COM-registered, so ArcMap can list it as a command.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Removes this class from the same category on unregistration, mirroring Reg.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Constants"
    ''' <summary>
    ''' These three values fix the COM identity given to the ComClass attribute; changing them
    ''' breaks any existing registration or toolbar placement that refers to the old identity.
    ''' </summary>
    Public Const ClassId As String = "2de72779-c75f-4fb3-8d1b-d96e1a106ce6" 'Use VS generated GUID
    Public Const InterfaceId As String = "5a904887-254f-40db-99f3-947af0e0d75f"
    Public Const EventsId As String = "eb60522f-83e5-41fc-9274-6d12554019ea"
#End Region

#Region "Class Variables"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' Created at field initialization, so it is available before OnCreate; it is used for
    ''' versioning, grid saving and adding the output layer.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    Private m_helpTopic As String
#End Region

#Region "Class Construction"
    Sub New()
        'constructor
        Try
            ' Get any mxcommand that you need here for the lifetime of the custom commands...
        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Fields are set only when the hook is an ArcMap application; with any other hook they
            ' stay Nothing, and OnClick's first use of m_app throws into its own Catch.
            If TypeOf hook Is IMxApplication Then
                m_app = hook

                m_doc = m_app.Document
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                ' Assign base class values. Be sure to change these values to localized strings
                m_caption = "Stream Segmentation from Drainage Line" 'localizable text 
                m_category = "ArcHydroNet"    'localizable text
                m_message = "Stream Segmentation from Drainage Line" 'localizable text
                m_toolTip = "Stream Segmentation from Drainage Line" 'localizable text
                m_name = "Stream Segmentation from Drainage Line" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

                '***Get help parameters from config file***
                m_helpFile = ApConfig.helpFileName
                ' The help topic falls back to the caption when the config gives none, then spaces
                ' become underscores, e.g. "Stream Segmentation from Drainage Line" becomes
                ' "::/ARCHYDRO_rtf/Stream_Segmentation_from_Drainage_Line".
                m_helpID = 207
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "StreamLinkFromHydroRiver", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Try
            ' Document, map and active view are refreshed on every click, because the worker
            ' method later refreshes m_activeview and reads m_map.Name.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            ' Nothing runs until the ArcMap document has been saved; the user is prompted and the
            ' click ends otherwise.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False) Then Exit Sub

            'Set the cursor
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' Zero means not silent, so the worker's result text, success or failure, is shown in
            ' a message box.
            StreamlinkHydroRiverWp(0)
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        End Try
    End Sub

#End Region


    Private Sub StreamlinkHydroRiverWp(ByVal silent As Integer)

        Try
            ' The layer lookups below all go through the framework's program manager, so the
            ' method stops at once if it is absent.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim apLayers As New ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField
            With apLayers
                ' The layer specs are added in this order: the DEM and drainage lines as inputs,
                ' the point class to be overwritten, and the StreamLink raster as output. Each is
                ' later fetched back by its tag name.
                apLayer = .Create("HydroDEM", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite)
                .Add(apLayer, apLayer.TagName)
                apLayer = .Create("DrainageLine", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolyline)
                .Add(apLayer, apLayer.TagName)

                apFields = apLayer.Fields
                With apFields
                    ' HYDROID must already exist on the drainage lines, since its value becomes
                    ' the link id of every point sampled from that line.
                    apField = .Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                    .Add(apField, apField.TagName)
                End With
                ' The point class must be overwritten, so each run starts from an empty set of
                ' points; LINKID is added if it is missing.
                apLayer = .Create("HydroRiverPoints", False, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apMustOverwrite)
                .Add(apLayer, apLayer.TagName)

                apFields = apLayer.Fields
                With apFields
                    apField = .Create("LINKID", ApFramework9.ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                    .Add(apField, apField.TagName)
                End With
                apLayer = .Create("StreamLink", False, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite)
                .Add(apLayer, apLayer.TagName)
            End With

            Dim apCol As ApFramework9.dCollection
            apCol = New ApFramework9.dCollection
            apCol.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            apCol.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            apCol.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            ' The parameters are keyed by resource strings and carry the dialog title, help file
            ' and topic, a verify flag, the map name and the config node.
            apCol.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            apCol.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            apCol.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))

            ' The returned collection holds the resolved layers at index 0 and, when they are
            ' absent, an ApError at index 1.
            apCol = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, apCol)
            Dim msg As String

            If apCol Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(msg)

            Else
                apLayers = apCol.GetValue(0)
                If apLayers Is Nothing Then
                    Dim apError As ApFramework9.ApError
                    apError = apCol.GetValue(1)
                    If Not apError Is Nothing Then
                        msg = "Problem with input themes.  Operation cancelled!"
                        ' A cancel by the user ends quietly; any other error is prefixed to the
                        ' message and raised to the Catch below.
                        If apError.Number <> ApFramework9.ApErrorCode.ApCancel Then
                            msg = apError.toString & " " & msg
                            Throw New ApplicationException(msg)
                        Else
                            Exit Sub
                        End If
                    End If

                ElseIf apLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(msg)
                Else
                    Dim errorMsg As String
                    ' The worker returns text on both success and failure, so a non-empty value is
                    ' always shown to the user unless silent is nonzero.
                    errorMsg = StreamlinkHydroRiverWk(apLayers, m_caption)
                    If errorMsg <> "" Then
                        If silent = 0 Then MsgBox(errorMsg, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "StreamlinkHydroRiverWp")
        End Try
    End Sub

    ''' <summary>
    ''' Samples points along each drainage line, stores them with the line's id, then converts the
    ''' points to the StreamLink grid. It returns a success message, or the exception text if any
    ''' step throws.
    ''' </summary>
    Function StreamlinkHydroRiverWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        Dim startedEditing As Boolean = False

        'Get input workspaces
        Dim lRasterLayer As ApFramework9.ApLayer
        Dim lDrainageLayer As ApFramework9.ApLayer
        Dim lRiverPoint As ApFramework9.ApLayer
        Dim lStreamLink As ApFramework9.ApLayer
        Dim pDrainageLineFLayer As IFeatureLayer
        Dim pDrainageLineFclass As IFeatureClass
        Dim pDrainageLineDataset As IDataset
        Dim hydroFeatureClass As IFeatureClass
        Dim pRasterLayer As IRasterLayer
        Dim pSRasterLayer As IRasterLayer
        Dim pSegmentLayer As IFeatureLayer
        Dim pDEM As IGeoDataset
        Dim pWorkspace As IWorkspace
        Dim pStepProg As IStepProgressor
        Dim pStatusBar As IStatusBar
        Dim pFeatCursor As IFeatureCursor

        Dim helper As New ESRI.APWR.ApHydro.GDBHelper
        Dim linkName As String

        Try
            'Get HydroDEM layer
            lRasterLayer = apLayers.GetApLayerByTagName("HydroDEM")
            pSRasterLayer = lRasterLayer.pLayer
            pDEM = pSRasterLayer.Raster

            'Get Drainage Lines layer
            lDrainageLayer = apLayers.GetApLayerByTagName("DrainageLine")
            pDrainageLineFLayer = lDrainageLayer.pLayer
            pDrainageLineFclass = pDrainageLineFLayer.FeatureClass
            ' Field indexes are refreshed against the actual feature classes, so the HYDROID and
            ' LINKID indexes read later are valid for these classes.
            lDrainageLayer.Fields.UpdateFieldsIndex(pDrainageLineFclass)

            'Get Point Layer
            lRiverPoint = apLayers.GetApLayerByTagName("HydroRiverPoints")
            pSegmentLayer = lRiverPoint.pLayer
            hydroFeatureClass = pSegmentLayer.FeatureClass
            lRiverPoint.Fields.UpdateFieldsIndex(hydroFeatureClass)

            'StreamLink output dataset
            lStreamLink = apLayers.GetApLayerByTagName("StreamLink")

            Dim pTrackCancel As ITrackCancel
            pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker
            'Set Mouse Cursor to busy
            m_mousecursor.SetCursor(2)
            pStatusBar = m_app.StatusBar

            ' This dataset is the point feature class, not the drainage lines, so the edit
            ' workspace is the one that holds the output points.
            pDrainageLineDataset = hydroFeatureClass
            pWorkspace = pDrainageLineDataset.Workspace

            ' A null filter returns every drainage line. A non-recycling cursor gives each feature
            ' its own object.
            pFeatCursor = pDrainageLineFclass.Search(Nothing, False)

            '***Create StreamLinkPoints for the existing drainage lines layer***
            'Get drainage line feature from drainage line layer
            Dim pPolyline As ICurve
            Dim pDrainageLine As IFeature
            Dim pPoint As IPoint
            pDrainageLine = pFeatCursor.NextFeature

            Dim countStep As Long
            Dim i As Long
            Dim PointID As Object
            Dim pNewFeature As IFeature
            ' The feature count is used only for the progress text in the status bar.
            countStep = pDrainageLineFclass.FeatureCount(Nothing)
            Dim pDEMRasterProps As IRasterProps
            Dim cellsize As Double
            pDEMRasterProps = pDEM
            ' Only the X part of the mean cell size is used, so the spacing assumes square cells.
            cellsize = pDEMRasterProps.MeanCellSize.X

            Dim stepsize As String

            stepsize = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "StreamLinkFromHydroRiver", "StepSize", "")
            ' The configured step is a fraction of a cell, with 0.25 used if it is empty or
            ' non-numeric. With 30-unit cells, 0.25 gives points every 7.5 map units.
            stepsize = IIf(stepsize = "", 0.25, stepsize)
            stepsize = IIf(IsNumeric(stepsize), stepsize, 0.25)

            stepsize = CDbl(stepsize) * cellsize

            Dim pHTSegList As Hashtable
            pHTSegList = New Hashtable
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Generating grid points for the digitized hydroRivers.."
            Dim pIDField As ApFramework9.ApField
            Dim linkIDIndex As Long
            Dim segIDindex As Long

            pIDField = lRiverPoint.Fields.GetApFieldByTagName("LINKID")
            linkIDIndex = pIDField.index
            segIDindex = lDrainageLayer.Fields.GetApFieldByTagName("HYDROID").index

            Dim pointArray As ArrayList
            Dim htPoint As Hashtable
            Dim key As String

            Dim pTempPoint As IPoint
            Dim extent1 As IEnvelope
            ' The DEM extent corners xmin and ymax are passed to CheckSameCell with the cell size.
            extent1 = pDEM.Extent
            Dim xmin As Double, ymin As Double, xmax As Double, ymax As Double
            extent1.QueryCoords(xmin, ymin, xmax, ymax)
            i = 0

            Dim pBottomPoint As IPoint

            Do Until pDrainageLine Is Nothing
                i = i + 1
                m_app.StatusBar.Message(0) = "Identifying HydroRiver Points for line " & i & " of " & countStep & "..."
                pointArray = New ArrayList
                htPoint = New Hashtable
                ' ShapeCopy is used so that working on the curve never touches the feature's own
                ' geometry.
                pPolyline = CType(pDrainageLine.ShapeCopy, ICurve)

                ' Zero-length lines are skipped entirely and get no entry in the link table, so
                ' they produce no points.
                If pPolyline.Length > 0 Then
                    pTempPoint = pPolyline.FromPoint
                    pBottomPoint = pPolyline.ToPoint
                    Dim SumLength As Double
                    SumLength = pPolyline.Length
                    ' The start point is snapped and kept before the loop. The loop's first pass
                    ' snaps that same point again, and the key check drops the repeat.
                    pPoint = ApConfig.apUtilsGen.SnapToCellCenter(pTempPoint, pDEM)
                    ' Keys are the snapped X and Y, each rounded to two decimals and joined, e.g.
                    ' 100.5 and 200.25 give "100.50200.25". They stop a cell centre being added
                    ' twice for one line.
                    key = Format(pPoint.X, "0.00") & Format(pPoint.Y, "0.00")
                    pointArray.Add(pPoint)
                    htPoint.Add(key, key)
                    ' HYDROID is the link id; if it is null, the feature's ObjectID is used
                    ' instead.
                    PointID = pDrainageLine.Value(segIDindex)

                    If IsDBNull(PointID) Then
                        PointID = pDrainageLine.OID
                    Else
                        PointID = Val(PointID)
                    End If

                    Dim FromPointProportion As Double
                    Dim ToPointProportion As Double
                    Dim pCurve As ICurve
                    Dim Samepoint As Boolean

                    FromPointProportion = 0
                    ToPointProportion = CDbl(stepsize)

                    ' Distances are absolute, since GetSubcurve is called with asRatio False, and
                    ' each pass keeps the start of the sub-curve. For a length of 20 and a step of
                    ' 7.5, points are taken at 0 and 7.5, and the loop stops when the end would
                    ' reach 22.5.
                    Do While ToPointProportion < SumLength
                        pPolyline.GetSubcurve(FromPointProportion, ToPointProportion, False, pCurve)
                        pTempPoint = pCurve.FromPoint
                        pPoint = ApConfig.apUtilsGen.SnapToCellCenter(pTempPoint, pDEM)

                        ' A sampled point for which CheckSameCell reports a match against the
                        ' line's end point is not stored.
                        Samepoint = m_apConfigHydro.CheckSameCell(xmin, ymax, pBottomPoint, pPoint, cellsize)
                        If Samepoint = False Then
                            key = Format(pPoint.X, "0.00") & Format(pPoint.Y, "0.00")
                            If Not htPoint.ContainsKey(key) Then
                                pointArray.Add(pPoint)
                                htPoint.Add(key, key)
                            End If
                        End If
                        FromPointProportion = ToPointProportion
                        ToPointProportion = ToPointProportion + CDbl(stepsize)
                    Loop
                    ' Hashtable.Add throws on a duplicate key, so two lines sharing a link id end
                    ' the run in the Catch.
                    pHTSegList.Add(PointID, pointArray)
                    pointArray = Nothing
                    htPoint = Nothing
                End If

                pDrainageLine = pFeatCursor.NextFeature

            Loop
            Dim pSegList As ICollection
            pSegList = pHTSegList.Keys
            Dim totalPoint As Long
            totalPoint = pSegList.Count
            Dim linkNum As Long
            linkNum = 0
            Dim count As Long
            Dim pointCount As Long

            'Store HydroPoints into point feature class
            m_utilsGen.Try2RegisterAsVersioned(pDrainageLineDataset, True)
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            i = 0
            m_app.StatusBar.Message(0) = "Storing HydroRiver Points..."
            ' Each stored point gets a fresh Point built from the snapped coordinates, with LINKID
            ' set to the line's key.
            For Each linkKey As Object In pSegList
                i = i + 1
                m_app.StatusBar.Message(0) = "Generating HydroRiver Points for line " & i & " of " & totalPoint & "..."
                pointArray = pHTSegList.Item(linkKey)
                pointCount = pointArray.Count
                For count = 0 To pointCount - 1
                    Dim pMakePoint As IPoint
                    pMakePoint = pointArray(count)
                    pPoint = New ESRI.ArcGIS.Geometry.Point
                    pPoint.PutCoords(pMakePoint.X, pMakePoint.Y)
                    pNewFeature = hydroFeatureClass.CreateFeature
                    pNewFeature.Shape = pPoint
                    pNewFeature.Value(linkIDIndex) = Val(linkKey)
                    pNewFeature.Store()
                    linkNum = linkNum + 1

                    ' After every 5000 stored points the edits are saved and a new edit session
                    ' starts, so a large run commits in batches. Only edits since the last save
                    ' are at risk if a later step fails.
                    If linkNum = 5000 Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                        ApConfig.Editor.StartEditing(pWorkspace)
                        ApConfig.Editor.StartOperation()
                        linkNum = 0

                    End If
                Next

            Next

            ' Saves the last partial batch, if an edit session is still open.
            If ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            'Generate HydroLink grid from HydroPoints
            Dim pRasterHelper As New ESRI.APWR.ApHydro.RasterHelper
            Dim rasterConvertHelper As IRasterConvertHelper
            Dim RasterFea As IFeatureClassDescriptor
            Dim inputRaster2 As IRaster
            Dim Name As String
            Dim pEnv As IRasterAnalysisEnvironment
            Dim LinkGDS As IRasterDataset

            pEnv = RasterHelper.SetNewDefaultEnvironment(pDEM, Name)

            RasterFea = New FeatureClassDescriptor
            ' The descriptor uses the LINKID field, so each grid cell takes the link id of the
            ' point that falls in it.
            RasterFea.Create(hydroFeatureClass, Nothing, pIDField.Name)
            m_app.StatusBar.Message(0) = "Creating HydroLink grid from HydroPoints"
            rasterConvertHelper = New RasterConvertHelper
            ' The rasterization environment comes from the DEM.
            inputRaster2 = rasterConvertHelper.ToRaster1(RasterFea, "GRID", pEnv)
            Dim errorMessage As String
            ' The output grid path is the StreamLink spec's target location joined to its target
            ' dataset name.
            linkName = lStreamLink.TargetLocation & lStreamLink.TargetDatasets
            LinkGDS = m_utilsGen.MakePermanentGrid(inputRaster2, linkName, lStreamLink.Name, Nothing, "", Nothing, Nothing)
            ' The grid is added to the map as a hidden layer only when saving it returned a
            ' dataset.
            If Not LinkGDS Is Nothing Then
                pRasterLayer = New RasterLayer
                pRasterLayer.CreateFromDataset(LinkGDS)
                pRasterLayer.Visible = False
                pRasterLayer.Name = lStreamLink.Name
                m_utilsGen.AddLayer(m_app, pRasterLayer)
            End If

            errorMessage = "Stream Segmentation from Drainage Line successfully completed."

            StreamlinkHydroRiverWk = errorMessage
        Catch ex As Exception

            ' On failure an open edit session is closed without saving, which discards the current
            ' batch; batches saved earlier stay in the point class.
            If startedEditing AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            StreamlinkHydroRiverWk = ex.ToString

        Finally
            ' The finally block always refreshes the view and releases the feature cursor's COM
            ' object, whether the run succeeded or failed.
            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If
            'Clean up
            m_activeview.Refresh()
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        End Try

    End Function


End Class

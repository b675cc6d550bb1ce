' ArcMap command that delineates one watershed per polygon in a batch polygon layer from a flow
' direction raster and writes each result to a watershed feature class. OnCreate captures the
' application and builds the help topic; OnClick requires a saved document and a Spatial Analyst
' check, then calls PolygonDelineationWp. PolygonDelineationWp describes the three layers and
' their fields and lets the framework resolve them. PolygonDelineationWk then loops over the
' selected polygons, or all of them, inside one edit session. For each polygon it stores the new
' watershed, copies its HYDROID into the polygon's DRAINID, and records success or failure in
' BATCHDONE.
Imports System.Runtime.InteropServices
Imports ArcHydroNet.ApConfig
Imports ArcHydroNet.ApConfigHydro
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ApFramework9
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesRaster

''' <summary>
''' The three GUID constants below give the COM class its fixed identity, so ArcMap can find the
''' registered command by them; changing any of them makes existing registrations point at nothing.
''' </summary>
<ComClass(PolygonDelineation.ClassId, PolygonDelineation.InterfaceId, PolygonDelineation.EventsId)> _
Public Class PolygonDelineation
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "1A0CC66E-2C9E-4377-866C-C00062CE0D9F"
    Public Const InterfaceId As String = "B0F8B463-BF5A-478D-9BA4-83AD01F03629"
    Public Const EventsId As String = "A3E878FE-FCA4-46F3-8CAF-DE48B439381A"
#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an IMxApplication; OnClick and the worker
    ''' read the document, status bar and map through it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnClick just before the wrapper runs, and used again by PolygonDelineationWk, so
    ''' the worker expects OnClick to have run first.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' Used by the worker to try to register the batch polygon dataset as versioned before its edit
    ''' session starts.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Built once in OnCreate and handed to the framework's layer dialog as its help topic.
    ''' </summary>
    Private m_helpTopic As String

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registering under the MxCommands category is what lets ArcMap list this class as a command;
    ''' Unreg removes it from that category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Configuration and captions are set only when hooked into ArcMap; any other hook leaves every
    ''' field Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = m_app.Document
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                m_caption = "Batch Watershed Delineation for Polygons"
                m_category = "ArcHydroNet"
                m_message = "Delineate watershed using source polygon"
                m_toolTip = "Delineate watershed using source polygon"
                m_name = "Batch Watershed Delineation for Polygons"

                m_helpFile = helpFileName
                m_helpID = 172
                ' The topic comes from the PolygonDelineate entry of the configuration, looked up
                ' under the help-topic resource key.
                m_helpTopic = apProgMgr.GetFunctionParam(configNodeName(""), "PolygonDelineate", apProgMgr.GetResString([ApKeyConstants].apResHelpTopic))
                ' With no configured topic, the caption is used instead. Tracing that case: "Batch
                ' Watershed Delineation for Polygons" becomes
                ' "::/ARCHYDRO_rtf/Batch_Watershed_Delineation_for_Polygons" on the next line.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ("::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " "c, "_"c))

            End If
        Catch ex As Exception
            ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Document, focus map and active view are reread on every click, because the user may
            ' switch maps between clicks. The map object is cast to IActiveView, and the worker
            ' refreshes it at the end.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            Dim pUtils As ApFramework9.ApUtilsGen = apProgMgr.pUtils
            ' An unsaved document stops the command here, before any layer is resolved or edited.
            Dim success As Boolean = pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption)
            If success = False Then Exit Sub

            apProgMgr.pUtils.CheckSpatialAnalystLicense()
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            PolygonDelineationWp()
        Catch ex As Exception
            ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' A silent value of 0 shows the result message boxes; any other value suppresses them. Errors
    ''' still reach the Catch at the end either way.
    ''' </summary>
    Private Sub PolygonDelineationWp(Optional ByVal silent As Integer = 0)
        Try
            Dim pApField As ApFramework9.ApField
            Dim pApFields As ApFramework9.ApFields
            Dim pApLayers As ApFramework9.ApLayers = Nothing
            Dim pApLayer As ApFramework9.ApLayer
            Dim pApLayerCollection As dCollection
            Dim pAne As ApplicationException
            Dim returnCode As Long
            Dim pMsgReturn As String
            Dim totalFeatures As Long
            Dim processedFeatures As Long
            Dim errorString As String

            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim debug As Integer = IIf(apProgMgr.iProgDebug = 0, 0, 1)
            Dim whichOne As Integer = 0  'if 0, for dra1, 1 for dra2
            'drainid and batchdone are defined on polygon fc
            pApLayers = New ApLayers

            ' The flow direction raster is the second input to the delineation call; the worker
            ' reads its Raster as a geodataset.
            pApLayer = pApLayers.Create("FlowDirGrid", True, ApLayerType.apRasterLayer)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' The polygon layer is opened with apNoOverwrite. The worker writes DRAINID and
            ' BATCHDONE back into it.
            pApLayer = pApLayers.Create("BatchPolygon", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pApFields = pApLayer.Fields
            ' AddIfNotExists adds DRAINID and BATCHDONE to the polygon class when absent, so the
            ' worker can index both fields.
            pApField = pApFields.Create("DRAINID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("BATCHDONE", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, Nothing, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)


            ' The output watershed class is created with apMustOverwrite. Its HYDROID field index
            ' is what the worker reads after storing each new watershed.
            pApLayer = pApLayers.Create("Watershed", False, ApLayerType.apFeatureLayer, ApLayerCreation.apMustOverwrite, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, Nothing, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)

            ' These entries use resource strings as keys and configure the framework's
            ' layer-resolution dialog: its title, help file and topic, a verify flag of 1, the map
            ' name and the configuration node.
            pApLayerCollection = New dCollection
            pApLayerCollection.Add(m_caption, apProgMgr.GetResString([ApKeyConstants].apResTitle))
            pApLayerCollection.Add(getAppPath() & helpFileName, apProgMgr.GetResString([ApKeyConstants].apResHelpFileName))
            pApLayerCollection.Add(m_helpTopic, apProgMgr.GetResString([ApKeyConstants].apResHelpTopic))
            pApLayerCollection.Add(1, apProgMgr.GetResString([ApKeyConstants].apResVerify))
            pApLayerCollection.Add(m_map.Name, apProgMgr.GetResString([ApKeyConstants].apResMapName))
            pApLayerCollection.Add(configNodeName("ArcHydroTools.xml"), apProgMgr.GetResString([ApKeyConstants].apResConfigNodeName))
            ' The returned collection holds the resolved layers at position 0 and, when resolution
            ' fails, an ApError at position 1. A Nothing collection is treated as an input
            ' failure.
            pApLayerCollection = apProgMgr.GetApLayersByCollection(pApLayers, pApLayerCollection)
            If pApLayerCollection Is Nothing Then
                errorString = "Problem with input themes.  Operation cancelled!"
                pAne = New ApplicationException(errorString)
                Throw pAne
            End If
            ' Three outcomes follow. With no layers and an ApCancel error, the sub exits quietly.
            ' With no layers and any other error, it throws with the error text. With resolved
            ' layers, it runs the worker. No layers and no error at all falls through without any
            ' message.
            pApLayers = pApLayerCollection.GetValue(0)
            If pApLayers Is Nothing Then
                Dim pApError As ApFramework9.ApError = pApLayerCollection.GetValue(1)
                If Not (pApError Is Nothing) Then

                    errorString = "Problem with input themes.  Operation cancelled!"
                    If pApError.Number <> ApErrorCode.ApCancel Then
                        errorString = pApError.toString & " " & errorString
                        pAne = New ApplicationException(errorString)
                        Throw pAne
                    End If
                    Exit Sub
                End If
            Else
                If pApLayers.Count = 0 Then
                    errorString = "Problem with input layers,Operation cancelled!"
                    pAne = New ApplicationException(errorString)
                    Throw pAne
                End If
                ' totalFeatures and processedFeatures start at zero here, and the worker adds to
                ' them by reference.
                returnCode = PolygonDelineationWk(pApLayers, m_caption, totalFeatures, processedFeatures, pMsgReturn)
                ' ApCancel comes back when the user declines to process the whole layer, so
                ' nothing is shown in that case. Success shows the worker's summary text, and any
                ' other code shows a generic error.
                If returnCode <> ApErrorCode.ApCancel Then
                    If silent = 0 Then
                        If returnCode = ApErrorCode.ApSuccess Then
                            MsgBox(pMsgReturn, MsgBoxStyle.Information, m_caption)
                        Else
                            MsgBox("Error occurred while delineating batch polygon(s)!", MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "PolygonDelineationWp")
        End Try
    End Sub

    ''' <summary>
    ''' Public worker that takes already-resolved layers tagged FlowDirGrid, BatchPolygon and
    ''' Watershed. Exceptions are rethrown to the caller after any open edit session is discarded.
    ''' </summary>
    Public Function PolygonDelineationWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String, ByRef totalFeatures As Long, ByRef processedFeatures As Long, ByRef msgReturn As String) As Long
        Dim apProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim pApLayer As ApFramework9.ApLayer
        Dim pGeodataset As IGeoDataset
        Dim pRasterLayer As IRasterLayer
        Dim pExtractionOp As IExtractionOp
        Dim pApHydroOp As ESRI.APWR.ApHydro.ArcHydroOp
        Dim pFeatureClassDes As IFeatureClassDescriptor
        ' Both field indices start at -1 as a "not found" marker. The loop below tests doneField
        ' for this value before reading BATCHDONE.
        Dim doneField As Long = -1
        Dim fieldValue As Object
        Dim pBatchPolygonApLayer As ApFramework9.ApLayer
        Dim pBatchPolygonFClass As IFeatureClass
        Dim pBatchPolyLayer As IFeatureLayer
        Dim pBatchPolygonDS As IDataset
        Dim pWatershedFeatureClass As IFeatureClass
        Dim pWatershedLayer As IFeatureLayer
        Dim fullSetOption As Boolean
        Dim returnCode As Long
        Dim errorString As String
        Dim execCount As Long
        Dim iButton As Long
        Dim i As Long
        Dim pCancelTracker As ITrackCancel
        Dim selFeature As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pFeatureCursor As IFeatureCursor
        Dim queryString As String
        Dim iFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim queryFilter As IQueryFilter
        Dim pBatchPolyDataSet As IGeoDataset
        Dim drainageAreaID As Long = -1
        Dim pStatusBar As IStatusBar
        Dim pTmpApLayer As ApFramework9.ApLayer
        Dim pHydroID As Long
        Dim pWorkspace As IWorkspace
        Dim newBatchPolygon As IFeature
        Dim p_Geometry As IGeometry
        Dim delineateMsg As String
        Dim startedEditing As Boolean = False

        Try
            pApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            pRasterLayer = pApLayer.pLayer
            pGeodataset = pRasterLayer.Raster

            pBatchPolygonApLayer = apLayers.GetApLayerByTagName("BatchPolygon")
            pBatchPolyLayer = pBatchPolygonApLayer.pLayer
            pBatchPolygonFClass = pBatchPolyLayer.FeatureClass
            pTmpApLayer = apLayers.GetApLayerByTagName("Watershed")
            pWatershedLayer = pTmpApLayer.pLayer
            pWatershedFeatureClass = pWatershedLayer.FeatureClass
            doneField = pBatchPolygonApLayer.Fields.GetApFieldByTagName("BATCHDONE").index
            drainageAreaID = pBatchPolygonApLayer.Fields.GetApFieldByTagName("DRAINID").index
            pHydroID = pTmpApLayer.Fields.GetApFieldByTagName("HYDROID").index
            ' Checked once per feature, so a cancel request stops the loop at the next polygon
            ' boundary, not in the middle of a delineation.
            pCancelTracker = New CancelTracker


            m_mousecursor.SetCursor(2)
            pStatusBar = m_app.StatusBar
            apProgressor = pStatusBar.ProgressBar
            apProgressor.Show()

            ' An empty return string means the selection was read. The call fills the cursor, the
            ' feature count and the saved selection set, and sets fullSetOption when nothing was
            ' selected.
            queryString = m_apConfigHydro.GetSelectionFeatureLayer(pBatchPolyLayer, pFeatureCursor, execCount, selFeature, fullSetOption)

            If queryString <> "" Then
                errorString = "Could not get the selection set for " & pBatchPolygonApLayer.Name & ",Operation cancelled!"
                Throw New ApplicationException(errorString)
            End If
            ' With no selection, processing every feature needs confirmation; Cancel returns
            ' ApCancel before any edit session is opened.
            If fullSetOption Then
                iButton = MsgBox("There are no selected features in the layer " & pBatchPolygonApLayer.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                If iButton = MsgBoxResult.Cancel Then
                    Return ApErrorCode.ApCancel
                End If
            End If

            ' The progress range is set only when more than one feature will be visited; the Step
            ' call inside the loop is guarded by the same test.
            If execCount > 1 Then
                apProgressor.MaxRange = execCount
                apProgressor.MinRange() = 0
                apProgressor.Message() = "Delineating batch polygons.."
                apProgressor.StepValue = 1
                apProgressor.Position() = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Delineating batch polygons.."
            pBatchPolygonDS = pBatchPolygonFClass
            pWorkspace = pBatchPolygonDS.Workspace
            m_utilsGen.Try2RegisterAsVersioned(pBatchPolygonDS)
            ' The edit session is opened on the batch polygon workspace. startedEditing lets the
            ' Catch tell whether there is a session to abandon.
            Editor.StartEditing(pWorkspace)
            startedEditing = True
            Editor.StartOperation()
            i = 0
            iFeature = pFeatureCursor.NextFeature
            ' One hydro operator and one extraction operator serve every iteration instead of
            ' being built per feature.
            pApHydroOp = New ESRI.APWR.ApHydro.ArcHydroOp
            pExtractionOp = New RasterExtractionOp
            While Not iFeature Is Nothing
                i = i + 1
                If Not pCancelTracker.Continue Then
                    errorString = "Operation cancelled by the user!"
                    Throw New ApplicationException(errorString)
                End If
                Dim processFeature As Boolean = False
                ' Without a BATCHDONE index, every polygon is processed. Otherwise a Null or 0
                ' value marks a polygon still to do, and any other value, such as one written by
                ' an earlier run, skips it.
                If doneField = -1 Then
                    processFeature = True
                Else
                    fieldValue = iFeature.Value(doneField)
                    If Not IsDBNull(fieldValue) Then
                        If fieldValue = 0 Then
                            processFeature = True
                        End If
                    Else
                        processFeature = True
                    End If
                End If
                If processFeature Then
                    Try
                        ' The descriptor limits the class to this one polygon, so the delineation
                        ' sees only it. For OID 17, the clause reads "<OID field> = 17".
                        queryFilter = New QueryFilter
                        queryFilter.WhereClause = pBatchPolygonFClass.OIDFieldName & " = " & iFeature.OID
                        pFeatureClassDes = New FeatureClassDescriptor
                        pFeatureClassDes.Create(pBatchPolygonFClass, queryFilter, pBatchPolygonFClass.OIDFieldName)

                        pBatchPolyDataSet = pFeatureClassDes

                        ' An empty delineateMsg is the only signal of success; any text means the
                        ' returned geometry is not used.
                        p_Geometry = pApHydroOp.WatershedDelineateForPolygons(pWorkspace, pBatchPolyDataSet, pGeodataset, delineateMsg)

                        If delineateMsg = "" Then
                            newBatchPolygon = pWatershedFeatureClass.CreateFeature
                            newBatchPolygon.Shape = p_Geometry
                            newBatchPolygon.Store()
                            ' HYDROID is read only after Store. Whatever value the stored
                            ' watershed holds is copied into the polygon's DRAINID, linking the
                            ' pair.
                            iFeature.Value(drainageAreaID) = newBatchPolygon.Value(pHydroID)
                            'set batchdone field
                            iFeature.Value(doneField) = ApConfigHydro.IsDone.Done
                            iFeature.Store()
                            ' Only successful delineations are counted, so a failed or skipped
                            ' polygon lowers this total compared with execCount.
                            processedFeatures = processedFeatures + 1
                        Else
                            'set batchdone field
                            iFeature.Value(doneField) = ApConfigHydro.IsDone.Failed
                            iFeature.Store()
                        End If
                    Catch ex As Exception
                        iFeature.Value(doneField) = ApConfigHydro.IsDone.Failed
                        iFeature.Store()
                    End Try
                    ' The bar steps only for processed polygons, so skipped ones leave it short of
                    ' MaxRange.
                    If execCount > 1 Then
                        Call apProgressor.Step()
                        apProgressor.Message() = "Delineating at batch polygons.." & i & ".. Hit Esc to Cancel"
                    End If
                End If

                iFeature = pFeatureCursor.NextFeature
            End While
            totalFeatures = execCount
            ' Example: with 3 of 5 polygons done, the text reads "3 batch polygon(s) processed
            ' from  5 polygon(s)", then a line break and any text msgReturn already held.
            msgReturn = processedFeatures & " batch polygon(s) processed from  " & totalFeatures & " polygon(s)" & vbCrLf & msgReturn
            Editor.StopOperation("")
            ' Edits are saved only on this normal path. The previous selection is then put back,
            ' unless the user had no selection and ran on all features.
            Editor.StopEditing(True)
            If fullSetOption = False Then m_apConfigHydro.ReAssignSelectionSet(m_map, pBatchPolyLayer, selFeature)
            apProgressor.Hide()
        Catch ex As Exception
            ' The session is stopped without saving only if this method opened it and it is still
            ' editing. All of this run's edits are discarded before the error is rethrown to the
            ' wrapper, which displays it.
            If startedEditing AndAlso Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                Editor.StopOperation("")
                Editor.StopEditing(False)
            End If
            returnCode = ApErrorCode.ApUnknownError
            Throw ex
        Finally
            If Not apProgressor Is Nothing Then
                apProgressor.Hide()
            End If
            ' Releasing the cursor frees the COM resources it holds at once, instead of waiting
            ' for garbage collection; this happens on success and on error.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            m_activeview.Refresh()
        End Try
        ' returnCode is assigned only in the Catch, which rethrows, so a normal run returns its
        ' initial value of zero.
        Return returnCode
    End Function


End Class

' An ArcMap command that traces, for each drainage-area polygon, a least-cost polyline from its
' inlet point to its outlet point across the basin grid, and writes each line and its length in
' miles to an output polyline feature class. OnCreate binds the command to the application, and
' OnClick must run after it because it reads m_app. OnClick checks that the document is saved and
' calls the license check, then calls BasinLengthWp. BasinLengthWp declares the four required
' layers and their fields, has the ApFramework9 layer picker resolve them, and passes the resolved
' set to BasinLengthWk. BasinLengthWk processes the selected drainage areas, or all of them,
' inside one edit session, resetting the shared Spatial Analyst default environment's extent and
' mask for each basin, and reports its outcome through msgReturn.
Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Xml


Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.Utility
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Imports ApFramework9
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt
Imports System.Math
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.IO
Imports Microsoft.VisualBasic

'''<summary>
''' Summary of BasinLength.
'''</summary>
<ComClass(BasinLength.ClassId, BasinLength.InterfaceId, BasinLength.EventsId)> _
Public Class BasinLength
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs are the COM identity used by ComClass; changing them makes ArcMap treat
    ''' the command as a different, unregistered component.
    ''' </summary>
    Public Const ClassId As String = "C80139E2-B81E-4D4B-9BD1-D075397310A4"
    Public Const InterfaceId As String = "631854B7-DD8A-4152-B99A-80E8371C40A9"
    Public Const EventsId As String = "6C56B82B-5332-41C8-921A-8E0CE0E0B50A"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration to list the class in ArcMap's MxCommands component category,
    ''' which is how the command shows up for placement on toolbars.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Removes the category entry written by Reg during COM unregistration.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an IMxApplication; if it stays Nothing,
    ''' OnClick fails on its first line and shows the activation-failure message.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Created in OnCreate; supplies the selection helpers and the SrcType inlet and outlet codes
    ''' used by BasinLengthWk.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' Created with the instance, so it exists even before OnCreate; used for versioned
    ''' registration, polygon extraction and the debug raster layers.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass
    ''' <summary>
    ''' Built in OnCreate and passed to the layer picker in BasinLengthWp as the dialog's help
    ''' topic.
    ''' </summary>
    Private m_helpTopic As String

#Region "Constructor"
    Public Sub New()
        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
#End Region

#Region "Overriden Class Methods"
    ''' <summary>
    ''' Runs once when ArcMap creates the command; every field it sets is left empty when the hook
    ''' is not an ArcMap application.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook

                ' Cached here, but OnClick re-reads the document so each click works on whichever
                ' document is open at that moment.
                m_doc = CType(m_app.Document, IMxDocument)
                m_apConfigHydro = New ApConfigHydro(m_app, False)
                Me.m_caption = "Basin Length"
                Me.m_category = "ArcHydroNet"
                Me.m_message = "Basin Length"
                Me.m_toolTip = "Basin Length"
                Me.m_name = "Basin Length"
                Me.m_helpID = 178

                Me.m_helpFile = ApConfig.helpFileName
                ' The help topic is looked up in the configuration under this class's type name;
                ' an empty result falls back to the caption, so "Basin Length" becomes
                ' "::/ARCHYDRO_rtf/Basin_Length" after trimming and replacing spaces with
                ' underscores.
                Me.m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), Me.GetType.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
                Me.m_helpTopic = CStr(IIf(m_helpTopic = "", m_caption, m_helpTopic))
                Me.m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            'check that the document is saved
            m_doc = CType(m_app.Document, IMxDocument)
            ' The focus map and active view are refreshed on every click; BasinLengthWk uses m_map
            ' for the selection and m_activeview for the final redraw.
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            ' Processing stops quietly when the user leaves the document unsaved, before any
            ' license check or layer dialog.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False) Then
                Exit Sub
            End If

            ' Runs before any raster work, because every grid operation in BasinLengthWk comes
            ' from Spatial Analyst.
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 means not silent, so the completion or error text returned by
            ' BasinLengthWk is shown to the user.
            BasinLengthWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Builds the layer and field requirements, asks the framework to resolve them against the map,
    ''' and runs BasinLengthWk; silent set to any non-zero value suppresses only the final message
    ''' box, not error boxes.
    ''' </summary>
    Private Sub BasinLengthWp(ByVal silent As Integer)
        'wrapper procedure used to create the output
        Dim apLayers As ApLayers
        Try
            ' The ApConfig calls below depend on the framework's program manager, so nothing else
            ' is attempted without it.
            If (ApConfig.apProgMgr Is Nothing) Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            apLayers = New ApLayers

            Dim apLayer As ApLayer
            Dim apField As ApField
            Dim apFields As ApFields

            ' Tag names such as "BasinLengthGrid" are the keys BasinLengthWk later uses with
            ' GetApLayerByTagName; renaming a tag here without renaming it there breaks the
            ' lookup.
            apLayer = apLayers.Create("BasinLengthGrid", True, ApLayerType.apRasterLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("DrainageArea", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            ' HYDROID must already exist on the drainage polygons; BasinLengthWk copies its value
            ' into every output feature's DRAINID.
            apField = apFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apLayer = apLayers.Create("BasinLengthPoint", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            ' The point layer must already carry DRAINID, which links a point to its drainage
            ' area, and SRCTYPE, which marks it as inlet or outlet; BasinLengthWk queries on both.
            apField = apFields.Create("DRAINID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, CShort(0), CShort(0), Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SRCTYPE", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, CShort(0), CShort(0), Nothing, CShort(1))
            apFields.Add(apField, apField.TagName)
            ' The output polyline layer is declared with apMustOverwrite and fields marked
            ' MustNotExist, so these fields describe the class the framework is to provide rather
            ' than ones that must already be present.
            apLayer = apLayers.Create("BasinLength", False, ApLayerType.apFeatureLayer, ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPolyline, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            apField = apFields.Create("DRAINID", ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("HYDROID", ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("LENGTHMI", ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 2, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            'pick the input layers
            Dim pValueCollection As New dCollection
            ' Each entry is keyed by a resource string, so the keys stay consistent with what
            ' GetApLayersByCollection reads; verify is set to 1.
            pValueCollection.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            pValueCollection.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            pValueCollection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            pValueCollection.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            pValueCollection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            pValueCollection.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' The returned collection carries the resolved layers under key "0" and, when they are
            ' missing, an ApError under key "1".
            pValueCollection = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, pValueCollection)

            If (pValueCollection Is Nothing) Then
                Dim sMSG As String = "Problem with input themes.  Operation cancelled!"
                Dim appEx As ApplicationException = New ApplicationException(sMSG)
                Throw appEx
            Else
                apLayers = pValueCollection.GetValue("0")
                ' When no layers are returned and no ApError is present either, the method falls
                ' through and ends without a message.
                If (apLayers Is Nothing) Then
                    Dim apError As ApError = pValueCollection.GetValue("1")
                    If Not apError Is Nothing Then
                        Dim sMSG As String = "Problem with input themes.  Operation cancelled!"
                        ' A user cancel ends the command silently; any other framework error is
                        ' prefixed to the generic message and thrown to the handler below.
                        If apError.Number <> ApErrorCode.ApCancel Then
                            sMSG = apError.toString() & " " & sMSG
                            Dim appEx As ApplicationException = New ApplicationException(sMSG)
                            Throw appEx
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    If apLayers.Count = 0 Then
                        Dim sMSG As String = "Problem with input layers,Operation cancelled!"
                        Dim appEx As ApplicationException = New ApplicationException(sMSG)
                        Throw appEx
                    End If
                    Dim frompoint As String
                    Dim lngRet As Long
                    ' The numeric return value is not inspected; success or failure reaches the
                    ' user only through the text placed in frompoint.
                    lngRet = BasinLengthWk(apLayers, m_caption, frompoint)
                    If (Not (frompoint = "")) Then
                        If silent = 0 Then
                            MsgBox(frompoint, 64 + 0 + 0, m_caption)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Every failure in this wrapper, including the ones thrown above, ends here as a
            ' single information box titled with the method name.
            MsgBox(ex.Message, 64 + 0 + 0, "BasinLengthWp")
        End Try
    End Sub

    ''' <summary>
    ''' Computes one basin-length polyline per processed drainage area and returns text through
    ''' msgReturn: the success message, a failure description, full exception text, or empty after a
    ''' user cancel. The return value is 20003 only when the raster environment or cell size cannot
    ''' be read, and 0 in every other case.
    ''' </summary>
    Function BasinLengthWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim rasterHelp As New RasterHelper
        Dim gdbHelp As New GDBHelper
        Dim aho As New ArcHydroOp

        Dim progressor As IStepProgressor
        Dim sourceSelPts As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim apoutFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim env As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        ' A one-element array holding the zone value that Shrink works on; it is filled inside the
        ' loop.
        Dim shrinkZoneValues(0) As Integer
        ' Lets the Catch and Finally blocks end an edit session only when this call started one;
        ' exits before StartEditing leave the editor untouched.
        Dim editStarted As Boolean = False

        Try
            'get the input layers
            Dim rasterLayer As IRasterLayer
            Dim rasterDs As IGeoDataset
            Dim apLayer As ApLayer
            ' Layers are found by the tag names declared in BasinLengthWp, not by their names in
            ' the map.
            apLayer = apLayers.GetApLayerByTagName("BasinLengthGrid")
            rasterLayer = apLayer.pLayer
            rasterDs = rasterLayer.Raster
            Dim drainAreaLayer As ApLayer
            Dim drainAreas As IFeatureLayer
            Dim drainAreaFeatureClass As IFeatureClass
            drainAreaLayer = apLayers.GetApLayerByTagName("DrainageArea")
            drainAreas = drainAreaLayer.pLayer
            drainAreaFeatureClass = drainAreas.FeatureClass
            ' Field indices are refreshed against each actual feature class before they are read
            ' below, so the indices match the class's real field order.
            drainAreaLayer.Fields.UpdateFieldsIndex(drainAreaFeatureClass)

            Dim pointLayer As ApLayer
            Dim pointLayerFeatureLayer As IFeatureLayer
            Dim pointLayerFeatureClass As IFeatureClass
            pointLayer = apLayers.GetApLayerByTagName("BasinLengthPoint")
            pointLayerFeatureLayer = pointLayer.pLayer
            pointLayerFeatureClass = pointLayerFeatureLayer.FeatureClass
            pointLayer.Fields.UpdateFieldsIndex(pointLayerFeatureClass)

            Dim outputFc As ApLayer
            Dim outputFeatureLayer As IFeatureLayer
            Dim outputFeatureClass As IFeatureClass
            outputFc = apLayers.GetApLayerByTagName("BasinLength")
            outputFeatureLayer = outputFc.pLayer
            outputFeatureClass = outputFeatureLayer.FeatureClass
            outputFc.Fields.UpdateFieldsIndex(outputFeatureClass)

            ' Both indices and actual field names are taken from the ApFields, so the where
            ' clauses below use whatever names the resolved layers really have.
            Dim FieldDrainageLinkID As Long = pointLayer.Fields.GetApFieldByTagName("DRAINID").index
            Dim FieldType As Long = pointLayer.Fields.GetApFieldByTagName("SRCTYPE").index
            Dim FieldDrainageLinkIdName As String = pointLayer.Fields.GetApFieldByTagName("DRAINID").Name
            Dim FieldTypeName As String = pointLayer.Fields.GetApFieldByTagName("SRCTYPE").Name
            Dim FieldOutDrainHydroID As Long = drainAreaLayer.Fields.GetApFieldByTagName("HYDROID").index
            Dim FieldOutDrainID As Long = outputFc.Fields.GetApFieldByTagName("DRAINID").index
            Dim FieldOutLengthMi As Long = outputFc.Fields.GetApFieldByTagName("LENGTHMI").index

            ' A fresh tracker is checked once per drainage area; a false Continue ends the run
            ' with an empty message.
            Dim trackCancel As ITrackCancel = New CancelTracker
            Dim filter As IQueryFilter
            Dim pointCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim sinkDrain As IFeature
            Dim topoint As IFeature
            '
            Dim sb As IStatusBar

            m_mousecursor.SetCursor(2)
            sb = m_app.StatusBar
            progressor = sb.ProgressBar
            progressor.Show()

            Dim sourceSelPtsCount As Long
            Dim sourceIDSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim isSelSetEmpty As Boolean
            Dim msgPt2Return As String

            'get the selection set
            msgPt2Return = m_apConfigHydro.GetSelectionFeatureLayer(drainAreas, sourceSelPts, sourceSelPtsCount, sourceIDSelSet, isSelSetEmpty)
            ' A non-empty message from the selection helper means the cursor and count cannot be
            ' relied on, so the run stops before any editing starts.
            If Not (msgPt2Return = "") Then
                msgReturn = "Could not get the selection set for " & drainAreaLayer.Name & ",Operation cancelled!"
                Exit Function
            End If


            ' With no selection, the user must confirm processing every feature; Cancel returns an
            ' empty message, so BasinLengthWp shows nothing.
            If (isSelSetEmpty = True) Then
                Dim retval As Long
                retval = MsgBox("There are no selected features in the layer " & drainAreaLayer.Name & "." & vbCrLf & "Do you want to process all the features?", vbOKCancel, m_caption)
                If retval = MsgBoxResult.Cancel Then
                    msgReturn = ""
                    Exit Function
                End If
            End If

            ' The step progressor is set up only for more than one feature; the same test guards
            ' each Step call in the loop.
            If (sourceSelPtsCount > 1) Then
                progressor.MaxRange = sourceSelPtsCount
                progressor.MinRange = 0
                progressor.Message = "Computing basin length.."
                progressor.StepValue = 1
                progressor.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing basin length.."

            'compute outputs
            Dim outputDataset As IDataset
            Dim drnFeature As IFeature
            Dim apoutfeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim ws As IWorkspace
            Dim shP As ESRI.ArcGIS.Geometry.IPolygon
            Dim shA As ESRI.ArcGIS.Geometry.IArea
            Dim shL As ESRI.ArcGIS.Geometry.ICurve
            Dim resolution As Double
            Dim boundaryDataset As IGeoDataset
            Dim mathematicOp As ESRI.ArcGIS.SpatialAnalyst.IMathOp
            Dim maskOp As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
            Dim logicalOp As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp
            Dim bitWiseOp As ESRI.ArcGIS.SpatialAnalyst.IBitwiseOp
            Dim generalizeOp As ESRI.ArcGIS.SpatialAnalyst.IGeneralizeOp
            Dim distanceOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
            Dim basinCostSource As IGeoDataset
            Dim costDataset As IGeoDataset
            Dim rasters As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
            Dim band As ESRI.ArcGIS.DataSourcesRaster.IRasterBand
            Dim rastoutLink As IRasterDataset
            Dim rastoutDistance As IRasterDataset
            Dim outlinks3 As IGeometryCollection
            Dim pntCollection As ESRI.ArcGIS.Geometry.IPointCollection
            Dim lngNumOfCounts As Long
            Dim fcDesc As IFeatureClassDescriptor
            Dim flow As String
            Dim numCostGridPower As Double
            Dim shrinkZones As Object

            outputDataset = outputFeatureClass
            ws = outputDataset.Workspace

            ' The output class's workspace is the one opened for editing, and the class is offered
            ' for versioned registration before the session starts.
            m_utilsGen.Try2RegisterAsVersioned(outputDataset, True)

            ApConfig.Editor.StartEditing(ws)

            ApConfig.Editor.StartOperation()
            ' Set only after StartEditing and StartOperation both return, so a failure inside
            ' either does not trigger a stop on a session that never opened.
            editStarted = True

            'get the first record
            Dim pFCount As Long
            pFCount = 0

            ' The first drainage feature is read before the environment checks, so an empty cursor
            ' skips the loop and still reports success.
            drnFeature = sourceSelPts.NextFeature()

            'get the environment for the input raster dataset
            env = rasterHelp.SetNewDefaultEnvironment(rasterDs, msgReturn)
            ' The default environment is derived from the basin grid so every later raster
            ' operation shares its spatial reference and cell size.
            If msgReturn <> "" Then
                BasinLengthWk = 20003
                Exit Function
            End If

            ' The mean cell size drives the single-cell test, the half-cell constant in the cost
            ' grid, and the 1-cell shrink.
            resolution = rasterHelp.GetMeanCellSize(rasterDs, msgReturn)
            If msgReturn <> "" Then
                BasinLengthWk = 20003
                Exit Function
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing basin length"


            Dim dfMtrConv As Double
            ' The variable name says square, but the factor is linear: meters per map unit divided
            ' by meters per mile, so length in map units times it gives miles.
            dfMtrConv = GDBHelper.ReturnMetersPerLinearUnit(rasterDs, msgReturn)
            Dim squareMetertoMile As Double
            squareMetertoMile = dfMtrConv / ApConfigHydro.K_METERSINMILE
            ' This exit happens after editing has started, so the Finally block discards the
            ' session; the return value stays 0.
            If (msgReturn <> "") Then
                Exit Function
            End If


            ' Each pass handles one drainage polygon from the selection cursor; basins without
            ' both an inlet and an outlet are skipped but still have their mask cleared.
            Do Until drnFeature Is Nothing       'for each drainage area

                pFCount = pFCount + 1
                If Not (trackCancel.Continue()) Then
                    msgReturn = ""
                    Exit Function
                End If

                ' The drainage polygon's HYDROID is the key matched against DRAINID in the point
                ' layer and written to DRAINID in the output; a null value stops the whole run.
                Dim FIDdrainID As Object = drnFeature.Value(FieldOutDrainHydroID)
                If IsDBNull(FIDdrainID) Then
                    msgReturn = "HydroID is not assigned to the drainage feature!"
                    Exit Function
                End If

                'get the input point features: the inlet and the outlet of the drainage area
                filter = New QueryFilter
                ' For a HydroID of 12, the clause reads DRAINID = 12 AND SRCTYPE = followed by the
                ' Inlet code, with field names taken from the point layer.
                filter.WhereClause = FieldDrainageLinkIdName & " = " & FIDdrainID & " AND " & FieldTypeName & " = " & ApConfigHydro.SrcType.Inlet
                pointCursor = pointLayerFeatureClass.Search(filter, False)
                sinkDrain = pointCursor.NextFeature()
                ' Only the first matching point is kept, and the cursor is released at once; extra
                ' inlets for the same basin are ignored.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pointCursor)
                pointCursor = Nothing

                filter = New QueryFilter
                filter.WhereClause = FieldDrainageLinkIdName & " = " & FIDdrainID & " AND " & FieldTypeName & " = " & ApConfigHydro.SrcType.Outlet
                pointCursor = pointLayerFeatureClass.Search(filter, False)
                topoint = pointCursor.NextFeature()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pointCursor)
                pointCursor = Nothing

                'process the drainage area only if both the inlet and the outlet exist.

                If ((Not (sinkDrain Is Nothing)) And (Not (topoint Is Nothing))) Then

                    'get the actual cellsize by setting an environment
                    'Since the source and cost dataset has to have the same spatial reference and identical cellsize
                    'we set the same environment for both. Of course the analysis extent will be different but this
                    'does not affect the area and length measurements
                    env.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, drnFeature.Extent.Envelope, rasterDs)
                    'env is stored in a thread for the current application
                    env.SetAsNewDefaultEnvironment()

                    ' ShapeCopy gives a polygon separate from the feature, used for the raster
                    ' extraction below.
                    shP = drnFeature.ShapeCopy
                    'clean any existing polylines for the basin length output
                    filter = New QueryFilter
                    ' The delete step matches on the point layer's DRAINID field name, applied to
                    ' the output class.
                    filter.WhereClause = FieldDrainageLinkIdName & " = " & FIDdrainID & ""
                    apoutFeatureCursor = outputFeatureClass.Search(filter, False)
                    apoutfeature = apoutFeatureCursor.NextFeature()
                    ' Old lines for this basin are deleted inside the edit operation, so rerunning
                    ' the command replaces results instead of duplicating them.
                    Do While Not apoutfeature Is Nothing
                        apoutfeature.Delete()
                        'put this inside the loop just in case the user CTRL-Z the delete
                        apoutfeature = apoutFeatureCursor.NextFeature()
                    Loop
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(apoutFeatureCursor)
                    apoutFeatureCursor = Nothing

                    shA = drnFeature.ShapeCopy

                    ' A basin whose rounded area equals one rounded cell area counts as a single
                    ' cell: with a 30-unit cell, an area of 900.2 rounds to 900, equal to 30^2, so
                    ' no path is traced.
                    If Math.Round(shA.Area, 0) = Math.Round((resolution ^ 2), 0) Then
                        ' The single-cell case stores a feature with only DRAINID set, leaving the
                        ' shape and LENGTHMI unset.
                        apoutfeature = outputFeatureClass.CreateFeature
                        apoutfeature.Value(FieldOutDrainID) = FIDdrainID
                        apoutfeature.Store()
                    Else
                        'basin length part I
                        'extract raster i.e. the drainage area. You could get the drainage area
                        'as the sum of all cells with drainage id value=current drainage id
                        boundaryDataset = m_utilsGen.extractByPolygon(rasterDs, shP)
                        ' When the framework's debug level is above 0, each intermediate raster is
                        ' added to the map under a fixed name for inspection; processing is the
                        ' same either way.
                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(boundaryDataset, ESRI.ArcGIS.Geodatabase.IRaster), "geoDEMCut")
                        End If
                        'the raster geoDatasetBasinBoundary now contains the drainage area polygon as a raster
                        'now use it as the mask for the region where we will calculate the basins length
                        env.Mask = boundaryDataset
                        ' With the extracted basin as mask, every later grid result is NoData
                        ' outside this drainage area, so the cost path cannot leave it.
                        env.SetAsNewDefaultEnvironment()

                        mathematicOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
                        Dim rasMFactory2 As ESRI.ArcGIS.GeoAnalyst.IRasterMakerOp
                        rasMFactory2 = New ESRI.ArcGIS.GeoAnalyst.RasterMakerOp
                        logicalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
                        maskOp = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
                        Dim rasMFactory5 As ESRI.ArcGIS.GeoAnalyst.IRasterMakerOp
                        rasMFactory5 = New ESRI.ArcGIS.GeoAnalyst.RasterMakerOp
                        ' A constant raster of 1 that Con below restricts to cells where the
                        ' extracted grid is non-zero.
                        basinCostSource = rasMFactory5.MakeConstant(1, True)

                        basinCostSource = maskOp.Con(boundaryDataset, basinCostSource)
                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(basinCostSource, ESRI.ArcGIS.Geodatabase.IRaster), "geoZone")
                        End If

                        ' Zone value 1 is the only value in basinCostSource, so the shrink acts on
                        ' the whole basin.
                        shrinkZoneValues(0) = 1
                        shrinkZones = shrinkZoneValues
                        generalizeOp = New ESRI.ArcGIS.SpatialAnalyst.RasterGeneralizeOp
                        Dim geoGeneralizeShrink As IGeoDataset
                        ' Shrinks the basin zone by one cell; in the next step, cells that were 1
                        ' and are null after the shrink form the basin's edge.
                        geoGeneralizeShrink = generalizeOp.Shrink(basinCostSource, 1, shrinkZones)

                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(geoGeneralizeShrink, ESRI.ArcGIS.Geodatabase.IRaster), "geoShrink")
                        End If
                        Dim geoBoundary As IGeoDataset

                        bitWiseOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps

                        ' IsNull of the shrunk grid ANDed with the basin grid keeps cells inside
                        ' the basin that the shrink removed; Con then gives them value 1 and
                        ' leaves every other cell NoData.
                        geoBoundary = maskOp.Con(bitWiseOp.And(logicalOp.IsNull(geoGeneralizeShrink), basinCostSource), basinCostSource)
                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(geoBoundary, ESRI.ArcGIS.Geodatabase.IRaster), "Boundary")
                        End If

                        distanceOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp
                        Dim geoEucDistance As IGeoDataset
                        ' Distance from every masked cell to the nearest edge cell: 0 on the edge,
                        ' growing toward the middle of the basin.
                        geoEucDistance = distanceOp.EucDistance(geoBoundary)
                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(geoEucDistance, ESRI.ArcGIS.Geodatabase.IRaster), "eucDist")
                        End If

                        Dim rasterConst As IGeoDataset
                        ' A half-cell constant added to the distance keeps the divisor above zero
                        ' on edge cells.
                        rasterConst = rasMFactory5.MakeConstant(resolution / 2, True)
                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(rasterConst, ESRI.ArcGIS.Geodatabase.IRaster), "geoConst")
                        End If

                        Dim geoBasinCostSource_Div_EucDstConst As IGeoDataset
                        Dim water_flowDirection_inv_pow As IGeoDataset
                        Dim geoEucDstConstSorPlus As IGeoDataset
                        geoEucDstConstSorPlus = mathematicOp.Plus(geoEucDistance, rasterConst)
                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(geoEucDstConstSorPlus, ESRI.ArcGIS.Geodatabase.IRaster), "geoSum")
                        End If

                        ' Cost equals half a cell over (distance plus half a cell): with 30-unit
                        ' cells, an edge cell gets 15/15 = 1 and a cell 60 units inside gets 15/75
                        ' = 0.2, so travel is cheapest along the basin's interior.
                        geoBasinCostSource_Div_EucDstConst = mathematicOp.Divide(rasterConst, geoEucDstConstSorPlus)
                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(geoBasinCostSource_Div_EucDstConst, ESRI.ArcGIS.Geodatabase.IRaster), "geoInverse")
                        End If

                        filter = New QueryFilter
                        ' The cost-distance source is the basin's outlet point, found with the
                        ' same link-and-type clause used earlier.
                        filter.WhereClause = FieldDrainageLinkIdName & " = " & FIDdrainID & " AND " & FieldTypeName & " = " & ApConfigHydro.SrcType.Outlet

                        fcDesc = New FeatureClassDescriptor
                        ' The descriptor uses DRAINID as the source value field for
                        ' CostDistanceFull.
                        fcDesc.Create(pointLayerFeatureClass, filter, FieldDrainageLinkIdName)

                        'there is actually a weighing grid but it does not weigh much
                        flow = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "BasinLength", "CostGridPower")
                        ' CostGridPower is an optional configuration value; anything non-numeric
                        ' or missing gives power 1, which leaves the cost grid unchanged.
                        If IsNumeric(flow) Then
                            numCostGridPower = CDbl(flow)
                        Else
                            numCostGridPower = 1
                        End If

                        ' Raising the 0-to-1 cost to a higher power widens the gap between edge
                        ' and interior: 0.2 becomes 0.04 at power 2, pulling the path further
                        ' toward the middle.
                        water_flowDirection_inv_pow = mathematicOp.Power(geoBasinCostSource_Div_EucDstConst, numCostGridPower)
                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(water_flowDirection_inv_pow, ESRI.ArcGIS.Geodatabase.IRaster), "geoInvPow")
                        End If

                        ' Requests distance and back-link outputs but no allocation, so the result
                        ' holds exactly two bands used below.
                        costDataset = distanceOp.CostDistanceFull(fcDesc, water_flowDirection_inv_pow, True, True, False, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
                        rasters = costDataset
                        ' Band 0 is the accumulated cost distance and band 1 the back-link
                        ' direction; CostPathAsPolyline needs both in that order.
                        band = rasters.Item(0)
                        rastoutDistance = band.RasterDataset
                        band = rasters.Item(1)
                        rastoutLink = band.RasterDataset

                        If ApConfig.apProgMgr.iProgDebug > 0 Then
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(rastoutDistance.CreateDefaultRaster, ESRI.ArcGIS.Geodatabase.IRaster), "costDistRD")
                            Call m_utilsGen.AddRasterLayer(CType(m_app, AppRef), CType(rastoutLink.CreateDefaultRaster, ESRI.ArcGIS.Geodatabase.IRaster), "costLinkRD")
                        End If

                        ' The inlet point is wrapped in a multipoint because CostPathAsPolyline
                        ' takes a point collection as its destination input.
                        pntCollection = New ESRI.ArcGIS.Geometry.Multipoint
                        pntCollection.AddPoint(CType(sinkDrain.Shape, IPoint))
                        'I did not pass Type geometryCollection here because it produces an error when run on war map
                        outlinks3 = distanceOp.CostPathAsPolyline(pntCollection, rastoutDistance.CreateDefaultRaster, rastoutLink.CreateDefaultRaster)

                        ' A feature is created for every traced basin, even when no path comes
                        ' back, so each processed basin has one output row.
                        apoutfeature = outputFeatureClass.CreateFeature
                        apoutfeature.Value(FieldOutDrainID) = FIDdrainID

                        ' With no path geometry the row keeps only DRAINID; otherwise the shape is
                        ' stored first and its length is read back from the stored copy.
                        If (outlinks3.GeometryCount > 0) Then
                            apoutfeature.Shape = outlinks3.Geometry(0)
                            apoutfeature.Store()
                            shL = apoutfeature.ShapeCopy
                            ' Length in map units times the linear factor: 3000 units at 0.3048
                            ' meters per unit is 914.4 meters, divided by the meters-per-mile
                            ' constant.
                            apoutfeature.Value(FieldOutLengthMi) = shL.Length * squareMetertoMile
                        End If

                        apoutfeature.Store()


                    End If
                    lngNumOfCounts = lngNumOfCounts + 1

                    ' After every 5000 processed basins the edits are saved and a new session and
                    ' operation are opened, so earlier batches stay saved even if a later basin
                    ' fails.
                    If (lngNumOfCounts = 5000) Then
                        ApConfig.Editor.StopOperation("basinlength")
                        ApConfig.Editor.StopEditing(True)

                        ApConfig.Editor.StartEditing(ws)
                        ApConfig.Editor.StartOperation()
                        lngNumOfCounts = 0
                    End If
                    ' The progressor steps only for basins that had both an inlet and an outlet,
                    ' so skipped basins do not advance it.
                    If (sourceSelPtsCount > 1) Then
                        progressor.Step()
                        progressor.Message = "Computing basin length " & pFCount
                    End If
                End If
                'clean the mask
                env.Mask = Nothing
                ' The mask is cleared and reapplied for every drainage area, including skipped
                ' ones, so one basin's mask never clips the next basin's extraction.
                env.SetAsNewDefaultEnvironment()

                ' Advancing after the mask reset keeps the loop's exit test on the next feature
                ' from the same selection cursor.
                drnFeature = sourceSelPts.NextFeature()
            Loop

            ' Set before the save, so if the save throws, the Catch replaces this text with the
            ' exception text.
            msgReturn = "Basin Length computation successfully completed."
            ' A normal finish saves the last batch; the state then is no longer editing, so the
            ' Finally block does not discard it.
            If (ApConfig.Editor.EditState = esriEditState.esriStateEditing) Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            ' The saved selection set is passed back to ReAssignSelectionSet only when the user
            ' had a selection; after processing all features none is reapplied.
            If (isSelSetEmpty = False) Then
                m_apConfigHydro.ReAssignSelectionSet(m_map, drainAreas, sourceIDSelSet)
            End If

            progressor.Hide()

        Catch ex As Exception
            ' A thrown exception discards the unsaved edits of the current batch, while batches
            ' already saved at the 5000 mark stay.
            If editStarted AndAlso (ApConfig.Editor.EditState = esriEditState.esriStateEditing) Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' ToString carries the exception type and stack trace along with the message, and
            ' BasinLengthWp shows all of it.
            msgReturn = ex.ToString
            Exit Function
        Finally

            'reset the progressor
            If Not (progressor Is Nothing) Then
                ' Runs on every exit, including the early ones taken before the progressor was
                ' configured.
                progressor.Hide()
            End If

            ' An early exit leaves the session open; its unsaved edits are discarded here.
            If editStarted AndAlso (ApConfig.Editor.EditState = esriEditState.esriStateEditing) Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            ' Redraws the active view in every case, so saved or discarded edits are reflected in
            ' the map.
            Call m_activeview.Refresh()
            ' Releases the output cursor only if an exception left it open; the normal path
            ' releases it right after the deletes.
            If Not (apoutFeatureCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(apoutFeatureCursor)
                apoutFeatureCursor = Nothing
            End If
            If Not (sourceSelPts Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sourceSelPts)
                sourceSelPts = Nothing
            End If
            'remove the mask from the defaultEnv
            If Not (env Is Nothing) Then
                ' Clears the mask from the shared default environment before releasing it, so
                ' later Spatial Analyst work in the session is not limited to the last basin.
                env.Mask = Nothing
                env.SetAsNewDefaultEnvironment()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(env)
                env = Nothing
            End If


        End Try
    End Function


End Class

' Lowers a DEM along stream lines so that the slope each line carries in its FROMELEV and TOELEV
' values is cut into the surface. OnCreate sets up the command and its help topic. OnClick checks
' that the document is saved and checks out the Spatial Analyst license, then calls
' AgreeWithSlopeWp. That wrapper resolves the DEM, Stream, StrSlpDEM and EditPoints layers through
' the framework and passes them to AgreeWithSlopeWk. The worker samples each line in steps that
' are a fraction of the cell size, writes one averaged elevation point per crossed cell into
' EditPoints, turns those points into a raster, and merges it with the DEM by raster algebra into
' the output grid. The worker relies on OnClick having already set the map, active view and mouse
' cursor fields.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.APWR

''' <summary>
''' The three GUIDs below give this command its COM identity, under which ArcMap creates it;
''' changing any of them makes it a different COM class to the registry.
''' </summary>
<ComClass(AgreeSlopeBurn.ClassId, AgreeSlopeBurn.InterfaceId, AgreeSlopeBurn.EventsId)> _
Public Class AgreeSlopeBurn : Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "4DA23502-DA35-4B0B-B601-D6BD1D0340D9"
    Public Const InterfaceId As String = "897E7D38-0B10-4E06-8ED0-A7EDCA9F4F29"
    Public Const EventsId As String = "BE9260E5-E30A-4C98-92B4-99669D74FC20"
#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application; every later member
    ''' assumes it is not Nothing.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' Points at the focus map, assigned in OnClick and refreshed in the worker's Finally block, so
    ''' AgreeWithSlopeWk fails if it runs before OnClick.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnClick and reset repeatedly inside the worker during long steps; a direct call
    ''' to the worker without OnClick throws here and returns the exception text.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Loaded in OnCreate; its cell-index and same-cell tests decide where edit points are placed
    ''' in AgreeWithSlopeWk.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' Created with the instance; it saves the output grid permanently and adds the result and
    ''' debug layers to the map.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    ''' <summary>
    ''' Built once in OnCreate and passed to the framework layer dialog in AgreeWithSlopeWp.
    ''' </summary>
    Private m_helpTopic As String


    '''<summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    '''</summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register
        MxCommands.Register(regKey)

    End Sub

    '''<summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    '''</summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister
        MxCommands.Unregister(regKey)
    End Sub

    Public Sub New()

        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Any other kind of hook leaves every field unset, so a later click fails on m_app and
            ' is reported by OnClick's own Catch.
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)
                m_caption = "Burn Stream Slope"
                m_category = "ArcHydroNet"
                m_message = "Burn Stream Slope"
                m_toolTip = "Burn Stream Slope"
                m_name = "Burn Stream Slope"


                'read config file
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                m_helpID = 182
                ' Looks up an optional help topic under the BurnStreamSlope function settings,
                ' keyed by the framework's help-topic resource string, with an empty default.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "BurnStreamSlope", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' For example, an empty setting falls back to the caption and yields
                ' "::/ARCHYDRO_rtf/Burn_Stream_Slope".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The document and focus map are read again on each click, so the command works on
            ' whichever map is active now rather than the one present at creation.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            ' An unsaved document stops the command before the license check or any layer work.
            If ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False) = False Then Exit Sub

            'Check out the Spatial Analyst license.
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 makes the wrapper show the worker's result message; a nonzero value
            ' suppresses it.
            AgreeWithSlopeWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try

    End Sub

    '======================================================================================
    'Purpose: Routine to wrap the AgreeWithSlopeWk routine
    '
    ' Arguments:
    '   silent As Integer
    '    when 0 the result message is shown
    ' Returns: None
    Private Sub AgreeWithSlopeWp(ByVal silent As Integer)


        Dim pField As ApFramework9.ApField
        Dim pLayers As ApFramework9.ApLayers
        Dim apStreamLayer As ApFramework9.ApLayer
        Dim pDictionary As ApFramework9.dCollection
        Dim appEx As System.ApplicationException
        Dim msg As String

        Dim pError As ApFramework9.ApError
        Dim sMessage As String
        Try

            If (ApConfig.apProgMgr Is Nothing) Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim pWaterQualityPoint As ApFramework9.ApLayer
            ' The collection lists what the framework must resolve: two existing inputs whose
            ' fields must exist, then two outputs that are overwritten and whose fields must not
            ' exist yet.
            pLayers = New ApFramework9.ApLayers
            'First grab a reference to the DEM layer
            With pLayers
                ' The tag names given here ("DEM", "Stream", "StrSlpDEM", "EditPoints") are the
                ' keys the worker uses to fetch the resolved layers, so they must match there.
                pWaterQualityPoint = .Create("DEM", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "")
                .Add(pWaterQualityPoint, pWaterQualityPoint.TagName)
            End With
            'Then the stream layer
            With pLayers
                apStreamLayer = .Create("Stream", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "")
                .Add(apStreamLayer, apStreamLayer.TagName)
            End With
            With apStreamLayer.Fields
                ' HYDROID, FROMELEV and TOELEV are read from every stream line by the worker; a
                ' null FROMELEV or TOELEV ends the run with a message.
                pField = .Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
            End With
            With apStreamLayer.Fields
                pField = .Create("FROMELEV", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 2)
                .Add(pField, pField.TagName)
            End With
            With apStreamLayer.Fields
                pField = .Create("TOELEV", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, , , , 2)
                .Add(pField, pField.TagName)
            End With

            With pLayers
                pWaterQualityPoint = .Create("StrSlpDEM", False, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "")
                .Add(pWaterQualityPoint, pWaterQualityPoint.TagName)
            End With
            'Then the edit points layer
            With pLayers
                apStreamLayer = .Create("EditPoints", False, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "")
                .Add(apStreamLayer, apStreamLayer.TagName)
            End With
            With apStreamLayer.Fields
                ' These four fields are written for every edit point; CELL_IJ holds the two DEM
                ' cell indices joined by an underscore, in a text field of 100 characters.
                pField = .Create("ELEVOLD", ApFramework9.ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeDouble, , , , 2)
                .Add(pField, pField.TagName)
            End With
            With apStreamLayer.Fields
                pField = .Create("ELEVNEW", ApFramework9.ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeDouble, , , , 2)
                .Add(pField, pField.TagName)
            End With
            With apStreamLayer.Fields
                pField = .Create("FEATUREID", ApFramework9.ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
            End With
            With apStreamLayer.Fields
                pField = .Create("CELL_IJ", ApFramework9.ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeString, , , 100)
                .Add(pField, pField.TagName)
            End With


            Dim pTitle As String = m_caption 'Get from Config
            ' Settings for the framework layer dialog are stored under resource-string keys:
            ' title, help file path, help topic, a verify flag of 1, the map name and the config
            ' node.
            pDictionary = New ApFramework9.dCollectionClass
            pDictionary.Add(pTitle, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            pDictionary.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            pDictionary.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            pDictionary.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            pDictionary.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            pDictionary.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))

            ' The framework returns a dictionary whose element 0 holds the resolved layers and
            ' element 1 an error object; a Nothing result means the inputs could not be handled at
            ' all.
            pDictionary = ApConfig.apProgMgr.GetApLayersByCollection(pLayers, pDictionary)
            If pDictionary Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                appEx = New System.ApplicationException(msg)
                Throw appEx
            End If
            pLayers = (CType(pDictionary.GetValue(0), ApFramework9.ApLayers))
            If pLayers Is Nothing Then
                pError = CType(pDictionary.GetValue(1), ApFramework9.ApError)
                If pError IsNot Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel returns quietly; any other error is prefixed to the message
                    ' and thrown, ending in the Catch below as a message box.
                    If pError.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        msg = pError.toString & " " & msg
                        appEx = New System.ApplicationException(msg)
                        Throw appEx
                    Else
                        Return
                    End If
                End If
            Else
                ' A resolved but empty collection is treated as a failure, because the worker
                ' looks up all four tags and needs each one.
                If pLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    appEx = New System.ApplicationException(msg)
                    Throw appEx
                End If

                ' The worker returns the text to show; on cancel it returns an empty string, so no
                ' box appears.
                sMessage = AgreeWithSlopeWk(pLayers, m_caption)
                If sMessage <> "" AndAlso silent = 0 Then MsgBox(sMessage, MsgBoxStyle.Information, m_caption)

            End If
        Catch ex As Exception
            ' Every failure in the wrapper, including the exceptions thrown above, ends here as an
            ' information box titled with the routine name.
            MsgBox(ex.Message, MsgBoxStyle.Information, "AgreeWithSlopeWp")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns text for the caller to show: a success message, a null-elevation notice, the full
    ''' exception text, or an empty string on cancel. The EditPoints features and the output raster
    ''' are written as side effects. Every exit, including the early ones, passes through the
    ''' Finally block at the end.
    ''' </summary>
    Public Function AgreeWithSlopeWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String

        'INPUT PARAMETERS
        'stream, stream lines with the from and to elevations assigned
        'dem, input digital elevation model corresponding to stream lines (raster)
        'strmSlpDEM, output raster with the stream slopes burned in
        'output EditPoints, points sampled along the stream lines

        'OUTPUT
        'a new elevation surface
        Dim pEditPointsFC As IFeatureClass

        Dim pDEMraster As ApFramework9.ApLayer
        Dim pDEMRasterLayer As IRasterLayer
        Dim pDEMdataset As IGeoDataset
        Dim m_rasterIdentify As IIdentify
        Dim pIdentifyObjs As IArray
        Dim pIdentifyobj As IRasterIdentifyObj
        Dim rasterraproperties As IRasterProps
        Dim pStreamLayer, pEditPtLayer As ApFramework9.ApLayer
        Dim pStreamFeatureLayer As IFeatureLayer
        Dim pEditPtFeatureLayer As IFeatureLayer
        Dim pStreamFC As IFeatureClass
        Dim pApHydroUtils As ApHydro.GDBHelper = New ApHydro.GDBHelper
        Dim CellSize As Double

        Dim pFromElevIndex, pToElevIndex, pHydroidIndex, pElevOldIndex, pElevNewIndex, pFeatureId, pCellij As Long
        Dim pFeatureRowBuffer As IFeatureBuffer
        Dim pStrmFeatureCursor As IFeatureCursor
        Dim pEditPtFeatureCursor As IFeatureCursor
        Dim pActStrmSlpDEMraster As ApFramework9.ApLayer
        Dim pFeatureCount, pInsertCount, pLineCount As Long
        Dim pNewElev As Double
        Dim pPointKey As String
        Dim pCelli1, pCellj1 As Long
        Dim pDistance, pDistancenew As Double
        Dim pTempVal As String
        Dim pLength As Double
        Dim pStepSize As String
        Dim pOutPoint As IPoint
        Dim ptempFromPoint As IPoint
        Dim pCell_IJ As String
        Dim pFromPoint As IPoint
        Dim pToPoint As IPoint
        Dim pStrmline As ICurve
        Dim pSubcurve, pNewSubCurve As ICurve
        Dim pAccNewElev, pPointNum As Double
        Dim pFromElevVal, pToElevVal, pHydroIdVal As Object
        Dim pSameCell, pContinue As Boolean
        Dim pMessage As String

        Dim pStreamFeatureCursor As IFeatureCursor
        Dim pStreamFeature As IFeature
        Dim pStartElev As String

        Dim pActualSlope As Object
        Dim pProgstatusbar As IStatusBar
        Dim pStepProgressor As IStepProgressor
        Dim SNOKedeductDictionary As Dictionary(Of String, String)
        Dim SelectedElevLines As Dictionary(Of String, String)
        Dim pActStrmSlpRstrEnvironment As IRasterAnalysisEnvironment
        Dim environmentName As String
        Try
            'get active layers
            pDEMraster = apLayers.GetApLayerByTagName("DEM")
            pDEMRasterLayer = CType(pDEMraster.pLayer, IRasterLayer)
            pDEMdataset = pDEMRasterLayer.Raster

            pActStrmSlpDEMraster = apLayers.GetApLayerByTagName("StrSlpDEM")
            pStreamLayer = apLayers.GetApLayerByTagName("Stream")
            pStreamFeatureLayer = CType(pStreamLayer.pLayer, IFeatureLayer)
            pStreamFC = pStreamFeatureLayer.FeatureClass
            ' Field indexes are refreshed against the actual feature class before lookup, so the
            ' numbers below match this table's real field order.
            pStreamLayer.Fields.UpdateFieldsIndex(pStreamFC)
            pFromElevIndex = pStreamLayer.Fields.GetApFieldByTagName("FROMELEV").index
            pToElevIndex = pStreamLayer.Fields.GetApFieldByTagName("TOELEV").index
            pHydroidIndex = pStreamLayer.Fields.GetApFieldByTagName("HYDROID").index

            pEditPtLayer = apLayers.GetApLayerByTagName("EditPoints")
            pEditPtFeatureLayer = CType(pEditPtLayer.pLayer, IFeatureLayer)
            pEditPointsFC = pEditPtFeatureLayer.FeatureClass
            pEditPtLayer.Fields.UpdateFieldsIndex(pEditPointsFC)
            pElevOldIndex = pEditPtLayer.Fields.GetApFieldByTagName("ELEVOLD").index
            pElevNewIndex = pEditPtLayer.Fields.GetApFieldByTagName("ELEVNEW").index
            pFeatureId = pEditPtLayer.Fields.GetApFieldByTagName("FEATUREID").index
            pCellij = pEditPtLayer.Fields.GetApFieldByTagName("CELL_IJ").index
            Dim m_trackcancel As ITrackCancel
            m_trackcancel = New CancelTracker

            Dim pGPUtilities2 As IGPUtilities2
            Dim pEPExtent As IEnvelope
            Dim pEPYMax, pEPXMin, pEPYMin, pEPXMax As Double
            m_mousecursor.SetCursor(2)
            pProgstatusbar = m_app.StatusBar
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Burn stream slopes..."

            ' XMin and YMax of the DEM extent serve as the grid origin for every cell-index and
            ' same-cell test below, so sampling follows the DEM's own cell grid.
            pEPExtent = pDEMdataset.Extent
            pEPExtent.QueryCoords(pEPXMin, pEPYMin, pEPXMax, pEPYMax)
            rasterraproperties = CType(pDEMdataset, IRasterProps)
            ' Only the X cell size is read; the cell tests, the step size and the point-to-raster
            ' conversion all use this single value in both directions.
            CellSize = rasterraproperties.MeanCellSize.X
            m_rasterIdentify = CType(pDEMRasterLayer, IIdentify)

            'step size along the stream lines, as a fraction of the cell size
            pStepSize = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "BurnStreamSlope", "StepSize", "")
            ' A missing or non-numeric setting falls back to 0.75. pStepSize is a String, so after
            ' the multiplication below it holds the distance as text, which each use converts back
            ' with CDbl. With a 30-unit cell this gives a step of 22.5.
            pStepSize = IIf(pStepSize = "", 0.75, pStepSize)
            pStepSize = IIf(IsNumeric(pStepSize), pStepSize, 0.75)
            pStepSize = CDbl(pStepSize) * CellSize

            pStartElev = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "AssignStreamSlope", "StartElevation", "")
            ' The start elevation comes from the AssignStreamSlope settings and defaults to 10000;
            ' the raster stage uses it as the reference level that maps onto the DEM minimum.
            pStartElev = IIf(pStartElev = "", 10000, pStartElev)
            pStartElev = IIf(IsNumeric(pStartElev), pStartElev, 10000)
            m_mousecursor.SetCursor(2)

            ' Keys are start-point coordinates formatted to two decimals, X text followed directly
            ' by Y text; a start location already in the dictionary gets no second edit point.
            SNOKedeductDictionary = New Dictionary(Of String, String)
            SelectedElevLines = New Dictionary(Of String, String)

            'step through the streamlayer, creating edit points
            pLineCount = pStreamFC.FeatureCount(Nothing)
            pStreamFeatureCursor = pStreamFC.Search(Nothing, False)
            pStreamFeature = pStreamFeatureCursor.NextFeature
            pStepProgressor = pProgstatusbar.ProgressBar
            pStepProgressor.Show()
            ' The progress bar range is set only when there is more than one line, and the
            ' per-line Step calls below use the same guard.
            If pLineCount > 1 Then
                pStepProgressor.MaxRange = CInt(pLineCount)
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Creating Edit Point features..."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If

            pGPUtilities2 = New GPUtilities
            ' A buffered insert cursor is used with one reused feature buffer. Each point
            ' overwrites the buffer's values, which is why ELEVOLD is reset to null before every
            ' insert so a previous point's value cannot carry over.
            pEditPtFeatureCursor = pEditPointsFC.Insert(True)
            pFeatureRowBuffer = pEditPointsFC.CreateFeatureBuffer
            ' The edit session opened here is closed on every exit path; the cancel and null-value
            ' exits below each call CleanupEditSession before returning.
            pGPUtilities2.SetupEditSession(pEditPointsFC)

            Do While pStreamFeature IsNot Nothing
                ' A cancel returns an empty string, so the wrapper shows nothing; the Finally
                ' block still releases objects and restores the raster environment.
                If Not m_trackcancel.Continue Then
                    pGPUtilities2.CleanupEditSession(True)
                    AgreeWithSlopeWk = ""
                    Exit Function
                End If
                pFeatureCount = pFeatureCount + 1
                ' ShapeCopy gives this loop its own geometry, which is released together with its
                ' end points at the end of each iteration.
                pStrmline = CType(pStreamFeature.ShapeCopy, ICurve)
                pLength = pStrmline.Length
                pFromPoint = pStrmline.FromPoint
                pFromElevVal = pStreamFeature.Value(pFromElevIndex)
                pToPoint = pStrmline.ToPoint
                pToElevVal = pStreamFeature.Value(pToElevIndex)
                pHydroIdVal = pStreamFeature.Value(pHydroidIndex)
                ' A null FROMELEV or TOELEV stops the whole run with a message naming the field;
                ' points already inserted for earlier lines stay, but no raster is built.
                If IsDBNull(pFromElevVal) Then
                    pMessage = "Null value found for From Elevation field. Run Assign Stream Slope first and try again! "
                    pGPUtilities2.CleanupEditSession(True)
                    AgreeWithSlopeWk = pMessage
                    Exit Function
                End If
                If IsDBNull(pToElevVal) Then
                    pMessage = "Null value found for To Elevation field. Run Assign Stream Slope first and try again! "
                    pGPUtilities2.CleanupEditSession(True)
                    AgreeWithSlopeWk = pMessage
                    Exit Function
                End If

                'edit point at the start of the line, once per location
                pPointKey = Format(pFromPoint.X, "0.00") & Format(pFromPoint.Y, "0.00")
                If Not SNOKedeductDictionary.ContainsKey(pPointKey) Then
                    ' The coordinates are copied into a new point because pFromPoint itself is
                    ' released at the end of the line's iteration.
                    ptempFromPoint = New Point
                    ptempFromPoint.PutCoords(pFromPoint.X, pFromPoint.Y)
                    pFeatureRowBuffer.Shape = ptempFromPoint
                    pFeatureRowBuffer.Value(pElevOldIndex) = DBNull.Value
                    pFeatureRowBuffer.Value(pFeatureId) = CInt(pHydroIdVal)
                    ' The original DEM value comes from the identify MapTip text of the first
                    ' result; NoData or any non-numeric text leaves ELEVOLD null.
                    pIdentifyObjs = m_rasterIdentify.Identify(pFromPoint)
                    If pIdentifyObjs IsNot Nothing Then
                        pIdentifyobj = CType(pIdentifyObjs.Element(0), IRasterIdentifyObj)
                        pTempVal = pIdentifyobj.MapTip
                        If IsNumeric(pTempVal) Then
                            pFeatureRowBuffer.Value(pElevOldIndex) = CDbl(pTempVal)
                        End If
                    End If
                    ' The cell indices are computed from the DEM origin and cell size; the message
                    ' this call returns is not checked.
                    pMessage = m_apConfigHydro.ReturnIJofPixelBlock(pEPXMin, pEPYMax, pFromPoint, CellSize, pCelli1, pCellj1)
                    pCell_IJ = CStr(pCelli1) & "_" & CStr(pCellj1)
                    pFeatureRowBuffer.Value(pCellij) = pCell_IJ
                    ' The start point carries FROMELEV exactly, without averaging, so each line's
                    ' burned profile begins at its assigned start elevation.
                    pFeatureRowBuffer.Value(pElevNewIndex) = pFromElevVal
                    pEditPtFeatureCursor.InsertFeature(pFeatureRowBuffer)
                    pInsertCount = pInsertCount + 1
                    SNOKedeductDictionary.Add(pPointKey, pPointKey)
                End If

                'walk along the line, one edit point per cell
                pActualSlope = (pToElevVal - pFromElevVal) / pLength
                ' The first sample sits half a step along the line (11.25 for a 22.5 step), and
                ' later samples follow one whole step apart.
                pDistance = CDbl(pStepSize) / 2
                pStrmline.GetSubcurve(0, pDistance, False, pSubcurve)
                pAccNewElev = 0
                pPointNum = 0
                ' Sampling stops before the line's length is reached, so no sample ever lies at or
                ' beyond the end point.
                Do While pDistance < pLength
                    pAccNewElev = 0
                    pPointNum = 0
                    ' A sample in the start point's cell or the end point's cell is skipped; the
                    ' start cell already has the FROMELEV point, and the end point's cell gets no
                    ' interior point from this line.
                    pSameCell = m_apConfigHydro.CheckSameCell(pEPXMin, pEPYMax, pFromPoint, pSubcurve.ToPoint, CellSize)
                    If Not pSameCell Then
                        pSameCell = m_apConfigHydro.CheckSameCell(pEPXMin, pEPYMax, pToPoint, pSubcurve.ToPoint, CellSize)
                    End If
                    If Not pSameCell Then
                        'average the interpolated elevations that fall in this cell
                        pDistancenew = pDistance
                        pContinue = True
                        Do While pContinue
                            pDistancenew = pDistancenew + CDbl(pStepSize)
                            pStrmline.GetSubcurve(0, pDistancenew, False, pNewSubCurve)
                            pContinue = m_apConfigHydro.CheckSameCell(pEPXMin, pEPYMax, pNewSubCurve.ToPoint, pSubcurve.ToPoint, CellSize)
                            If pContinue Then
                                pDistance = pDistance + CDbl(pStepSize)
                            End If
                            ' pDistancenew minus one step is the sample just before the one
                            ' tested, so the first pass adds the current sample and the final pass
                            ' adds the last sample inside the cell.
                            pAccNewElev = pAccNewElev + (pActualSlope * (pDistancenew - CDbl(pStepSize)) + pFromElevVal)
                            pPointNum = pPointNum + 1
                            If pNewSubCurve IsNot Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNewSubCurve)
                                pNewSubCurve = Nothing
                            End If
                        Loop
                        ' The inner loop always runs at least once, so pPointNum is at least 1
                        ' here and the division is defined.
                        pNewElev = pAccNewElev / pPointNum
                        pMessage = m_apConfigHydro.ReturnIJofPixelBlock(pEPXMin, pEPYMax, pSubcurve.ToPoint, CellSize, pCelli1, pCellj1)
                        pCell_IJ = CStr(pCelli1) & "_" & CStr(pCellj1)
                        pOutPoint = New Point
                        ' The point is placed at the first sample that entered the cell, not at
                        ' the cell centre, but it carries the cell's averaged elevation.
                        pOutPoint.PutCoords(pSubcurve.ToPoint.X, pSubcurve.ToPoint.Y)
                        pPointKey = Format(pOutPoint.X, "0.00") & Format(pOutPoint.Y, "0.00")
                        ' Only start-point keys are ever added to the dictionary, so this check
                        ' skips an interior sample only when it lands on a start location already
                        ' recorded.
                        If Not SNOKedeductDictionary.ContainsKey(pPointKey) Then
                            pFeatureRowBuffer.Shape = pOutPoint
                            pFeatureRowBuffer.Value(pElevOldIndex) = DBNull.Value
                            pIdentifyObjs = m_rasterIdentify.Identify(pSubcurve.ToPoint)
                            If pIdentifyObjs IsNot Nothing Then
                                pIdentifyobj = CType(pIdentifyObjs.Element(0), IRasterIdentifyObj)
                                pTempVal = pIdentifyobj.MapTip
                                If IsNumeric(pTempVal) Then
                                    pFeatureRowBuffer.Value(pElevOldIndex) = CDbl(pTempVal)
                                End If
                            End If
                            pFeatureRowBuffer.Value(pElevNewIndex) = pNewElev
                            pFeatureRowBuffer.Value(pFeatureId) = CInt(pHydroIdVal)
                            pFeatureRowBuffer.Value(pCellij) = pCell_IJ
                            pEditPtFeatureCursor.InsertFeature(pFeatureRowBuffer)
                            pInsertCount = pInsertCount + 1
                        End If
                        pPointNum = 0
                        pAccNewElev = 0
                    End If
                    ' Advancing by one step from where the inner loop stopped puts the next sample
                    ' in the next cell; the released subcurve is then rebuilt to the new distance.
                    pDistance = pDistance + CDbl(pStepSize)
                    If pSubcurve IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSubcurve)
                        pSubcurve = Nothing
                    End If
                    If ptempFromPoint IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(ptempFromPoint)
                        ptempFromPoint = Nothing
                    End If
                    If pOutPoint IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pOutPoint)
                        pOutPoint = Nothing
                    End If
                    pStrmline.GetSubcurve(0, pDistance, False, pSubcurve)
                Loop

                ' The counter also rises once per line. After 10000 counts, pending inserts are
                ' flushed and the edit session is closed and reopened, with a garbage-collection
                ' and finalizer pass in between, before the count restarts at zero.
                pInsertCount = pInsertCount + 1
                If pInsertCount >= 10000 Then
                    pEditPtFeatureCursor.Flush()
                    pGPUtilities2.CleanupEditSession(False)
                    System.Windows.Forms.Application.DoEvents()
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    pGPUtilities2.SetupEditSession(pEditPointsFC)
                    pInsertCount = 0
                End If
                If pFromPoint IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFromPoint)
                    pFromPoint = Nothing
                End If
                If pToPoint IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pToPoint)
                    pToPoint = Nothing
                End If
                If pStrmline IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pStrmline)
                    pStrmline = Nothing
                End If
                If pSubcurve IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pSubcurve)
                    pSubcurve = Nothing
                End If
                ' Advances the bar once per stream line and shows the running line number against
                ' the total.
                If pLineCount > 1 Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Creating Edit Point features for line " & pFeatureCount & " of " & pLineCount & "..."
                End If
                If pStreamFeature IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pStreamFeature)
                    pStreamFeature = Nothing
                End If
                ' The next feature is fetched only after the current one is released, and the loop
                ' ends when the cursor returns Nothing.
                pStreamFeature = pStreamFeatureCursor.NextFeature
            Loop

            If pStepProgressor IsNot Nothing Then pStepProgressor.Hide()
            ' The final flush and edit-session cleanup run before rasterizing, so every buffered
            ' point is in the feature class that PointToRaster opens by path.
            pEditPtFeatureCursor.Flush()
            pGPUtilities2.CleanupEditSession(False)
            If pEditPtFeatureCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pEditPtFeatureCursor)
                pEditPtFeatureCursor = Nothing
            End If
            If pStreamFeatureCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStreamFeatureCursor)
                pStreamFeatureCursor = Nothing
            End If

            Dim pEditPointsRaster As IGeoDataset
            Dim pEditGeoProcessor As IGeoProcessor
            Dim pArrayEditPt As IVariantArray
            Dim pEditPointTifName As String
            Dim pRasterPath As String
            Dim pRasterHelper As ApHydro.RasterHelper
            Dim pFillRaster As IRaster
            Dim pZAdjustedDEMDataset As IGeoDataset
            Dim pZAdjustedFilledDEMDataset As IGeoDataset
            Dim pRaisedDataset As IGeoDataset
            Dim pEditPointRasterDataset As IRasterDataset
            Dim pLogicalOp As ILogicalOp
            Dim pMathOp As IMathOp
            Dim pRasterLayer As IRasterLayer
            Dim pConditionalOp As IConditionalOp
            Dim pDropGrid, pMinusOneGrid, pConstantGrid As IGeoDataset
            Dim pIsNullEditGrid, pIsNullDEMGrid As IGeoDataset
            Dim pStrmSlopeRasterDataset As IRasterDataset
            Dim pRasterStatistics As IRasterStatistics
            Dim pScaleBy As Double
            Dim pGeoDataset As IGeoDataset
            Dim pRasterMakerOp As IRasterMakerOp

            'Sets a new Env with the new extents
            pRasterHelper = New ApHydro.RasterHelper
            ' A new default raster analysis environment is built from the DEM and its extent is
            ' set to the DEM's, so the raster operators below yield grids covering the DEM. It is
            ' restored in Finally, and environmentName is reused for the statistics calls.
            pActStrmSlpRstrEnvironment = ApHydro.RasterHelper.SetNewDefaultEnvironment(pDEMdataset, environmentName)
            pActStrmSlpRstrEnvironment.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pDEMdataset.Extent, pDEMdataset)

            'create the edit point raster from the feature layer
            m_app.StatusBar.Message(0) = "Creating edit point raster from edit point feature class"

            pEditGeoProcessor = New GeoProcessor
            Dim pTempDirectoryToBeCreated As String

            pTempDirectoryToBeCreated = System.IO.Path.GetTempPath

            ' A unique name in the system temp folder keeps repeated runs from colliding with an
            ' earlier intermediate raster.
            pEditPointTifName = ApConfig.apProgMgr.pUtils.GetUniqueName("EditPt", pTempDirectoryToBeCreated)
            pArrayEditPt = New VarArray
            ' The arguments are the input feature class path, the value field ELEVNEW, the output
            ' path, MINIMUM so that the lowest ELEVNEW wins where several points share a cell, no
            ' priority field, and the DEM cell size.
            pArrayEditPt.Add(pEditPtLayer.TargetLocation & "\" & pEditPtLayer.Name)
            pArrayEditPt.Add("ELEVNEW")
            pArrayEditPt.Add(pTempDirectoryToBeCreated & "\" & pEditPointTifName)
            pArrayEditPt.Add("MINIMUM")
            pArrayEditPt.Add("NONE")
            pArrayEditPt.Add(CellSize)

            Dim pAdd As Boolean
            ' Adding outputs to the map is turned off only for this call; the Finally block
            ' restores the previous setting even if Execute throws.
            pAdd = pEditGeoProcessor.AddOutputsToMap
            pEditGeoProcessor.AddOutputsToMap = False
            Try
                pEditGeoProcessor.Execute("PointToRaster_conversion", pArrayEditPt, m_trackcancel)
            Finally
                pEditGeoProcessor.AddOutputsToMap = pAdd
            End Try
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            ' The temporary raster is reopened by name from the temp folder, because the
            ' geoprocessor call returns no dataset object.
            pEditPointRasterDataset = ApConfig.apProgMgr.pUtils.OpenRasterDataset(pEditPointTifName, pTempDirectoryToBeCreated, Nothing)
            pEditPointsRaster = CType(pEditPointRasterDataset, IGeoDataset)

            m_app.StatusBar.Message(0) = "Find minimum value in input dem..."
            'find the min value in the dem
            pRasterMakerOp = New RasterMakerOp

            pRasterStatistics = ApHydro.RasterHelper.GetRasterStatistics(CType(pDEMdataset, IRaster), environmentName)
            ' The DEM minimum is the base level that the burned stream cells are hung from.
            pScaleBy = pRasterStatistics.Minimum

            m_app.StatusBar.Message(0) = "Creating constant startelevation raster..."
            ' Both constants are rasters, so the subtractions below run cell by cell over the
            ' environment extent.
            pGeoDataset = pRasterMakerOp.MakeConstant(CDbl(pStartElev), True)
            m_app.StatusBar.Message(0) = "Creating constant minimum elevation raster..."
            pConstantGrid = pRasterMakerOp.MakeConstant(pScaleBy, True)

            pMathOp = New RasterMathOps
            m_app.StatusBar.Message(0) = "Creating dropraster by subtracting editpointraster from startelevation raster..."
            ' Drop is the start elevation minus each cell's ELEVNEW; cells with no edit point are
            ' NoData in the point raster and stay NoData here.
            pDropGrid = pMathOp.Minus(pGeoDataset, pEditPointsRaster)

            'compute drops
            m_app.StatusBar.Message(0) = "Subtracting drop raster from minimum elevation raster..."
            ' The burned value is the DEM minimum minus the drop, which shifts the edit elevations
            ' so the start elevation lands on the DEM minimum: start 10000, minimum 50 and ELEVNEW
            ' 9990 give 50 - 10 = 40.
            pMinusOneGrid = pMathOp.Minus(pConstantGrid, pDropGrid)


            pLogicalOp = New RasterMathOps
            pConditionalOp = New RasterConditionalOp
            m_app.StatusBar.Message(0) = "Burning in slopes..."
            pIsNullEditGrid = pLogicalOp.IsNull(pEditPointsRaster)
            ' Cells without an edit point keep the original DEM value; cells with one take the
            ' burned value.
            pZAdjustedDEMDataset = pConditionalOp.Con(pIsNullEditGrid, pDEMdataset, pMinusOneGrid)
            'check the min value of this raster
            pRasterStatistics = ApHydro.RasterHelper.GetRasterStatistics(CType(pZAdjustedDEMDataset, IRaster), environmentName)
            pScaleBy = pRasterStatistics.Minimum

            ' If burning leaves any cell below zero, the whole grid is lifted: a minimum of -23.4
            ' gives Int = -24 and a lift of |-24 - 10| = 34, so the new minimum becomes 10.6.
            If pScaleBy < 0 Then
                pScaleBy = Math.Abs(Int(pScaleBy) - 10)
                m_app.StatusBar.Message(0) = "Raising dem by " & pScaleBy & "..."
                pRaisedDataset = pMathOp.Plus(pZAdjustedDEMDataset, pRasterMakerOp.MakeConstant(pScaleBy, False))
            Else
                pRaisedDataset = pZAdjustedDEMDataset
            End If

            pIsNullDEMGrid = pLogicalOp.IsNull(pDEMdataset)
            ' Where the DEM is NoData the DEM value is taken, so the output keeps the DEM's NoData
            ' cells; everywhere else it takes the possibly raised surface.
            pZAdjustedFilledDEMDataset = pConditionalOp.Con(pIsNullDEMGrid, pDEMdataset, pRaisedDataset)

            m_app.StatusBar.Message(0) = "Make output raster permanent..."
            ' The output location is TargetLocation followed directly by TargetDatasets, and the
            ' grid is saved under the StrSlpDEM layer's name.
            pRasterPath = pActStrmSlpDEMraster.TargetLocation & pActStrmSlpDEMraster.TargetDatasets
            pFillRaster = CType(pZAdjustedFilledDEMDataset, IRaster)

            ' A layer is added, hidden, only when the save returns a dataset; otherwise the run
            ' still reports success.
            pStrmSlopeRasterDataset = m_utilsGen.MakePermanentGrid(pFillRaster, pRasterPath, pActStrmSlpDEMraster.Name, Nothing, "", Nothing, Nothing)
            If (pStrmSlopeRasterDataset IsNot Nothing) Then
                pRasterLayer = New RasterLayer
                pRasterLayer.CreateFromDataset(pStrmSlopeRasterDataset)
                pRasterLayer.Visible = False
                pRasterLayer.Name = pActStrmSlpDEMraster.Name
                m_utilsGen.AddLayer(m_app, pRasterLayer)
            End If

            ' In debug mode every intermediate grid, from the drop raster to the final masked
            ' surface, is added to the map for inspection.
            If (ApConfig.apProgMgr.iProgDebug > 0) Then
                Call m_utilsGen.AddRasterLayer(m_app, pDropGrid, "dropGeo", True, True)
                Call m_utilsGen.AddRasterLayer(m_app, pMinusOneGrid, "dropGeoFinal", True, True)
                Call m_utilsGen.AddRasterLayer(m_app, pZAdjustedDEMDataset, "agreeGeo", True, True)
                Call m_utilsGen.AddRasterLayer(m_app, pRaisedDataset, "geoRaise", True, True)
                Call m_utilsGen.AddRasterLayer(m_app, pZAdjustedFilledDEMDataset, "geoRaiseFinal", True, True)
            End If
            pMessage = "Burn stream slope operation successfully completed."
            AgreeWithSlopeWk = pMessage

        Catch ex As Exception

            ' The full exception text, including the stack trace, is returned rather than thrown,
            ' so the wrapper shows it as the result message.
            AgreeWithSlopeWk = ex.ToString

        Finally

            ' Runs after every exit, including the cancel and null-elevation returns, hiding the
            ' progress bar and redrawing the map.
            If (pStepProgressor IsNot Nothing) Then pStepProgressor.Hide()
            m_activeview.Refresh()

            If (pStrmFeatureCursor IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStrmFeatureCursor)
                pStrmFeatureCursor = Nothing
            End If
            If (pEditPtFeatureCursor IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pEditPtFeatureCursor)
                pEditPtFeatureCursor = Nothing
            End If
            If (pStreamFeatureCursor IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStreamFeatureCursor)
                pStreamFeatureCursor = Nothing
            End If
            If Not SelectedElevLines Is Nothing Then
                SelectedElevLines.Clear()
                SelectedElevLines = Nothing
            End If
            If Not SNOKedeductDictionary Is Nothing Then
                SNOKedeductDictionary.Clear()
                SNOKedeductDictionary = Nothing
            End If
            If (pEditPointsFC IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pEditPointsFC)
                pEditPointsFC = Nothing
            End If
            If (pStreamFC IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStreamFC)
                pStreamFC = Nothing
            End If
            If (pDEMdataset IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDEMdataset)
                pDEMdataset = Nothing
            End If

            ' Restoring the previous default environment undoes the DEM-based extent set earlier,
            ' so later raster operations in the session are not bound to this DEM.
            If (pActStrmSlpRstrEnvironment IsNot Nothing) Then
                pActStrmSlpRstrEnvironment.RestoreToPreviousDefaultEnvironment()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pActStrmSlpRstrEnvironment)
                pActStrmSlpRstrEnvironment = Nothing
            End If

        End Try

    End Function


End Class

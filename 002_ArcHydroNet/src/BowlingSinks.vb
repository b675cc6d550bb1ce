' Adds an ArcMap command that rebuilds a flow direction grid so that marked sink polygons drain
' into bowl-shaped depressions instead of being filled. OnClick checks that the document is saved
' and that Spatial Analyst is licensed. BowlingSinksWp then declares the input and output themes
' and lets the framework dialog resolve them. BowlingSinksWk writes a snapped sink point per
' polygon inside an edit session and merges a bowl flow direction over the expanded sink cells
' with the ordinary DEM flow direction. It clips the result to exterior walls and saves flow
' direction, sink link and sink watershed grids. SnapToCellCenter moves each point onto a DEM cell
' center.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ApUniqueIDMgr
Imports ApFramework9
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Runtime.InteropServices
Imports ApUniqueIDMgrExt
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Diagnostics

<ComClass(BowlingSinks.ClassId, BowlingSinks.InterfaceId, BowlingSinks.EventsId)> _
Public Class BowlingSinks
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs are the COM identity used by ComClass; changing any of them registers the
    ''' command as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "9E015FCE-BEC8-459F-B736-0CA28929B374"
    Public Const InterfaceId As String = "C3244A60-A416-49AF-B64B-BF11EF0DAE5D"
    Public Const EventsId As String = "9A6C389A-34DA-41C5-B32E-FA6D5C5CC816"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by regasm so the class is listed among ArcMap commands through MxCommands.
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

    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application; OnClick and the worker methods
    ''' use it without a Nothing check.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' Assigned from the focus map on each click and refreshed in the Finally block of
    ''' BowlingSinksWk.
    ''' </summary>
    Private m_activeview As IActiveView

    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Built in OnCreate with the "ApN" prefix; used for selection lookup, centroid placement and
    ''' adding result rasters to the map.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' Created in the constructor, so it is available before OnCreate runs; used to save grids and
    ''' add debug layers.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen
    ' The help topic string must be set in terms of ArcHELP file and ArcHELP topic Id.
    ' It may also include a section within that topic to scroll to but this is optional.
    Private m_helpTopic As String

    ''' <summary>
    ''' m_utilsGen is created outside the Try block, so a failure there propagates out of the
    ''' constructor rather than showing the warning box.
    ''' </summary>
    Public Sub New()
        MyBase.New() 'leave this alone

        m_utilsGen = New ApUtilsGen

        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    ''' <summary>
    ''' Only an IMxApplication hook sets captions, help data and the config object; with any other
    ''' hook these members keep their defaults.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf (hook) Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                ' The action's ordinary caption - required if neither the bar nor the menu use this action.
                m_caption = ("Flow Direction with Sinks")

                ' The action's category caption - optional but recommended.
                ' Used to group related actions in the Customization dialog.
                m_category = "ArcHydroNet"

                ' The action's ordinary bar message - used in the status bar if the action is inserted
                ' in a bar; optional but recommended.
                m_message = ("Flow Direction with Sinks")

                ' The action's ordinary tool tip - used if the action is inserted in a bar; optional but recommended.
                m_toolTip = ("Flow Direction with Sinks")
                m_name = ("Flow Direction with Sinks") 'unique id to load the correct menu item

                m_helpFile = ApConfig.helpFileName
                m_helpID = 197


                ' Looks up a configured help topic under the "BowlSinks" function node, with an
                ' empty string as the fallback.
                Me.m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), _
                                                                   "BowlSinks", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic), "")
                ' An empty configured topic falls back to the caption, so the default help topic
                ' is "Flow Direction with Sinks".
                Me.m_helpTopic = IIf(Me.m_helpTopic = "", Me.m_caption, Me.m_helpTopic)
                ' Spaces become underscores under the help path, e.g. "Flow Direction with Sinks"
                ' becomes "::/ARCHYDRO_rtf/Flow_Direction_with_Sinks".
                Me.m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(Me.m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Re-reads the document and focus map on every click, so the command always works on
            ' the map that is active at that moment.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            ' Stops with no further action when the document has not been saved.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", _
                                                m_caption, False) Then Return
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()

            m_mousecursor = New MouseCursor


            m_mousecursor.SetCursor(2)


            ' A silent value of 0 makes BowlingSinksWp show the worker's result text in a message
            ' box.
            BowlingSinksWp(0)


        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the themes and fields the operation needs, passes them to the framework for the
    ''' user to pick, then calls BowlingSinksWk with the resolved layers. Any exception ends up in a
    ''' message box titled with this procedure's name.
    ''' </summary>
    Private Sub BowlingSinksWp(ByVal silent As Integer)
        Dim pField As ApField
        Dim pFields As ApFields
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        ''''''''''''''''''''''''''''''''''''
        'check out themes and fields to use
        Dim pMyDic As dCollection
        Dim pMessage As String
        Dim pResp As ApError
        Dim pResumeResp As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'if framework not loaded then load APFram
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            pApLayers = New ApLayers
            'create new, temp, HydroDEM theme
            pApLayer = pApLayers.Create("HydroDEM", True, ApLayerType.apRasterLayer, _
                    ApLayerCreation.apNoOverwrite)
            ' Each theme is keyed by its tag name; BowlingSinksWk later fetches them with the same
            ' tags.
            pApLayers.Add(pApLayer, pApLayer.TagName)
            'create new, temp, flow direction grid theme
            pApLayer = pApLayers.Create("FlowDirGrid", False, ApLayerType.apRasterLayer, _
                    ApLayerCreation.apMustAppendToTable)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            'create new ExtWalls
            pApLayer = pApLayers.Create("ExtWallPoly", True, ApLayerType.apFeatureLayer, _
                    ApLayerCreation.apNoOverwrite, , esriGeometryType.esriGeometryPolygon, , True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            'create new, DerangedHexPoly theme
            pApLayer = pApLayers.Create("DerangedPoly", True, ApLayerType.apFeatureLayer, _
                    ApLayerCreation.apNoOverwrite, , esriGeometryType.esriGeometryPolygon)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            'add "IsSink"  HydroID fields if they do not exist
            pFields = pApLayer.Fields
            ' ISSINK is a small integer flag; BowlingSinksWk filters on ISSINK = 1 when the field
            ' is found.
            pField = pFields.Create("ISSINK", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeSmallInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            ' HYDROID becomes the cell value when the sink polygons are rasterized, so each sink
            ' keeps its own ID in the sink and watershed grids.
            pField = pFields.Create("HYDROID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)


            'create new, temp, sink theme
            pApLayer = pApLayers.Create("SinkPoint", False, ApLayerType.apFeatureLayer, _
                    ApLayerCreation.apMustOverwrite, , esriGeometryType.esriGeometryPoint)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pFields = pApLayer.Fields
            pField = pFields.Create("HYDROID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)


            'create new sink link theme
            pApLayer = pApLayers.Create("SinkLink", False, ApLayerType.apRasterLayer, _
                    ApLayerCreation.apNoOverwrite)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            'create new sink watershed theme
            pApLayer = pApLayers.Create("SinkWatershed", False, ApLayerType.apRasterLayer, _
                    ApLayerCreation.apNoOverwrite)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' Collects the dialog settings, each keyed by a resource string: title, help file,
            ' help topic, verify flag, map name and config node.
            pMyDic = New dCollection
            pMyDic.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            pMyDic.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            pMyDic.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            pMyDic.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            pMyDic.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            pMyDic.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            'use APFramework to pick which theme and field
            pMyDic = ApConfig.apProgMgr.GetApLayersByCollection(pApLayers, pMyDic)
            If pMyDic Is Nothing Then
                pMessage = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(pMessage)
            End If

            pApLayers = pMyDic.GetValue(0)
            ' If both the layers and the error are Nothing, the method ends without any message.
            If pApLayers Is Nothing Then
                pResp = pMyDic.GetValue(1)
                If Not pResp Is Nothing Then
                    pMessage = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel exits quietly; any other error code is prefixed to the message
                    ' and raised.
                    If pResp.Number <> ApErrorCode.ApCancel Then
                        ' something really went wrong
                        pMessage = pResp.toString() & " " & pMessage
                        Throw New ApplicationException(pMessage)
                    Else
                        Exit Sub
                    End If
                End If
            ElseIf pApLayers.Count = 0 Then
                pMessage = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(pMessage)
            Else
                ' An empty result string means nothing is shown; otherwise it is shown only when
                ' silent is 0.
                pResumeResp = BowlingSinksWk(pApLayers, m_caption)

                If pResumeResp <> "" Then
                    If silent = 0 Then
                        MsgBox(pResumeResp, MsgBoxStyle.Information, m_caption)
                    End If
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "BowlingSinksWp")
            Exit Sub

        End Try
    End Sub


    ''' <summary>
    ''' Runs the whole operation on the resolved layers and returns a status string rather than
    ''' throwing. It returns an empty string when the user declines a prompt, a success message on
    ''' completion and the full exception text on failure.
    ''' </summary>
    Public Function BowlingSinksWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim pApDEM, pApFlowDir, pApDerangedPoly, pApExtWalls, pSinkPointTheme, pSinkLinkTheme, pWatershedTheme As ApLayer
        Dim inRasterDEM, expandRaster, isNullRaster, isNullMask As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim filledFlowDirection As ESRI.ArcGIS.Geodatabase.IGeoDataset

        Dim pRasterLayerDEM As ESRI.ArcGIS.Carto.IRasterLayer
        Dim pFeatureClassDerangedPoly, pFeatureClassSinkPoint As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureLayerDerangedPoly, pFeatureLayerSinkPoint As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClassDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pArea As ESRI.ArcGIS.Geometry.IArea
        Dim pPolyCentPt As ESRI.ArcGIS.Geometry.IPoint
        Dim demMask As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim tmp1Geo, flowDirGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pExpandOp As ESRI.ArcGIS.SpatialAnalyst.IGeneralizeOp
        Dim pCon1, pCon2 As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp

        Dim pHydOpFlowDir As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
        Dim pMathOpCellConds, pMathOpCellCondsA As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp
        Dim pMathOpReclass1 As ESRI.ArcGIS.SpatialAnalyst.IMathOp

        Dim pFeatWork As ESRI.ArcGIS.Geodatabase.IFeature
        Dim demMaskGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset

        Dim pApFieldID, pApFieldWatID As ApField
        Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pSelCount, nFeat, pStatus, processedFeatures, pOutPoly As Long
        Dim pGeoLayerSelected As Boolean
        Dim pElemName, inFeatureClass, strPolyName As String
        Dim pTitle As String
        Dim pMessage As String
        Dim inputFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim inputFeatureClassDescriptor As ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor
        Dim outRasterDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pRasterConvertHelper As ESRI.ArcGIS.GeoAnalyst.IRasterConvertHelper
        Dim rasterAnalysisEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pQryFltr As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim cellSize, dDemo As Double
        Dim pRasterHelper As ESRI.APWR.ApHydro.RasterHelper
        Dim sinkPointFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim featureDerangedpPoly As ESRI.ArcGIS.Geodatabase.IFeature
        Dim outFeatureClassDescriptor As ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor
        Dim prjFileName As String
        Dim outFDGeoDS As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim sinkFcurso As ESRI.ArcGIS.Geodatabase.ICursor
        Dim sinkList() As Integer
        Dim sinkValue As Object
        Dim sinkRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim sinkWatershedGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pFeatureLayerExtWalls As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pRasterWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim extWallCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim extWallSelCount As Long
        Dim extWallSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim startedEditing As Boolean = False

        ' An empty string is the return value for every early exit taken after a "No" answer.
        BowlingSinksWk = ""

        Try
            pApDEM = apLayers.GetApLayerByTagName("HydroDEM")
            pRasterLayerDEM = pApDEM.pLayer
            inRasterDEM = pRasterLayerDEM.Raster
            pApFlowDir = apLayers.GetApLayerByTagName("FlowDirGrid")
            pApDerangedPoly = apLayers.GetApLayerByTagName("DerangedPoly")
            pFeatureLayerDerangedPoly = pApDerangedPoly.pLayer
            pFeatureClassDerangedPoly = pFeatureLayerDerangedPoly.FeatureClass
            ' Refreshes the cached field indexes against the real feature class; a field missing
            ' from the class keeps an index of -1, which is tested below.
            pApDerangedPoly.Fields.UpdateFieldsIndex(pFeatureClassDerangedPoly)
            pApFieldWatID = pApDerangedPoly.Fields.GetApFieldByTagName("ISSINK")
            pApFieldID = pApDerangedPoly.Fields.GetApFieldByTagName("HYDROID")
            pApExtWalls = apLayers.GetApLayerByTagName("ExtWallPoly")
            'get sink point theme
            pSinkPointTheme = apLayers.GetApLayerByTagName("SinkPoint")
            pFeatureLayerSinkPoint = pSinkPointTheme.pLayer
            pFeatureClassSinkPoint = pFeatureLayerSinkPoint.FeatureClass
            pSinkPointTheme.Fields.UpdateFieldsIndex(pFeatureClassSinkPoint)

            ' The sink point feature class's workspace is the one the edit session is started on.
            pFeatureClassDataset = pFeatureClassSinkPoint
            pWorkspace = pFeatureClassDataset.Workspace
            'get sink link and sink watershed themes
            pSinkLinkTheme = apLayers.GetApLayerByTagName("SinkLink")
            pWatershedTheme = apLayers.GetApLayerByTagName("SinkWatershed")
            ''''''''''''''''''''''''''''''''''''''''''''''''
            ''''''''''''''''''''''''''''''''''''''''''''''''

            pElemName = m_apConfigHydro.GetSelectionFeatureLayer(pFeatureLayerDerangedPoly, sinkPointFeatureCursor, pSelCount, pSelSet, pGeoLayerSelected)
            ' A non-empty string from GetSelectionFeatureLayer signals failure.
            If pElemName <> "" Then
                Return "Could not get the selection set for " & pApDerangedPoly.Name & _
                    ",Operation cancelled!"
            End If

            ' pGeoLayerSelected is True when the layer has no selection, as the prompt text says;
            ' the user can then choose to process the whole layer.
            If pGeoLayerSelected Then
                pStatus = MsgBox("There are no selected features in the layer " & pApDerangedPoly.Name & "." & vbCrLf & _
                    "Do you want to process all the features having IsSink=1?", vbYesNo, m_caption)
                If pStatus = MsgBoxResult.No Then
                    Return ""
                End If
            End If

            pRasterHelper = New RasterHelper
            ' Both the analysis environment and the mean cell size are taken from the DEM, so the
            ' rasterized sinks share the DEM's cell grid.
            rasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(inRasterDEM, pTitle)
            cellSize = RasterHelper.GetMeanCellSize(inRasterDEM, pTitle)

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Bowlink sinks..."


            'make query filter for selecting only polygons with sink>0
            '  of this is all we have to work with.
            ' if the selected set is 0 then asked user and if OK select all
            pQryFltr = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' When ISSINK is missing from the feature class, the filter becomes Nothing, so every
            ' feature is processed.
            If pApFieldWatID.index <> -1 Then
                pQryFltr.WhereClause = pApFieldWatID.Name & " = 1"
            Else
                pQryFltr = Nothing
            End If


            outFeatureClassDescriptor = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor

            ' check if there are any features based on the query filter
            If pGeoLayerSelected Then
                ' Whole-layer path: if no feature has ISSINK = 1 but the layer is not empty, the
                ' user may drop the filter. An empty layer keeps the filter.
                If pFeatureClassDerangedPoly.FeatureCount(pQryFltr) = 0 Then
                    If pFeatureClassDerangedPoly.FeatureCount(Nothing) > 0 Then
                        ' there are features but none of them have Issink=1
                        pStatus = _
                            MsgBox("There are no features in the layer " & pApDerangedPoly.Name & " having IsSink=1." & vbCrLf & _
                            "Do you want to ignore IsSink and proceed?", vbYesNo, m_caption)
                        If pStatus = MsgBoxResult.No Then
                            Return ""
                        Else
                            pQryFltr = Nothing
                        End If
                    End If
                End If
                ' The descriptor uses HYDROID as the value field for rasterization.
                outFeatureClassDescriptor.Create(pFeatureClassDerangedPoly, pQryFltr, pApFieldID.Name)
            Else
                ' Selection path: the cursor is only used to test whether any selected row passes
                ' the filter, then it is released.
                pSelSet.Search(pQryFltr, False, sinkFcurso)
                sinkRow = sinkFcurso.NextRow
                If sinkRow Is Nothing Then
                    ' there are features but none of them have Issink=1
                    pStatus = _
                        MsgBox("There are no features in the selection set for " & pApDerangedPoly.Name & " having IsSink=1." & vbCrLf & _
                        "Do you want to ignore IsSink and proceed?", vbYesNo, m_caption)
                    If pStatus = MsgBoxResult.No Then
                        If Not sinkFcurso Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(sinkFcurso)
                            sinkFcurso = Nothing
                        End If
                        Return ""
                    Else
                        pQryFltr = Nothing
                    End If
                End If
                If Not sinkFcurso Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sinkFcurso)
                    sinkFcurso = Nothing
                End If
                ' pQryFltr here is either ISSINK = 1 or Nothing, depending on the field lookup and
                ' the user's answer above.
                outFeatureClassDescriptor.CreateFromSelectionSet(pSelSet, pQryFltr, pApFieldID.Name)
            End If

            pRasterConvertHelper = New RasterConvertHelper
            'create the raster from feature and a 1 cell buffer
            outRasterDataset = pRasterConvertHelper.ToRaster1(outFeatureClassDescriptor, "GRID", rasterAnalysisEnv)
            ' Expand grows only the zones listed in the array by one cell; the array holds the
            ' single value 1.
            sinkList = New Integer(0) {}
            pExpandOp = New ESRI.ArcGIS.SpatialAnalyst.RasterGeneralizeOp
            sinkList(0) = 1
            sinkValue = sinkList
            expandRaster = pExpandOp.Expand(outRasterDataset, 1, sinkValue)

            'create new bowlineFeatureClass

            pSelSet.Search(pQryFltr, False, sinkPointFeatureCursor)
            featureDerangedpPoly = sinkPointFeatureCursor.NextFeature()
            ' startedEditing tells the Catch block that it is allowed to abandon this edit
            ' session.
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            'get centroid location to cell size:
            dDemo = cellSize * 0.1
            nFeat = 0
            ' The total is used only in the status bar text.
            If pGeoLayerSelected Then
                processedFeatures = pFeatureClassDerangedPoly.FeatureCount(pQryFltr)
            Else
                processedFeatures = outFeatureClassDescriptor.SelectionSet.Count
            End If
            While Not featureDerangedpPoly Is Nothing
                nFeat = nFeat + 1
                m_app.StatusBar.Message(0) = "Processing sink " & nFeat & " of " & processedFeatures & "..."
                pArea = featureDerangedpPoly.ShapeCopy
                ' The point is placed inside the polygon and then moved to the center of the DEM
                ' cell that contains it.
                pPolyCentPt = m_apConfigHydro.GetCentroidWithinPoly(featureDerangedpPoly, dDemo)
                pPolyCentPt = SnapToCellCenter(pPolyCentPt, inRasterDEM)
                pFeatWork = pFeatureClassSinkPoint.CreateFeature
                pFeatWork.Shape = pPolyCentPt
                pFeatWork.Store()
                pOutPoly = pOutPoly + 1
                ' Commits and restarts the edit session every 5000 points, then forces a
                ' collection to release COM objects. For example, 12000 polygons commit at 5000
                ' and 10000, and the last 2000 are committed after the loop.
                If pOutPoly = 5000 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(pWorkspace)
                    ApConfig.Editor.StartOperation()
                    pOutPoly = 0
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
                featureDerangedpPoly = sinkPointFeatureCursor.NextFeature()
            End While
            ' Commits the final batch of sink points; the loop leaves an operation open even when
            ' zero features were read.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            If Not sinkPointFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sinkPointFeatureCursor)
                sinkPointFeatureCursor = Nothing
            End If

            'make the flowdirection grid again with the fixed sinks,
            ' create the scratch DEM
            inputFeatureClassDescriptor = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor
            ' All sink points, keyed by ObjectID, are the seeds passed to the bowl flow direction
            ' routine.
            inputFeatureClassDescriptor.Create(pFeatureClassSinkPoint, Nothing, _
                pFeatureClassSinkPoint.OIDFieldName)

            ' Masking to the expanded sink raster limits the bowl flow direction to the sink cells
            ' plus their one-cell ring.
            rasterAnalysisEnv.Mask = expandRaster
            rasterAnalysisEnv.SetAsNewDefaultEnvironment()
            filledFlowDirection = ApFunctions.ReturnFlowDirectionBowl(m_app, inputFeatureClassDescriptor, _
                expandRaster, ApConfig.apProgMgr.iProgDebug)

            'start with the DEM
            rasterAnalysisEnv.Mask = inRasterDEM
            rasterAnalysisEnv.SetAsNewDefaultEnvironment()

            pMathOpCellCondsA = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
            pCon1 = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
            ' Yields 1 where there is no sink polygon and 0 on sink cells; this grid is shown as a
            ' debug layer.
            isNullMask = pMathOpCellCondsA.IsNull(outRasterDataset)
            demMask = pMathOpCellCondsA.BooleanNot(isNullMask)


            ' demMaskGeo refers to the DEM itself; it is saved as a permanent grid in the temp
            ' folder and used as the mask for the plain flow direction.
            demMaskGeo = inRasterDEM
            RasterHelper.MakePermanentGrid(demMaskGeo, IO.Path.GetTempPath(), "demMaskGeo", True, pTitle)

            rasterAnalysisEnv.Mask = demMaskGeo
            rasterAnalysisEnv.SetAsNewDefaultEnvironment()
            pHydOpFlowDir = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp

            ' Ordinary D8 flow direction over the whole DEM, with edge flow not forced and no drop
            ' raster.
            flowDirGeo = pHydOpFlowDir.FlowDirection(inRasterDEM, False, False)

            rasterAnalysisEnv.Mask = inRasterDEM
            rasterAnalysisEnv.SetAsNewDefaultEnvironment()

            ' filter the filledFlowDirection to ensure we only have fill cells with no data
            pMathOpCellConds = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
            pCon2 = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
            isNullRaster = pMathOpCellConds.IsNull(expandRaster)
            ' Outside the expanded sink area (NoData there) the ordinary flow direction is used;
            ' inside it the bowl flow direction is used.
            tmp1Geo = pCon2.Con(isNullRaster, flowDirGeo, filledFlowDirection)

            pMathOpReclass1 = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
            ' Int truncates the merged values to integers before saving.
            tmp1Geo = pMathOpReclass1.Int(tmp1Geo)

            ' Clip out the areas where outer walls are present (cut )
            ' to make sure only part of the DEM that is within the extWalls gets modified

            'Map the Exterior Boundary polygon into a raster snapping it to DEM. This raster will
            'be used later to alter the THEN part of the above Condition statement
            If Not pApExtWalls.pLayer Is Nothing Then
                pFeatureLayerExtWalls = pApExtWalls.pLayer
                inputFeatureClass = pFeatureLayerExtWalls.FeatureClass
                ' The wall raster is written to the system temp folder under a name that is unique
                ' there.
                prjFileName = IO.Path.GetTempPath()
                pRasterWorkspace = ApConfig.apUtilsGen.OpenRasterWorkspace(prjFileName)
                strPolyName = ApConfig.apUtilsGen.GetUniqueName("extwallstemp", prjFileName)


                pSelCount = CLng(m_apConfigHydro.GetSelectionFeatureLayer(pFeatureLayerExtWalls, extWallCursor, extWallSelCount, extWallSelSet, False))
                Dim fcDescriptor As IFeatureClassDescriptor = New FeatureClassDescriptor
                ' A zero result means success: a wall selection set is rasterized when one exists,
                ' otherwise the whole wall feature class.
                If pSelCount = 0 Then
                    If Not extWallSelSet Is Nothing Then
                        fcDescriptor.CreateFromSelectionSet(extWallSelSet, Nothing, inputFeatureClass.OIDFieldName)
                    Else
                        fcDescriptor.Create(inputFeatureClass, Nothing, inputFeatureClass.OIDFieldName)
                    End If
                Else
                    pMessage = "Problem with input layer for Outer Wall: " & pApExtWalls.Name & "."
                    Throw New ApplicationException(pMessage)
                End If
                Dim pRasterConversionOp As IConversionOp = New RasterConversionOp
                Dim extWallRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
                extWallRasterDataset = pRasterConversionOp.ToRasterDataset(fcDescriptor, "GRID", pRasterWorkspace, strPolyName)
                Dim outRaster2 As ESRI.ArcGIS.Geodatabase.IRaster
                outRaster2 = extWallRasterDataset.CreateDefaultRaster()
                Dim pMathOpCellCondsB As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp
                pMathOpCellCondsB = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
                Dim isNullOutWallR As ESRI.ArcGIS.Geodatabase.IGeoDataset
                isNullOutWallR = pMathOpCellCondsB.IsNull(CType(outRaster2, ESRI.ArcGIS.Geodatabase.IGeoDataset))
                Dim pConWalls As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
                pConWalls = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
                ' Where the wall raster is NoData, the output takes that NoData; elsewhere the
                ' merged flow direction is kept.
                tmp1Geo = pConWalls.Con(isNullOutWallR, _
                    outRaster2, tmp1Geo)
            End If

            'make the flow direction grid
            inFeatureClass = pApFlowDir.TargetLocation & pApFlowDir.TargetDatasets

            outFDGeoDS = m_utilsGen.MakePermanentGrid(tmp1Geo, inFeatureClass, pApFlowDir.Name)

            ' The flow direction grid is added to the map only when saving returned a dataset.
            If Not outFDGeoDS Is Nothing Then _
                         m_apConfigHydro.AddRasterDatasetToMap(m_app, outFDGeoDS, pApFlowDir.Name, False, False)


            ' With the debug level above zero, every intermediate raster is added to the map for
            ' inspection.
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                ' show the sink file as a layer
                m_utilsGen.AddRasterLayer(m_app, outRasterDataset, "sinkGeo", True, True)
                ' show the expanded sink file as a layer
                m_utilsGen.AddRasterLayer(m_app, expandRaster, "sinkExpand", True, True)
                ' show the isNull as a layer
                m_utilsGen.AddRasterLayer(m_app, isNullMask, "isNullGeo", True, True)
                ' show the demMask as a layer
                m_utilsGen.AddRasterLayer(m_app, demMaskGeo, "demMaskGeo", True, True)

                ' show the filled flow direction grid as a layer
                m_utilsGen.AddRasterLayer(m_app, filledFlowDirection, "flowDir128", True, True)
                ' show the filled flow direction grid as a layer
                m_utilsGen.AddRasterLayer(m_app, flowDirGeo, "flowDirGeo", True, True)

                ' show the isNull condition grid as a layer
                m_utilsGen.AddRasterLayer(m_app, isNullRaster, "condGeo", True, True)

                ' show the new flow direction as a layer
                m_utilsGen.AddRasterLayer(m_app, tmp1Geo, "flowDirFinal", True, True)
            End If


            ' When the user worked from a selection, that selection set is reassigned to the
            ' deranged polygon layer.
            If Not pGeoLayerSelected Then m_apConfigHydro.ReAssignSelectionSet(m_map, pFeatureLayerDerangedPoly, _
                pSelSet)


            'make the sink links grid
            inFeatureClass = pSinkLinkTheme.TargetLocation & pSinkLinkTheme.TargetDatasets

            ' The sink link grid is the HYDROID sink raster saved unchanged.
            outFDGeoDS = m_utilsGen.MakePermanentGrid(outRasterDataset, inFeatureClass, pSinkLinkTheme.Name, Nothing, _
                                "")

            If Not outFDGeoDS Is Nothing Then _
                         m_apConfigHydro.AddRasterDatasetToMap(m_app, outFDGeoDS, pSinkLinkTheme.Name, False, False)


            'make the sink Watershed grid
            pHydOpFlowDir = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp
            ' Labels each cell with the HYDROID of the sink it drains to, using the final flow
            ' direction and the sink raster as source zones.
            sinkWatershedGeo = pHydOpFlowDir.Watershed(tmp1Geo, outRasterDataset)

            inFeatureClass = pWatershedTheme.TargetLocation & pWatershedTheme.TargetDatasets
            Dim pOutFile As IRasterDataset

            pOutFile = m_utilsGen.MakePermanentGrid(sinkWatershedGeo, inFeatureClass, pWatershedTheme.Name, Nothing, "")
            If Not pOutFile Is Nothing Then _
                m_apConfigHydro.AddRasterDatasetToMap(m_app, pOutFile, pWatershedTheme.Name, False, False)

            BowlingSinksWk = "Flow Direction with Sinks successfully completed!"


        Catch ex As Exception
            ' Abandons unsaved sink points only when this method opened the session and it is
            ' still active; batches already committed at 5000-point boundaries stay saved.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The full exception text is returned so that BowlingSinksWp shows it to the user.
            BowlingSinksWk = ex.ToString
            Return BowlingSinksWk
        Finally
            ' Runs on success, failure and early return alike: refreshes the view, releases the
            ' cursor, restores the DEM as the default analysis mask and clears temp files.
            m_activeview.Refresh()
            If Not sinkPointFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sinkPointFeatureCursor)
                sinkPointFeatureCursor = Nothing
            End If
            If Not rasterAnalysisEnv Is Nothing Then
                'reset RasterAnalysis to the DEM
                rasterAnalysisEnv.Mask = inRasterDEM
                rasterAnalysisEnv.SetAsNewDefaultEnvironment()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rasterAnalysisEnv)
                rasterAnalysisEnv = Nothing
            End If
            ApConfig.apProgMgr.pUtils.try2RemoveTempFiles("", "")

        End Try

    End Function


    ''' <summary>
    ''' Returns the center of the raster cell that contains the point, measured from the lower-left
    ''' corner of the extent. It returns Nothing if any step throws, because the Catch block is
    ''' empty.
    ''' </summary>
    Public Function SnapToCellCenter(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, _
                                    ByVal pRaster As ESRI.ArcGIS.Geodatabase.IRaster) _
               As ESRI.ArcGIS.Geometry.IPoint

        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps

        Dim pt_x, pt_y, origin_x, origin_y As Double
        Dim col, row As Long
        Dim pPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim dx, dy As Double

        Try

            'get cell size and bounds
            pGeoDataset = pRaster
            pRasterProps = pRaster
            dx = pRasterProps.MeanCellSize.X
            dy = pRasterProps.MeanCellSize.Y

            'If the cells are square-ish (ie, r-c vs. x-y referencing mismatch)
            'then propagate the cell size
            If CInt(dx) = dx AndAlso _
                CInt(dx) = CInt(dy) AndAlso _
                CInt(dy) <> dy Then
                dy = dx
            End If

            pEnv = pGeoDataset.Extent
            origin_x = pEnv.XMin
            origin_y = pEnv.YMin

            'get col and row numbers
            col = Fix((pPoint.X - origin_x) / dx)
            row = Fix((pPoint.Y - origin_y) / dy)

            'adjust cell - then get ctr
            pt_x = origin_x + (col + 0.5) * dx
            pt_y = origin_y + (row + 0.5) * dy
            pPnt = New ESRI.ArcGIS.Geometry.Point
            pPnt.X = pt_x
            pPnt.Y = pt_y
            SnapToCellCenter = pPnt

        Catch ex As Exception

        Finally
            pEnv = Nothing
            pRasterProps = Nothing
            pGeoDataset = Nothing

        End Try

    End Function

End Class

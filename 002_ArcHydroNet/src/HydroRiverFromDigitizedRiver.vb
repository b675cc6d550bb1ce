' Defines an ArcMap command that collects a flow direction grid, two sink rasters, an input stream
' polyline layer and an output drainage-line layer through the ApFramework9 program manager, then
' passes the resolved layers to HydroRiverDigitizedRiverWk. OnCreate runs once, keeps the
' application hook and builds the help topic. Each OnClick refreshes the document and map,
' requires the document to be saved, and then calls the wrapper. The wrapper reads m_app, m_map,
' m_caption and m_helpTopic, so OnCreate and OnClick must have set them first.
' GenerateFNodeTNodeWk gives node numbers to line endpoints, matching them within a tolerance, and
' commits FROM_NODE and TO_NODE values in batches of edits.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor

Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs

Imports ApHydroNet
Imports ApFramework9

<ComClass(HydroRiverFromDigitizedRiver.ClassId, HydroRiverFromDigitizedRiver.InterfaceId, HydroRiverFromDigitizedRiver.EventsId)> Partial Public Class HydroRiverFromDigitizedRiver
    Inherits BaseCommand


#Region "class constants"
    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute and fix the COM class, interface and events
    ''' identities, so ArcMap finds the same command after each re-registration.
    ''' </summary>
    Public Const ClassId As String = "b0cd807e-0047-44a1-887c-74fb68d205c5"
    Public Const InterfaceId As String = "e304d7d0-adb1-4a30-8a23-3abc4a78e224"
    Public Const EventsId As String = "01cd8160-2d00-46b7-bcef-421f7703c938"
#End Region

#Region "class variables"
    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application. OnClick and
    ''' GenerateFNodeTNodeWk reach the document and status bar through it, so with any other hook
    ''' they fail inside their Try blocks.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument 'ArcMap
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    ''' <summary>
    ''' Built once in OnCreate and later handed to the framework as the help topic for its dialogs.
    ''' </summary>
    Private m_helpTopic As String
#End Region

#Region "component category methods"

    ''' <summary>
    ''' Called during COM registration and unregistration. It adds or removes this class in the
    ''' ArcMap commands component category, which is how ArcMap lists the command.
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
        End Try
    End Sub

#Region "base class overrides"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook"></param>
    ''' <remarks></remarks>
    Overrides Sub OnCreate(ByVal hook As Object)
        ' The rest of the setup runs only for an ArcMap hook. Otherwise the captions stay unset
        ' and m_app stays Nothing.
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook

                m_doc = m_app.Document 'Current document
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                ' m_caption also serves as the title of later dialogs and as the fallback help
                ' topic.
                m_caption = "Drainage Line from Stream"
                m_category = "ArcHydroNet"
                m_message = "Drainage Line from Stream"
                m_toolTip = "Drainage Line from Stream"
                m_name = "Drainage Line from Stream"

                m_helpFile = ApConfig.helpFileName
                m_helpID = 206
                ' The configured help topic is used when present. Otherwise the caption is used:
                ' "Drainage Line from Stream" becomes "::/ARCHYDRO_rtf/Drainage_Line_from_Stream"
                ' once trimmed and with spaces replaced by underscores.
                Me.m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "HydroRiverFromDigitizedRiver", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic), "")
                Me.m_helpTopic = IIf(Me.m_helpTopic = "", m_caption, Me.m_helpTopic)
                Me.m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(Me.m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Overrides Sub OnClick()
        Dim bIsDocRead As Boolean
        Try
            ' The document and focus map are read again on every click, so a document opened after
            ' OnCreate is the one processed.
            m_doc = m_app.Document ' Refresh the document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' An unsaved document makes this return False, and the command stops before any layers
            ' are looked up.
            bIsDocRead = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False)
            If bIsDocRead = False Then
                Exit Sub
            End If
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 makes the wrapper show its result message.
            Call HydroRiverDigitizedRiverWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Declares the layers and fields the tool needs, lets the framework resolve them against the
    ''' map, and runs the worker. The silent flag only suppresses the worker's result message. Every
    ''' failure still reaches the MsgBox in the Catch.
    ''' </summary>
    Private Sub HydroRiverDigitizedRiverWp(ByVal silent As Integer)

        Dim strMsg As String
        Dim strMyMsg As System.ApplicationException
        Dim oApError As ApError
        Dim oApField As ApField
        Dim oApFields As ApFields
        Dim oApLayer As ApLayer
        Dim oApLayers As ApLayers
        Dim oMsg As String


        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            ' Each layer spec is added under its tag name. Later lookups such as
            ' GetApFieldByTagName use those tags, not the layer or field names in the map.
            oApLayers = New ApLayersClass

            With oApLayers
                ' apNoOverwrite marks the raster inputs as existing data the tool must not
                ' replace.
                oApLayer = .Create("FlowDirGrid", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite)
                .Add(oApLayer, oApLayer.TagName)
            End With

            With oApLayers
                oApLayer = .Create("SinkWatershed", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, , , , True)
                .Add(oApLayer, oApLayer.TagName)
            End With

            With oApLayers
                oApLayer = .Create("SinkLink", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, , , , True)
                .Add(oApLayer, oApLayer.TagName)
            End With

            With oApLayers
                ' The Stream layer must already carry these four integer fields (apMustExist), because
                ' node numbers are written into FROM_NODE and TO_NODE.
                oApLayer = .Create("Stream", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, , esriGeometryType.esriGeometryPolyline)

                .Add(oApLayer, oApLayer.TagName)
                oApFields = oApLayer.Fields
                oApField = oApFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger,
                          , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)
                oApField = oApFields.Create("NEXTDOWNID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger,
                       , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)
                oApField = oApFields.Create("FROM_NODE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger,
                        , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)
                oApField = oApFields.Create("TO_NODE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger,
                        , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)

            End With

            With oApLayers
                ' DrainageLine uses apMustOverwrite, and its fields are not required to
                ' exist beforehand (AddIfNotExists).
                oApLayer = .Create("DrainageLine", False, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apMustOverwrite, , esriGeometryType.esriGeometryPolyline)

                .Add(oApLayer, oApLayer.TagName)
                oApFields = oApLayer.Fields
                oApField = oApFields.Create("HYDROID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger,
                          , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)
                oApField = oApFields.Create("GRIDID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger,
                       , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)
                oApField = oApFields.Create("NEXTDOWNID", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger,
                        , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)
                oApField = oApFields.Create("FROM_NODE", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger,
                        , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)
                oApField = oApFields.Create("TO_NODE", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger,
                        , , , , , 1)
                oApFields.Add(oApField, oApField.TagName)

            End With


            ' Settings for the framework dialog are keyed by resource strings: the title, the help
            ' file path, the help topic, a verify value of 1, the map name and the config node.
            Dim oCol As dCollection
            oCol = New dCollectionClass
            oCol.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            oCol.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            oCol.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            oCol.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            oCol.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            oCol.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))
            'Checks to see if layers are loaded and returns a Collection with layers
            oCol = ApConfig.apProgMgr.GetApLayersByCollection(oApLayers, oCol)
            ' A Nothing result means the framework produced neither layers nor an error, and it is
            ' treated as a failure.
            If oCol Is Nothing Then
                strMsg = "Problem with input themes.  Operation cancelled!"
                strMyMsg = New System.ApplicationException(strMsg)
                Throw strMyMsg
            End If
            ' Slot 0 holds the resolved layers and slot 1 holds an ApError when resolution fails.
            oApLayers = oCol.GetValue(0)
            If oApLayers Is Nothing Then
                oApError = oCol.GetValue(1)
                If oApError IsNot Nothing Then
                    strMsg = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel (ApCancel) ends the command quietly. Any other error is thrown
                    ' with the framework's error text in front of the generic message.
                    If oApError.Number <> ApErrorCode.ApCancel Then
                        strMsg = oApError.toString & " " & strMsg
                        strMyMsg = New System.ApplicationException(strMsg)
                        Throw strMyMsg
                    End If
                End If
                Exit Sub
            End If
            ' An empty collection, without an error, is still treated as failure so the worker
            ' never runs with no layers.
            If oApLayers.Count = 0 Then
                strMsg = "Problem with input layers,Operation cancelled!"
                strMyMsg = New System.ApplicationException(strMsg)
                Throw strMyMsg
            End If

            ' An empty return from the worker means there is nothing to report.
            oMsg = HydroRiverDigitizedRiverWk(oApLayers, m_caption)

            If oMsg <> "" Then
                If silent = 0 Then
                    MsgBox(oMsg, MsgBoxStyle.Information, m_caption)
                End If
            End If
        Catch ex As Exception
            ' Exceptions thrown above, including those from the worker, end here. Their message is
            ' shown with the method name as caption, whatever the silent flag is.
            MsgBox(ex.Message, MsgBoxStyle.Information, "HydroRiverDigitizedRiverWp")
        End Try
    End Sub

    ''' <summary>
    ''' Numbers the endpoints of each polyline. Endpoints within a tolerance of an existing node
    ''' reuse that node's number, and every other endpoint gets the next number. The result is
    ''' written to the fields tagged FROM_NODE and TO_NODE. The return value is assigned only on
    ''' failure.
    ''' </summary>
    Private Function GenerateFNodeTNodeWk(ByVal oRivlayer As ApLayer) As String

        Dim oCursor As IFeatureCursor = Nothing
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pRivFeature As IFeature
        Dim pTinPolygon As IPolygon
        Dim pFromPnt As IPoint
        Dim pToPnt As IPoint
        Dim pPointColl As IPointCollection
        Dim pPoint As IPoint
        Dim pPointColl3 As IPointCollection
        Dim pRelOp As IRelationalOperator
        Dim pTopoOp As ITopologicalOperator
        Dim pMultipoint As IMultipoint
        Dim pGeo As IGeometry
        Dim ilngCount As Long
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pCursor As ICursor = Nothing
        Dim pFeature As IFeature
        Dim i, iIndex2, iFromNode, iToNode As Long
        Dim pTable As ITable
        Dim pTableSort As ITableSort
        Dim lngCtr As Long
        Dim pMouseCursor As IMouseCursor
        Dim pApField As ApField
        Dim pApField2 As ApField
        Dim lngFromNodeIndex As Integer
        Dim lngToNodeIndex As Integer

        Dim pStatusBar As IStatusBar
        Dim ipStepProg As IStepProgressor
        Dim iCount As Long
        Dim dRivSortLen As Double
        Dim dBufDist As Double, iLen As Integer, dBufDistFac As String

        Try

            pMouseCursor = New MouseCursor
            'Get the feature class from the layer

            pFeatureLayer = oRivlayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Fields are found by their tag, then by their real name in the feature class. A
            ' missing field gives an error string before any edit session starts.
            pApField = oRivlayer.Fields.GetApFieldByTagName("FROM_NODE")
            pApField2 = oRivlayer.Fields.GetApFieldByTagName("TO_NODE")
            If pApField Is Nothing Or pApField2 Is Nothing Then
                GenerateFNodeTNodeWk = "Problem with the field definition,Operation cancelled!"
                Exit Function
            End If
            lngFromNodeIndex = pFeatureClass.FindField(pApField.Name)
            lngToNodeIndex = pFeatureClass.FindField(pApField2.Name)
            If lngFromNodeIndex < 0 Or lngToNodeIndex < 0 Then
                GenerateFNodeTNodeWk = "Problem with the field definition,Operation cancelled!"
                Exit Function
            End If
            pDataset = pFeatureClass
            pWorkspace = pDataset.Workspace
            ' The edit session and operation must be open before the cursor loop, because each
            ' Store writes inside them.
            ApConfig.Editor.StartEditing(pWorkspace)
            ApConfig.Editor.StartOperation()
            ' A non-recycling cursor is used because every feature is changed and stored on its
            ' own.
            oCursor = pFeatureClass.Search(Nothing, False)

            pRivFeature = oCursor.NextFeature()
            pMouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Generating fromNode and toNode fields .."
            ' The multipoint holds each distinct node. A node's number is its index plus 1.
            pMultipoint = New Multipoint
            pPointColl = pMultipoint
            pStatusBar = m_app.StatusBar
            ipStepProg = pStatusBar.ProgressBar
            ipStepProg.Show()
            pTable = pFeatureClass
            ' ilngCount first holds the row count for the progress range. Inside the loop it is
            ' reused for the number of stored nodes.
            ilngCount = pTable.RowCount(Nothing)

            If ilngCount > 0 Then

                ipStepProg.MaxRange = CInt(ilngCount)
                ipStepProg.MinRange = 0
                ipStepProg.Message = "Generating FromNode and TNode."
                ipStepProg.StepValue = 1
                ipStepProg.Position = 0
            End If

            ipStepProg.Message = "Generating FromNode and TNode for  " & pFeatureClass.AliasName
            lngCtr = 1

            ' Rows are sorted by shape length only so the first row gives the shortest feature's
            ' length. Node numbering itself follows the order of the unsorted cursor.
            pTableSort = New TableSort
            With pTableSort
                .Fields = pFeatureClass.LengthField.Name
                .Ascending(pFeatureClass.LengthField.Name) = True
                .QueryFilter = Nothing
                .Table = pFeatureClass
            End With

            pTableSort.Sort(Nothing)
            pCursor = pTableSort.Rows

            pFeature = pCursor.NextRow

            iLen = pFeatureClass.FindField(pFeatureClass.LengthField.Name)
            ' An empty feature class leaves the length at 0, but then the main loop has no
            ' features to visit.
            If pFeature IsNot Nothing Then dRivSortLen = pFeature.Value(iLen)

            dBufDistFac = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "FindNextDownstreamIDSameFC", "SnapToleranceFactor", "")


            ' A missing or non-numeric SnapToleranceFactor falls back to 0.1.
            dBufDistFac = IIf(dBufDistFac = "", 0.1, dBufDistFac)
            dBufDistFac = IIf(IsNumeric(dBufDistFac), dBufDistFac, 0.1)

            ' Example: a shortest feature of length 50 and a factor of 0.1 give a snap distance of
            ' 5. An endpoint 3 units from stored node index 3 then gets node number 4.
            dBufDist = dRivSortLen * dBufDistFac 'distance between stream segements should be at least this distance

            While Not pRivFeature Is Nothing

                ' lngCtr starts at 1 and increases before each feature, so the progress text shows
                ' one more than the number of features handled.
                lngCtr = lngCtr + 1
                pGeo = pRivFeature.Shape
                pPointColl3 = pGeo
                iCount = pPointColl3.PointCount

                ' Features with fewer than two vertices keep their node fields unchanged, but they
                ' still advance the progress bar and the batch counter.
                If iCount >= 2 Then
                    pFromPnt = pPointColl3.Point(0)
                    pToPnt = pPointColl3.Point(iCount - 1)
                    ilngCount = pPointColl.PointCount
                    ' The first usable feature gets nodes 1 and 2 with no tolerance check, even
                    ' when its two ends coincide.
                    If ilngCount = 0 Then
                        'add the first two points of the linefeature to the Multipoint and set the fromNode and ToNode IDs
                        pPointColl.AddPoint(pFromPnt)
                        iFromNode = 1
                        pPointColl.AddPoint(pToPnt)
                        iToNode = 2
                    Else
                        'else iterate through the points to see if these points already exist
                        iFromNode = 0
                        iToNode = 0
                        For i = 0 To ilngCount - 1
                            pPoint = pPointColl.Point(i)

                            pTopoOp = pPoint
                            ' Each stored node is buffered again for each feature, so the cost
                            ' grows with the number of features times the number of nodes.
                            pTinPolygon = pTopoOp.Buffer(dBufDist)
                            pRelOp = pTinPolygon
                            If iFromNode = 0 Then
                                If pRelOp.Contains(pFromPnt) Then
                                    'The From Point exists, set the FromNode=multipoint pointID+1
                                    iFromNode = i + 1
                                End If
                            End If

                            If iToNode = 0 Then
                                If pRelOp.Contains(pToPnt) Then
                                    'The To Point exists, set the ToNode=multipoint pointID+1
                                    iToNode = i + 1
                                End If
                            End If
                            ' The search stops once both ends are matched. When several nodes lie
                            ' within tolerance, the one stored earliest wins.
                            If iFromNode <> 0 And iToNode <> 0 Then Exit For
                        Next
                        If iFromNode = 0 Then
                            'The From Point does not exist, add it and set the fromNode to multipoint count
                            pPointColl.AddPoint(pFromPnt)
                            ' The point was just appended, so the new count equals its index plus
                            ' 1, which matches the numbering used for matches.
                            iFromNode = pPointColl.PointCount
                        End If
                        If iToNode = 0 Then
                            'The To Point does not exist, add it and set the toNode to multipoint count
                            pPointColl.AddPoint(pToPnt)
                            iToNode = pPointColl.PointCount
                        End If
                    End If
                    pRivFeature.Value(lngFromNodeIndex) = iFromNode
                    pRivFeature.Value(lngToNodeIndex) = iToNode
                    pRivFeature.Store()
                End If
                pRivFeature = oCursor.NextFeature
                ipStepProg.Step()

                ipStepProg.Message = "Generating FromNode and ToNode " & lngCtr
                iIndex2 = iIndex2 + 1
                ' Every 5000 features the edits are saved and a new session is started. Earlier
                ' batches therefore stay committed even if a later one fails.
                If iIndex2 = 5000 Then
                    'Start a new one
                    ApConfig.Editor.StopOperation("FNODE/TNODE")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(pWorkspace)
                    ApConfig.Editor.StartOperation()
                    iIndex2 = 0
                End If
            End While
            ' The cursor is released and cleared here so the Finally block does not release it a
            ' second time.
            If oCursor IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oCursor)
            oCursor = Nothing

            ' The last partial batch is saved here. After this the session is closed, and the
            ' Finally block does nothing.
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("FNODE/TNODE")
                ApConfig.Editor.StopEditing(True)

            End If
            ipStepProg.Hide()

        Catch ex As Exception

            ' The full exception text becomes the return value. On success nothing is assigned, so
            ' the function returns Nothing.
            GenerateFNodeTNodeWk = ex.ToString

        Finally
            ' A session is still open only after an exception, and then just the current batch is
            ' discarded without saving.
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            If pCursor IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing

            If oCursor IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oCursor)
            oCursor = Nothing
        End Try
        ' The progress bar is hidden here as well, so it does not stay visible after an exception.
        ' The check covers failures that happen before the bar was obtained.
        If ipStepProg IsNot Nothing Then
            ipStepProg.Hide()
        End If
        Exit Function

    End Function

End Class

' Runs a point-based watershed delineation against a global dataset. It reads cell tolerances,
' data paths and layer lists from the XML configuration, or from a custom function node named in
' the parameters. It then opens the global workspace and catchment-unit polygon class, projects
' the outlet point and finds the HUC unit that contains it. Next it resolves the target watershed
' polygon and point layers, opens an edit session on their workspace and passes everything to
' doDelineationWork. The parameter hashtable is both input and output: resolved settings, layers
' and any "RETURNMSG" text are added to it, and it is returned on every path.
Imports System.Runtime.InteropServices
Imports ADODB
Imports MSXML2
Imports ApFramework9
Imports AHMapExporter
Imports ApUniqueIDMgr
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Word

Partial Public Class ApConfigImpact
    Inherits ApConfig


    ''' <summary>
    ''' Returns the same hashtable it was given, or the one doDelineationWork returns. Early exits
    ''' leave a "RETURNMSG" entry explaining why. pPoint and pMap may be Nothing: without a map no
    ''' map spatial reference reaches doProjection, and without a point no delineation runs.
    ''' </summary>
    Public Shared Function doGlobalDelineationWork(ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal bNeedProjection As Boolean, _
                                          ByVal htParams As Hashtable) As Hashtable
        Dim lWebDebug As Integer
        Dim i As Integer
        Dim lStartTime As Long = DateTime.Now.Ticks

        Const RELATEDNAME As String = K_GLOBALDELINEATION

        '*** Default Variables
        Dim dSnapToleranceNumCells As Integer
        ' Tolerances are counted in cells. Each one falls back to a fixed default when its config
        ' value is missing, not numeric, or the lookup throws.
        Dim dSearchToleranceNumCells As Double
        Dim dLinearRefSearchToleranceNumCells As Double
        Dim dCleanupThresholdNumCells As Double



        Dim WorkspaceEdit As IWorkspaceEdit
        ' Nothing in this method sets this flag, so it stays False and the Finally block always
        ' calls StopEditOperation and then the StopEditing helper.
        Dim bStartedEditing As Boolean
        ' Stays False unless the whole Try body finishes; the Finally block uses it to decide
        ' whether edits are kept.
        Dim bSuccess As Boolean = False

        Dim pFeatureClass_cu_PD As IFeatureClass
        Dim pFeatureWorkspace_GlobalDataPath As IFeatureWorkspace
        Dim pSpatialReference_Map As ISpatialReference2
        Dim pSpatialReference_Global As ISpatialReference2

        Dim pFeatureClass_GlobalWShed As IFeatureClass
        Dim pFeatureClass_GlobalWShedPoint As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer

        Dim pApFields As ApFields
        Dim pApField As ApField
        Dim strHucIndex As String

        Dim strConfigNodeName As String


        Try
            Dim myProgWorkMgr As ApProgWorkMgr = ApConfig.apProgMgr

            ' Stamps the request time into the parameters before any work, so it is present even
            ' on early returns.
            HashtableAddValue(htParams, K_DateTime, Date.Now.ToString, False)

            Dim strXMLConfig As String = HashtableGetString(htParams, K_XMLCONFIG, "")
            ' A config node named through K_XMLCONFIG becomes the new default node. If none is
            ' named, the current default is used, so later calls without K_XMLCONFIG reuse the
            ' last one given.
            strConfigNodeName = configNodeName(strXMLConfig)
            If strConfigNodeName = "" Then
                strConfigNodeName = configNodeName("")
            Else
                configNodeName("") = strConfigNodeName
            End If

            Dim strFromProjectionFileName As String
            ' Only read when projection is requested. Otherwise the local stays Nothing and is
            ' passed that way to doProjection.
            If bNeedProjection Then
                strFromProjectionFileName = _
                    myProgWorkMgr.GetFunctionParam(strConfigNodeName, RELATEDNAME, "FromProjectionFileName", "")
                HashtableAddValue(htParams, "FromProjectionFileName", strFromProjectionFileName, False)
            End If

            Try
                ' Snap tolerance is stored as an Integer, so a numeric string such as "2.6"
                ' becomes 3. A non-numeric value such as "abc" gives the default of 6.
                s = myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, K_SNAPTOLERANCENUMCELLS, "")
                If IsNumeric(s) Then
                    dSnapToleranceNumCells = CType(s, Integer)
                Else
                    dSnapToleranceNumCells = 6
                End If
            Catch ex As Exception
                dSnapToleranceNumCells = 6
            End Try

            Try
                ' Search tolerance keeps fractional values and defaults to half a cell.
                s = myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, K_SEARCHTOLERANCENUMCELLS, "")
                If IsNumeric(s) Then
                    dSearchToleranceNumCells = CType(s, Double)
                Else
                    dSearchToleranceNumCells = 0.5
                End If

            Catch ex As Exception
                dSearchToleranceNumCells = 0.5
            End Try

            Try
                ' Tolerance used when searching the linear reference layer; defaults to 10 cells.
                s = myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, K_LINEARREFSEARCHTOLERANCENUMCELLS, "")
                If IsNumeric(s) Then
                    dLinearRefSearchToleranceNumCells = CType(s, Double)
                Else
                    dLinearRefSearchToleranceNumCells = 10
                End If
            Catch ex As Exception
                dLinearRefSearchToleranceNumCells = 10
            End Try


            Try
                ' Debug level comes from the request, not the config. It is set only when numeric
                ' and is otherwise left at its current shared value.
                s = HashtableGetString(htParams, K_WEBDEBUG, "")
                If IsNumeric(s) Then
                    lWebDebug = CType(s, Integer)
                    WebDebug = lWebDebug
                End If
            Catch ex As Exception
            End Try

            Try
                ' A cleanup threshold of 0 is the default when no usable value is configured.
                s = myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, K_CLEANUPTHRESHOLDNUMCELLS, "")
                If IsNumeric(s) Then
                    dCleanupThresholdNumCells = CType(s, Double)
                Else
                    dCleanupThresholdNumCells = 0
                End If
            Catch ex As Exception
                dCleanupThresholdNumCells = 0
            End Try
            ' Publishes the resolved tolerances so that doDelineationWork and its helpers can read
            ' them from the hashtable.
            HashtableAddValue(htParams, K_SNAPTOLERANCENUMCELLS, dSnapToleranceNumCells, False)
            HashtableAddValue(htParams, K_SEARCHTOLERANCENUMCELLS, dSearchToleranceNumCells, False)
            HashtableAddValue(htParams, K_LINEARREFSEARCHTOLERANCENUMCELLS, dLinearRefSearchToleranceNumCells, False)
            HashtableAddValue(htParams, K_CLEANUPTHRESHOLDNUMCELLS, dCleanupThresholdNumCells, False)

            Dim pFunctionNode As MSXML2.IXMLDOMNode
            ' When a custom function node is named, data path and layer lists are read from its
            ' GlobalPointDelineation function instead of the standard config node.
            Dim strCustomFuncNodeName As String = Trim(HashtableGetString(htParams, k_CUSTOMFUNCTIONNODE, ""))

            Dim strGlobalDataPath As String
            If strCustomFuncNodeName <> "" Then
                ' XPath into the custom node. If the node is absent, strGlobalDataPath stays
                ' Nothing.
                pFunctionNode = myProgWorkMgr.pXMLMgr.GetNodeByName(strCustomFuncNodeName & "/ApFunction[@TagName='GlobalPointDelineation']/" & K_DATAPATH, Nothing)
                If Not pFunctionNode Is Nothing Then
                    strGlobalDataPath = pFunctionNode.text
                End If
            Else

                strGlobalDataPath = _
                    myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, K_DATAPATH, "")
            End If

            Dim sDataPath As String
            ' Ensures a trailing backslash for later path joins: a path without one gets it
            ' appended, and a path already ending in one is left unchanged. The hashtable receives
            ' the raw path, while sDataPath goes to doDelineationWork.
            sDataPath = IIf(Right(strGlobalDataPath, 1) = "\", strGlobalDataPath, strGlobalDataPath & "\")
            HashtableAddValue(htParams, K_DATAPATH, strGlobalDataPath, True)

            ' Reuses the variable for a different setting, the global data path, which is the one
            ' actually opened as the feature workspace.
            strGlobalDataPath = _
                myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, K_GLOBALDATAPATH, "")
            '*** Open feature workspace from data path
            pFeatureWorkspace_GlobalDataPath = myProgWorkMgr.pUtils.OpenFeatureWorkspace(strGlobalDataPath)
            ' Without the workspace nothing else can be opened. The early return still runs the
            ' Finally block, where WorkspaceEdit is Nothing and only COM releases happen.
            If pFeatureWorkspace_GlobalDataPath Is Nothing Then
                HashtableAddValue(htParams, "RETURNMSG", "Cannot load global workspace from " & strGlobalDataPath, True)
                write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & strGlobalDataPath, True, -1, True)
                Return htParams
            Else
                HashtableAddValue(htParams, K_GLOBALDATAPATH, pFeatureWorkspace_GlobalDataPath, False)
            End If

            '*** Open feature class in feature workspace    
            '.. cu polygon feature layer
            Dim pCUPolygons As ApLayers
            Dim pApLayer_CUPolygon As ApLayer
            ' The layer list passed in under K_GLOBALLAYERS takes priority. Its CU polygon layer
            ' must already hold an opened layer.
            pCUPolygons = HashtableGetValue(htParams, K_GLOBALLAYERS, Nothing, True)
            If Not pCUPolygons Is Nothing Then
                pApLayer_CUPolygon = pCUPolygons.GetApLayerByTagName(LN_CUPOLYGON)
                Dim pFeatureLayer_CU As IFeatureLayer = pApLayer_CUPolygon.pLayer
                pFeatureClass_cu_PD = pFeatureLayer_CU.FeatureClass
            Else
                ' Fallback: build the layer list from the GlobalLayers XML node and open the CU
                ' polygon class by layer name in the global workspace.
                Dim pFunctionNode2 As MSXML2.IXMLDOMNode
                If strCustomFuncNodeName <> "" Then
                    pFunctionNode2 = _
                        myProgWorkMgr.pXMLMgr.GetNodeByName(strCustomFuncNodeName & "/ApFunction[@TagName='GlobalPointDelineation']/" & K_LayersNode & "[@TagName='GlobalLayers']", Nothing)
                Else
                    pFunctionNode2 = _
                        myProgWorkMgr.GetFunctionParamNode(strConfigNodeName, K_GLOBALDELINEATION, K_LayersNode & "[@TagName='GlobalLayers']", "")
                End If
                If Not pFunctionNode2 Is Nothing Then
                    pCUPolygons = myProgWorkMgr.GetApLayers(pFunctionNode2, "TagName")
                    pApLayer_CUPolygon = pCUPolygons.GetApLayerByTagName(LN_CUPOLYGON)
                    pFeatureClass_cu_PD = myProgWorkMgr.pUtils.OpenFeatureClass(pFeatureWorkspace_GlobalDataPath, Trim(pApLayer_CUPolygon.Name))
                End If
            End If

            ' When no layer list could be found, this whole block is skipped. The point is then
            ' not projected, no HUC lookup runs and strHucIndex stays Nothing.
            If Not pCUPolygons Is Nothing Then
                If pFeatureClass_cu_PD Is Nothing Then
                    HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & pApLayer_CUPolygon.Name & " from " & strGlobalDataPath, True)
                    write2Log("CUPolygon_ERR Cannot find " & pApLayer_CUPolygon.Name & " from " & strGlobalDataPath, True, -1, True)
                    Return htParams
                End If
                Dim pSpatialDataset_GlobalCU As IGeoDataset
                pSpatialDataset_GlobalCU = pFeatureClass_cu_PD
                ' The CU polygon class's spatial reference is the target for projecting the outlet
                ' point.
                pSpatialReference_Global = pSpatialDataset_GlobalCU.SpatialReference

                ' Field indexes must be refreshed against the opened class before pApField.index
                ' is read for the NAME field.
                pApLayer_CUPolygon.Fields.UpdateFieldsIndex(pFeatureClass_cu_PD)
                pApFields = pApLayer_CUPolygon.Fields
                pApField = pApFields.GetApFieldByName("NAME")

                HashtableAddValue(htParams, LN_CUPOLYGON, pFeatureClass_cu_PD, False)
                ' Auxiliary layers are handed to later steps through the hashtable under their tag
                ' names; any of them may be Nothing.
                Dim pApLayer_HUCEdge As ApLayer = pCUPolygons.GetApLayerByTagName(LN_HUCEDGE)
                HashtableAddValue(htParams, LN_HUCEDGE, pApLayer_HUCEdge, False)
                Dim pApLayer_HUCJunction As ApLayer = pCUPolygons.GetApLayerByTagName(LN_HUCJUNCTION)
                HashtableAddValue(htParams, LN_HUCJUNCTION, pApLayer_HUCJunction, False)
                Dim pApLayer_ExcludePoly As ApLayer = pCUPolygons.GetApLayerByTagName(LN_EXCLUDEPOLY)
                HashtableAddValue(htParams, LN_EXCLUDEPOLY, pApLayer_ExcludePoly, False)
                Dim pApLayer_LinearRefLayer As ApLayer = pCUPolygons.GetApLayerByTagName(LN_LINEARREFLAYER)
                HashtableAddValue(htParams, LN_LINEARREFLAYER, pApLayer_LinearRefLayer, False)

                s = myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, K_LINEARREFNETWORKNAME, "")
                HashtableAddValue(htParams, K_LINEARREFNETWORKNAME, s, False)

                s = myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, K_NETWORKNAME, "")
                HashtableAddValue(htParams, K_NETWORKNAME, s, False)

                s = myProgWorkMgr.GetFunctionParam(strConfigNodeName, K_GLOBALDELINEATION, "RelationshipName", "")
                HashtableAddValue(htParams, "RelationshipName", s, False)


                ' Records the point's coordinates before projection, so the hashtable holds the
                ' caller's original X and Y.
                If Not pPoint Is Nothing Then
                    HashtableAddValue(htParams, "X", pPoint.X, False)
                    HashtableAddValue(htParams, "Y", pPoint.Y, False)
                End If
                If Not pMap Is Nothing Then
                    pSpatialReference_Map = pMap.SpatialReference
                End If
                ' Projects the point into the global spatial reference, using the map's reference
                ' or the configured projection file as the source.
                pPoint = doProjection(pPoint, pSpatialReference_Global, pSpatialReference_Map, htParams("FromProjectionFileName"), strFromProjectionFileName)

                '*** Identify HUC unit that outlet point is within
                strHucIndex = getHucIndex(pPoint, pFeatureClass_cu_PD, pApField.index)
                If (WebDebug And WebDebugFlag.allDebug) = WebDebugFlag.allDebug Then _
                    write2Log("Point.x, Point.y=" & pPoint.X & ", " & pPoint.Y _
                              & " hucindex, " & strHucIndex, False, -1, True)

                ' A point outside every CU polygon stops the run with "HucUnitNotFound".
                If Trim(strHucIndex) = "" Then
                    HashtableAddValue(htParams, "RETURNMSG", "HucUnitNotFound", False)
                    Return htParams
                End If
            End If
            Dim pXMLSubSubNode As MSXML2.IXMLDOMNode
            Dim pApLayers As ApLayers
            ' DataLayers come from the custom node when one is named, otherwise from the standard
            ' config. They may stay Nothing and are passed as is to doDelineationWork.
            If strCustomFuncNodeName <> "" Then
                pXMLSubSubNode = _
                    myProgWorkMgr.pXMLMgr.GetNodeByName(strCustomFuncNodeName & "/ApFunction[@TagName='GlobalPointDelineation']/" _
                                                       & K_LayersNode & "[@TagName='DataLayers']", Nothing)
            Else
                pXMLSubSubNode = _
                    myProgWorkMgr.GetFunctionParamNode(strConfigNodeName, K_GLOBALDELINEATION, _
                                                       K_LayersNode & "[@TagName='DataLayers']", "")
            End If

            If Not pXMLSubSubNode Is Nothing Then
                pApLayers = myProgWorkMgr.GetApLayers(pXMLSubSubNode, "TagName")
                i = pApLayers.Count
            End If

            ' Second lookup of the relationship name under a function named "RelationshipName". It
            ' is written to the same key as the lookup above.
            s = myProgWorkMgr.GetFunctionParam(strConfigNodeName, "RelationshipName", "RelationshipName", "")
            HashtableAddValue(htParams, "RelationshipName", s, False)

            Dim pXMLNode_tgtLayers As MSXML2.IXMLDOMNode
            pXMLNode_tgtLayers = _
                myProgWorkMgr.GetFunctionParamNode(strConfigNodeName, K_GLOBALDELINEATION, _
                K_LayersNode & "[@TagName='TargetLayers']", "")

            If (WebDebug And WebDebugFlag.allDebug) = WebDebugFlag.allDebug Then write2Log("pXMLNode is nothing=" & CStr(pXMLNode_tgtLayers Is Nothing) & _
                                                                 "(pMap is Nothing)=" & CStr(pMap Is Nothing), True, lStartTime, True)

            Dim oApLayers As ApLayers
            ' TargetLayers from the XML are used only when no layer list was passed in under
            ' K_GLOBALLAYERS.
            oApLayers = HashtableGetValue(htParams, K_GLOBALLAYERS, Nothing, True)
            If (oApLayers Is Nothing) AndAlso (Not pXMLNode_tgtLayers Is Nothing) Then
                oApLayers = myProgWorkMgr.GetApLayers(pXMLNode_tgtLayers, "TagName")
                If (WebDebug And WebDebugFlag.allDebug) = WebDebugFlag.allDebug Then write2Log("(pMap is Nothing)=" & CStr(pMap Is Nothing), True, lStartTime, True)
            End If
            '*** Get TargetLayers as ApLayers from pXMLNode_tgtLayers
            If Not (oApLayers Is Nothing) Then
                ' Resolves each ApLayer to an actual layer object, with pMap passed in for that
                ' lookup.
                i = GetPLayers(pMap, oApLayers, myProgWorkMgr, Nothing, Nothing)
                For Each oApLayer As ApLayer In oApLayers
                    ' Each target layer is published under its own tag name so that later steps
                    ' can fetch it directly.
                    HashtableAddValue(htParams, oApLayer.TagName, oApLayer, False)
                    If (WebDebug And WebDebugFlag.allDebug) = WebDebugFlag.allDebug Then write2Log("(oApLayer.pLayer is Nothing)=" & CStr(oApLayer.pLayer Is Nothing) & oApLayer.TagName _
                    & " , " & oApLayer.Name & ", " & oApLayer.Alias, True, lStartTime, True)
                Next
            Else
                ' With no target layers there is nowhere to write the watershed, so the run stops
                ' here.
                HashtableAddValue(htParams, "TargetLayersNotDefined", "TargetLayers XML Node is not defined", False)
                HashtableAddValue(htParams, "RETURNMSG", "TargetLayers XML Node is not defined", False)
                Return htParams
            End If
            Dim pApLayerGlobWatershed As ApLayer
            ' Looks the watershed polygon layer up by tag first and falls back to matching by
            ' name.
            pApLayerGlobWatershed = oApLayers.GetApLayerByTagName(LN_GLOBALWATERSHED)
            If pApLayerGlobWatershed Is Nothing Then
                pApLayerGlobWatershed = oApLayers.GetApLayerByName(LN_GLOBALWATERSHED)
            End If
            If Not pApLayerGlobWatershed Is Nothing Then
                pFeatureLayer = pApLayerGlobWatershed.pLayer
                If Not pFeatureLayer Is Nothing Then
                    pFeatureClass_GlobalWShed = pFeatureLayer.FeatureClass
                    ' Refreshes field indexes against the live class so later attribute writes use
                    ' correct positions.
                    If Not pFeatureClass_GlobalWShed Is Nothing Then pApLayerGlobWatershed.Fields.UpdateFieldsIndex(pFeatureClass_GlobalWShed)
                End If
            End If
            If (WebDebug And WebDebugFlag.allDebug) = WebDebugFlag.allDebug Then write2Log("fcWatershed is nothing=" & CStr(pFeatureClass_GlobalWShed Is Nothing), False, -1, True)

            Dim pApWatershedPoints As ApLayer
            ' Same tag-then-name lookup for the watershed point layer.
            pApWatershedPoints = oApLayers.GetApLayerByTagName(LN_GLOBALWATERSHEDPOINT)
            If pApWatershedPoints Is Nothing Then
                pApWatershedPoints = oApLayers.GetApLayerByName(LN_GLOBALWATERSHEDPOINT)
            End If
            If Not pApWatershedPoints Is Nothing Then
                pFeatureLayer = pApWatershedPoints.pLayer
                If Not pFeatureLayer Is Nothing Then
                    pFeatureClass_GlobalWShedPoint = pFeatureLayer.FeatureClass
                    If Not pFeatureClass_GlobalWShedPoint Is Nothing Then pApWatershedPoints.Fields.UpdateFieldsIndex(pFeatureClass_GlobalWShedPoint)
                End If
            End If
            If (WebDebug And WebDebugFlag.allDebug) = WebDebugFlag.allDebug Then write2Log("fcWatershedPoint is nothing=" & CStr(pFeatureClass_GlobalWShedPoint Is Nothing), False, -1, True)

            ' Both the polygon and the point class are required. If only the point class is
            ' missing, no message is added.
            If Not (pFeatureClass_GlobalWShed Is Nothing Or pFeatureClass_GlobalWShedPoint Is Nothing) Then
                If Not pPoint Is Nothing Then

                    Dim pDataset As IDataset
                    pDataset = pFeatureClass_GlobalWShed
                    Dim pWorkspace As IWorkspace
                    pWorkspace = pDataset.Workspace
                    ' The edit session is opened on the workspace that owns the watershed polygon
                    ' class, so edits to both target classes must live there.
                    WorkspaceEdit = pWorkspace

                    Dim bNeedToStartEditing As Boolean = False
                    If Not bNeedToStartEditing Then
                        ' bNeedToStartEditing is always False here, so editing starts every time
                        ' without undo/redo. The Finally block later commits or discards the
                        ' edits.
                        WorkspaceEdit.StartEditing(False)

                        WorkspaceEdit.StartEditOperation()
                    End If
                    ' doDelineationWork returns the hashtable that becomes the method's result, so
                    ' anything it adds reaches the caller.
                    htParams = doDelineationWork(pPoint, pMap, pApLayers, sDataPath, strHucIndex, _
                                                 pFeatureClass_GlobalWShed, _
                                                 pFeatureClass_GlobalWShedPoint, _
                                                 pFeatureWorkspace_GlobalDataPath, bNeedToStartEditing, htParams)
                Else
                    HashtableAddValue(htParams, "pPoint is Nothing", pPoint Is Nothing, False)
                End If
            Else
                ' Reports the missing layer by its configured name, or by the tag constant when
                ' the layer entry itself was not found.
                If pFeatureClass_GlobalWShed Is Nothing Then
                    HashtableAddValue(htParams, "RETURNMSG", If(pApLayerGlobWatershed Is Nothing, LN_GLOBALWATERSHED, pApLayerGlobWatershed.Name) & " layer not found.", False)
                End If
            End If

            Try
                ' When the request sets ForWS above 0, the current value of the shared s field is
                ' copied into K_WSMsg. Any error while doing so is recorded there instead.
                i = HashtableGetInteger(htParams, K_ForWS, 0)
                If (WebDebug And WebDebugFlag.apErrMessage) = WebDebugFlag.apErrMessage Then write2Log("ForWS=" & i, False, -1, True)
                If i > 0 Then
                    HashtableAddValue(htParams, K_WSMsg, s, True)
                End If
            Catch ex As Exception
                HashtableAddValue(htParams, K_WSMsg, ex.Message & "," & ex.StackTrace, False)

            End Try

            ' Reached only when the body finishes without throwing; early returns leave bSuccess
            ' False.
            bSuccess = True

        Catch ex As Exception
            ' Any unhandled failure is logged with timing and returned to the caller in
            ' "RETURNMSG". The Finally block then discards the edits, because bSuccess is False.
            write2Log("err_doGlobalDelineationWork:" & ex.ToString, True, lStartTime, True)

            HashtableAddValue(htParams, "RETURNMSG", ex.ToString, False)

            bSuccess = False
            Return htParams
        Finally
            ' Runs on every exit path, including the early returns and the Catch block's return.
            If (WebDebug And WebDebugFlag.allDebug) = WebDebugFlag.allDebug Then _
                write2Log("ds_doGlobalDelineationWork", True, lStartTime, True)
            Try

                ' The edit session is closed here on every path, including after an exception.
                ' bSuccess is cleared if StopEditOperation fails, so edits are saved only when
                ' both the main body and that call succeed.
                If Not WorkspaceEdit Is Nothing Then
                    Try
                        If Not bStartedEditing Then
                            WorkspaceEdit.StopEditOperation()
                        End If
                    Catch ex As Exception
                        bSuccess = False
                        write2Log("err_SavingEdit:" & ex.Message & ", " & ex.StackTrace, True, lStartTime, True)
                        HashtableAddValue(htParams, "RETURNMSG", "Watershed could not be saved. \n" & Date.Now, False)
                    End Try
                    If Not bStartedEditing Then
                        StopEditing(WorkspaceEdit, bSuccess)
                    Else
                        WorkspaceEdit.StopEditing(bSuccess)
                    End If
                End If
                ' Releases the COM references to the CU polygon class and the global workspace
                ' after the edit session closes. The hashtable still holds the CU class under
                ' LN_CUPOLYGON.
                If Not pFeatureClass_cu_PD Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureClass_cu_PD)
                    pFeatureClass_cu_PD = Nothing
                End If
                If Not pFeatureWorkspace_GlobalDataPath Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureWorkspace_GlobalDataPath)
                    pFeatureWorkspace_GlobalDataPath = Nothing
                End If

            Catch ex As Exception
                ' Failures while closing the session or releasing objects are shown in a message
                ' box and logged, and are not rethrown.
                MsgBox("DoGlobalDelineationWork: " & ex.ToString)
                write2Log("err_Finally:" & ex.Message & ", " & ex.StackTrace, True, lStartTime, True)
            End Try
            If (WebDebug And WebDebugFlag.allDebug) = WebDebugFlag.allDebug Then _
                write2Log("ds_doGlobalDelineationWork_AfterStopEditing", True, lStartTime, True)
            ' Forces a collection so the released COM wrappers are cleaned up before the method
            ' returns.
            GC.Collect()

        End Try

        ' Normal exit: the hashtable carries the delineation results and any messages added along
        ' the way.
        Return htParams

    End Function


End Class

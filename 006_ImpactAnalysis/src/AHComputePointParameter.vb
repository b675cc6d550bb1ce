' Implements an ArcMap command that fills parameter fields of point features, each value computed
' by a COM operation object named in the configuration XML. OnClick reads the PointParams field
' list from the configuration, lets the user adjust it in a dialog and passes the result to
' ComputePointParamsWp. ComputePointParamsWk does the per-feature work: it builds one WshParam per
' required field, walks the point features inside an edit session and writes the results back.
' When m_bHasIndexedLayer is set, each point is first located in a polygon index layer, and the
' parameter layers are rebound to a per-polygon geodatabase under a configured folder.
' ExtParametersByPoint evaluates the operators for one feature, sharing the map, program manager,
' field list and current feature through a keyed collection.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ApFramework9
Imports WSHPTools9
Imports MSXML2

Imports ESRI.ArcGIS.Editor
Imports ADODB

<ComClass(AHComputePointParameter.ClassId, AHComputePointParameter.InterfaceId, AHComputePointParameter.EventsId)> _
Partial Public Class AHComputePointParameter
    Inherits BaseCommand

    ''' <summary>
    ''' Field list for the PointParams function, loaded from the configuration in OnClick and
    ''' replaced by the dialog's edited copy before processing starts.
    ''' </summary>
    Private m_paramApFields As ApFields
    Private m_paramCompMethods As Hashtable
    ''' <summary>
    ''' When true, ComputePointParamsWk looks up each point in the CUPolygon layer and rebinds
    ''' parameter layers per polygon; otherwise points are processed against the layers already in
    ''' apLayers.
    ''' </summary>
    Private m_bHasIndexedLayer As Boolean
    ''' <summary>
    ''' Root folder of the per-polygon data, read from or saved to the
    ''' GlobalPointDelineation/DataPath configuration parameter and always ending in a backslash
    ''' once ComputePointParamsWk has normalized it.
    ''' </summary>
    Private m_globaldatapath As String
    Private m_activenode As String

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs feed the ComClass attribute, so changing them creates a different COM identity
    ''' and breaks existing registrations and toolbar references.
    ''' </summary>
    Public Const ClassId As String = "25081b40-ec88-4345-9a13-1d118e1b7d78"
    Public Const InterfaceId As String = "5786f494-87fd-4cd3-a71a-4941680d693e"
    Public Const EventsId As String = "d7cc44b0-5f5d-46d5-bc49-b38bb9cc38b3"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class in the ArcMap commands component category so ArcMap can list it as a
    ''' command; Unreg below removes that entry.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register
        MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_helpTopic As String
    Private m_apConfigImpact As ApConfigImpact
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass

    ''' <summary>
    ''' Sets only the display strings; the application hook and document are not available until
    ''' OnCreate runs.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        Try
            m_caption = "Compute Point Parameters"
            m_category = "ImpactAnalysis"
            m_message = "Compute Point Parameters"
            m_toolTip = "Compute Point Parameters"
            m_name = "ComputePointParameters"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Everything is wired up only when the hook is an ArcMap application; any other hook leaves
    ''' m_app and m_doc as Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf (hook) Is IMxApplication Then

                m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)
                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")


                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "Compute Point Parameters"
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Builds the compiled-help path from the topic, e.g. "Compute Point Parameters"
                ' becomes "::/ARCHYDRO_rtf/Compute_Point_Parameters"; the IIf above falls back to
                ' the caption if the topic is blank.
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 254


            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, _
                Microsoft.VisualBasic.MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim Response As Boolean
        Dim pApFieldsNode As IXMLDOMNode
        Dim frmParams As frmParameters
        Try
            'Check whether the document is saved, if not, ask the user to save it
            Response = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip, False)

            ' Stops unless the document is saved, which IsDocumentSaved checks and prompts for.
            If Not Response Then Exit Sub

            ' Map and active view are refreshed on every click because the user may have switched
            ' documents or focus maps since OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursorClass
            m_activeView = m_map

            ' Looks up the ApFields element tagged ApFields under the PointParams function of the
            ' configuration node; without it there is nothing to compute, so the command stops
            ' with a message.
            pApFieldsNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "PointParams", "ApFields[@TagName='ApFields']", "")
            If Not pApFieldsNode Is Nothing Then
                m_paramApFields = ApConfig.apProgMgr.GetApFields(pApFieldsNode)
            Else
                MsgBox("PointParams node not defined under ApFunctions!")
                Exit Sub
            End If
            frmParams = New frmParameters(m_paramApFields, 0)
            frmParams.ShowDialog()
            If frmParams Is Nothing Then Exit Sub
            ' A cancelled dialog leaves m_paramApFields as loaded from the configuration and
            ' starts no processing.
            If frmParams.bCancel Then
                frmParams.Dispose()
                frmParams = Nothing
                Exit Sub
            End If
            ' Keeps the field list as edited in the dialog, including which fields the user marked
            ' Required, before handing off to ComputePointParamsWp.
            m_paramApFields = frmParams.cApFields
            frmParams.Dispose()
            ComputePointParamsWp(0)
        Catch ex As Exception
            ' Errors whose message equals the ApCancel code (case-insensitive) are treated as a
            ' user cancel and shown silently.
            If StrComp(ex.Message, ApErrorCode.ApCancel, CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            Exit Sub
        Finally
            frmParams = Nothing
        End Try
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is always available; the saved-document and configuration checks happen
            ' in OnClick instead.
            Return True
        End Get

    End Property

    ''' <summary>
    ''' Returns a status string: a success message, an empty string when the user declines to
    ''' process all features, an error text, or Nothing when no data folder is chosen.
    ''' </summary>
    Public Function ComputePointParamsWk(ByVal apLayers As ApLayers, ByVal title As String, _
                                ByVal cApFields As ApFields, _
                                Optional ByVal ApLayersIndexed As ApLayers = Nothing) As String

        Dim pWorkspace As IWorkspace
        'Get the Point Feature Class
        Dim pApLayer As ApLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pDs As IDataset
        Dim pGeoDs As IGeoDataset
        Dim pApLayer4IndexFC As ApLayer
        Dim pFeatureLayer4IndexFC As IFeatureLayer
        Dim pFeatureClass4IndexFC As IFeatureClass
        Dim pIndexField As ApField
        Dim iIndex As Integer
        Dim pOtherSR As ISpatialReference
        Dim pDeltName As String
        Dim sDeltName As String
        Dim pLayerNameFC As String
        Dim pDeltFileNames As dCollection
        Dim sdDeltFileName As String
        Dim sIndexValue As String
        Dim pExtractParams As New ExtractParams
        Dim pWshParamsCol As New dCollection

        Dim pApField As ApField
        Dim sOperation As String
        Dim sOpName As String
        Dim objOp As IWshParamOp
        Dim returnMessage As String
        Dim pWshParam As WshParam
        Dim pSpRefInFc As ISpatialReference
        Dim bProjectToDelt As Boolean
        Dim pPointGeom As IGeometry
        Dim pPtFC4APoint As IPoint

        Dim pApLayer4Params As ApLayer
        Dim pApLayerMatch As ApLayer

        Dim lNotifyUser As Long
        Dim sFeatureClassName As String

        Dim bHasSelection As Boolean
        Dim bHasValues As Boolean
        Dim startedEditing As Boolean = False
        Dim lCount As Long

        Dim pFCursor As IFeatureCursor
        Dim pSelectionSet As ISelectionSet

        Dim pFeature As IFeature
        Dim pField4Value As ApField
        Dim sValueString As String
        Dim sFormat As String
        Dim strMsg As String
        Dim sExtResult As String

        Try
            pApLayer = apLayers.GetApLayerByTagName("Point")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            pApField = pApLayer.Fields.GetApFieldByTagName("HYDROID")
            pGeoDs = pFeatureClass
            pOtherSR = pGeoDs.SpatialReference
            ' The point layer's spatial reference falls back to the map's, so a projection
            ' comparison is still possible when the feature class has none.
            If pOtherSR Is Nothing Then pOtherSR = m_map.SpatialReference
            If m_bHasIndexedLayer Then
                pApLayer4IndexFC = apLayers.GetApLayerByTagName("CUPolygon")
                pFeatureLayer4IndexFC = pApLayer4IndexFC.pLayer
                pFeatureClass4IndexFC = pFeatureLayer4IndexFC.FeatureClass
                pApLayer4IndexFC.Fields.UpdateFieldsIndex(pFeatureClass4IndexFC)
                pIndexField = pApLayer4IndexFC.Fields.GetApFieldByTagName("NAME")
                pGeoDs = pFeatureClass4IndexFC
                pSpRefInFc = pGeoDs.SpatialReference
                bProjectToDelt = False
                ' Projection is decided by comparing spatial reference names only; matching names
                ' mean points are passed to the index lookup unchanged.
                If Not (pOtherSR Is Nothing) And Not (pSpRefInFc Is Nothing) Then
                    If pOtherSR.Name <> pSpRefInFc.Name Then
                        bProjectToDelt = True
                    End If
                End If
                sDeltName = "HYDRO_NET"
                m_globaldatapath = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GlobalPointDelineation", "DataPath", "")
                ' With no configured folder the user is asked once, and the choice is written back
                ' to the configuration so later runs skip the dialog.
                If m_globaldatapath = "" Then
                    Dim dlg As New FolderBrowserDialog
                    dlg.Description = "Select the data path to the preprocessed cataloging units"
                    dlg.ShowNewFolderButton = False
                    dlg.ShowDialog()
                    m_globaldatapath = dlg.SelectedPath
                    dlg.Dispose()
                    dlg = Nothing

                    ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "GlobalPointDelineation", "DataPath", m_globaldatapath, "")

                End If
                ' An empty path after the dialog means the user cancelled, so the function ends
                ' without editing anything.
                If m_globaldatapath = "" Then Exit Function
                m_globaldatapath = IIf(Right(m_globaldatapath, 1) = "\", m_globaldatapath, m_globaldatapath & "\")
            End If


            ' First pass binds each layer referenced by a required field to the live layer with
            ' the same tag in apLayers, using its table instead when the match has no feature
            ' layer.
            For Each pApField In cApFields
                If pApField.Required Then
                    If Not pApField.ApLayers Is Nothing Then
                        If pApField.ApLayers.Count > 0 Then
                            For Each pApLayer4Params In pApField.ApLayers
                                pApLayerMatch = apLayers.GetApLayerByTagName(pApLayer4Params.TagName)
                                If Not pApLayerMatch Is Nothing Then
                                    If Not pApLayerMatch.pLayer Is Nothing Then
                                        pApLayer4Params.pLayer = pApLayerMatch.pLayer
                                    Else
                                        pApLayer4Params.pTable = pApLayerMatch.pTable
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next pApField
            ' Collects one WshParam per usable required field, keyed by its sKeys;
            ' ExtParametersByPoint later looks these up by field name.
            pDeltFileNames = New dCollection
            For Each pApField In cApFields
                If pApField.Required Then
                    pWshParam = New WshParam
                    ' Additional parameters are parsed as "KEY=value" pairs separated by ";", so a
                    ' field string like "COMPMETHOD=x;CUSTOPNAME=y" yields the computation method
                    ' and the ProgID of the operator object.
                    Dim pfieldofscfresult As dCollection = pApField.GetAdditionalParams("", ";", "=", False)
                    sOperation = ""
                    sOpName = ""
                    If Not pfieldofscfresult Is Nothing Then
                        sOperation = pfieldofscfresult.GetValueString("COMPMETHOD")
                        sOpName = pfieldofscfresult.GetValueString("CUSTOPNAME")
                    End If
                    pWshParam.init(pApField.Name, sOperation)
                    If Trim(sOpName) = "" Then
                        ' Clearing Required here drops the field from both later loops, so
                        ' ExtParametersByPoint never looks up a WshParam that was not added.
                        pApField.Required = False
                        MsgBox("Custom operation CUSTOPNAME not defined in the XML for the parameter " & pApField.TagName & ". This parameter will not be computed.")
                        GoTo SkipDefOp
                    End If
                    objOp = TryToCreateObject(sOpName)
                    If objOp Is Nothing Then
                        pApField.Required = False
                        MsgBox("Custom operation " & sOpName & " used to compute parameter " & _
                               pApField.TagName & " not found. This parameter will not be computed.")
                        GoTo SkipDefOp
                    End If
                    ' added 8/2008 to make code more generic
                    pWshParam.pOperator = objOp
                    ' The shared collection passed to every operator's Evaluate carries the map,
                    ' program manager and field list; PFEATURE is added per feature in the loop
                    ' below.
                    pWshParamsCol.Add(m_map, "MAP")
                    pWshParamsCol.Add(ApConfig.apProgMgr, "PROGMGR")
                    pWshParamsCol.SetValue(cApFields, "CAPFIELDS")

                    pDeltFileNames.Add(pWshParam, pWshParam.sKeys)
                End If
SkipDefOp:
            Next


            ' Any non-empty message from GetSelectionFeatureLayer aborts the run; on success
            ' pFCursor holds the features to process and pSelectionSet is kept for restoring the
            ' selection afterwards.
            returnMessage = m_apConfigImpact.GetSelectionFeatureLayer(pFeatureLayer, pFCursor, lCount, pSelectionSet, bHasSelection)
            If returnMessage <> "" Then
                ComputePointParamsWk = "Could not get the selection set for " & pApLayer.Name & "."
                Exit Function
            End If
            ' When the returned flag is set the user is told no features are selected and asked
            ' whether to process all of them; Cancel returns an empty string before any edit
            ' session starts.
            If bHasSelection Then
                lNotifyUser = MsgBox("There are no selected features in the layer " & pApLayer.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                If lNotifyUser = vbCancel Then
                    ComputePointParamsWk = ""
                    Exit Function
                End If
            End If

            pDs = pFeatureClass
            pWorkspace = pDs.Workspace
            ' startedEditing records that an edit session exists so the Catch block knows whether
            ' there is anything to abort.
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            lCount = 0
            pFeature = pFCursor.NextFeature

            Do Until pFeature Is Nothing
                bHasValues = False
                Dim pPoint As IPoint
                ' For indexed runs the point is copied, optionally projected, and used to find the
                ' polygon containing it; its NAME value selects the folder holding that polygon's
                ' data.
                If m_bHasIndexedLayer Then
                    pPoint = pFeature.ShapeCopy
                    If Not ApLayersIndexed Is Nothing Then
                        If Not pFeatureClass4IndexFC Is Nothing Then
                            pPtFC4APoint = Nothing
                            ' Projection works on a fresh point with the same coordinates tagged
                            ' with the point layer's spatial reference, so the stored feature
                            ' geometry is never altered.
                            If bProjectToDelt Then
                                pPtFC4APoint = New Point
                                pPtFC4APoint.PutCoords(pPoint.X, pPoint.Y)
                                pPointGeom = pPtFC4APoint
                                pPointGeom.SpatialReference = pOtherSR
                                pPointGeom.Project(pSpRefInFc)
                            End If
                            If pPtFC4APoint Is Nothing Then
                                pPtFC4APoint = pPoint
                            End If
                            sIndexValue = ApConfigImpact.getHucIndex(pPtFC4APoint, pFeatureClass4IndexFC, pIndexField.index)
                        End If
                        If sIndexValue <> "" Then
                            sdDeltFileName = m_globaldatapath & sIndexValue
                        End If

                        ' Prefers a file geodatabase and falls back to a personal geodatabase;
                        ' e.g. with root "C:\cu\" and index "A1" it tries "C:\cu\A1\A1.gdb", then
                        ' "C:\cu\A1\A1.mdb".
                        If sIndexValue <> "" Then
                            sFeatureClassName = sdDeltFileName & "\" & sIndexValue & ".gdb"
                            If Not IO.Directory.Exists(sFeatureClassName) Then
                                sFeatureClassName = sdDeltFileName & "\" & sIndexValue & ".mdb"
                            End If
                        End If
                        ' A missing data source only raises a warning; processing continues with
                        ' SetpLayer4ApLayers for that path.
                        If Not IO.File.Exists(sFeatureClassName) AndAlso Not IO.Directory.Exists(sFeatureClassName) Then
                            MsgBox("sDataPathLocalV = " & sFeatureClassName & " does not exist.")
                        End If
                        iIndex = ApConfigImpact.SetpLayer4ApLayers(ApLayersIndexed, m_map, sdDeltFileName, pDeltName, sFeatureClassName, pLayerNameFC, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' Rebinds the layers of required fields to those just loaded into
                        ' ApLayersIndexed, so each operator reads the data of the polygon
                        ' containing the current point.
                        For Each pApField In cApFields
                            If pApField.Required Then
                                If Not pApField.ApLayers Is Nothing Then
                                    If pApField.ApLayers.Count > 0 Then
                                        For Each pApLayer4Params In pApField.ApLayers
                                            pApLayerMatch = ApLayersIndexed.GetApLayerByTagName(pApLayer4Params.TagName)
                                            If Not pApLayerMatch Is Nothing Then
                                                pApLayer4Params.pLayer = pApLayerMatch.pLayer
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next pApField
                    End If
                End If
                ' The current feature is replaced in the shared collection before each evaluation
                ' so operators always see the point being processed.
                pWshParamsCol.SetValue(pFeature, "PFEATURE")

                sExtResult = ExtParametersByPoint(ApConfig.apProgMgr, cApFields, strMsg, pDeltFileNames, pWshParamsCol)
                ' ExtParametersByPoint returns a Boolean that is converted to a string and back
                ' here; a False result aborts the whole run and rolls back through the Catch
                ' block.
                If Not CBool(sExtResult) Then
                    Throw New Exception("Could not compute the parameters for feature " & pFeature.OID & ".")
                End If
                For Each pField4Value In cApFields
                    If pField4Value.Required Then
                        ' Field indexes are resolved lazily from the feature's fields and cached
                        ' on the ApField for later features; only indexes above zero are written.
                        If pField4Value.index < 0 Then
                            pField4Value.index = pFeature.Fields.FindField(pField4Value.Name)
                        End If
                        ' bHasValues becomes true for any required field with a valid index, even
                        ' if its computed value is blank, so such features are still stored.
                        If pField4Value.index > 0 Then
                            bHasValues = True
                            If Trim(pField4Value.Value) <> "" Then
                                sValueString = pField4Value.Value
                                If IsNumeric(sValueString) Then
                                    sFormat = ""
                                    Dim pfieldofscfFORMATsult As dCollection = pField4Value.GetAdditionalParams("", ";", "=", False)
                                    If Not pfieldofscfFORMATsult Is Nothing Then
                                        sFormat = pfieldofscfFORMATsult.GetValueString("FORMAT")
                                    End If
                                    ' Numeric results are formatted only when the field defines
                                    ' FORMAT, e.g. "12.3456" with FORMAT "0.00" is written as
                                    ' "12.35".
                                    If sFormat <> "" Then sValueString = Format(CType(sValueString, Double), sFormat)
                                End If
                                pFeature.Value(pField4Value.index) = sValueString
                            End If
                        End If
                    End If
                Next pField4Value

                If bHasValues Then
                    pFeature.Store()
                    lCount = lCount + 1
                    ' Every 1000 stored features the edits are saved and a new session and
                    ' operation started, keeping each edit operation bounded; a later failure
                    ' rolls back only the features since the last save.
                    If lCount = 1000 Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                        ApConfig.Editor.StartEditing(pWorkspace)
                        ApConfig.Editor.StartOperation()
                        lCount = 0
                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()
                    End If
                End If

                pFeature = pFCursor.NextFeature
            Loop
            ' Saves the final partial batch; MSG is read from the shared collection because strMsg
            ' is passed to ExtParametersByPoint by value.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            strMsg = pWshParamsCol.GetValueString("MSG")
            If strMsg <> "" Then MsgBox(strMsg)

            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            ' With the flag cleared, the original selection set is restored on the point layer
            ' after the cursor has been consumed.
            If Not bHasSelection Then
                m_apConfigImpact.ReAssignSelectionSet(m_map, pFeatureLayer, pSelectionSet)
            End If
            m_activeView.Refresh()
            ComputePointParamsWk = "Compute Point Parameters successfully completed!"
            Exit Function
        Catch ex As Exception
            ' On failure the open operation is closed and the session stopped without saving,
            ' discarding edits since the last 1000-feature save.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ComputePointParamsWk = ex.ToString()
            Exit Function
        Finally
            ' COM references are released explicitly so the cursor and workspace locks are freed
            ' without waiting for garbage collection.
            If Not (pFCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not (pWorkspace Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            If Not (pFeatureClass Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Creates a COM object from its ProgID on the local machine; any failure, such as an
    ''' unregistered class, yields Nothing so the caller can skip that parameter.
    ''' </summary>
    Public Function TryToCreateObject(ByVal sOpName As String) As Object
        Dim objOp As Object

        Try
            objOp = CreateObject(sOpName, "")
            Return objOp
        Catch ex As Exception
            Return Nothing
        Finally
            objOp = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Computes every required field's value for the current feature by evaluating its WshParam,
    ''' returning False if any evaluation throws.
    ''' </summary>
    Public Function ExtParametersByPoint(ByVal pProgmgr As ApProgWorkMgr, ByVal cApFields As ApFields, _
                           Optional ByVal strMsg As String = "", Optional ByVal dWshParams As dCollection = Nothing, _
                           Optional ByVal dSupportingData As dCollection = Nothing) As Boolean
        Dim pApField As ApField
        Dim pWshParam As WshParam
        Dim sReturnMessage As String
        Try
            ' All values are cleared first so a field whose operator produces nothing does not
            ' keep the previous feature's result.
            For Each pApField In cApFields
                pApField.Value = ""
            Next pApField

            If Not dWshParams Is Nothing Then
                For Each pApField In cApFields
                    If pApField.Required Then
                        ' Looks up the WshParam by field name, which expects the sKeys it was
                        ' stored under to equal the name passed to init; the supporting data
                        ' carries MAP, PROGMGR, CAPFIELDS and PFEATURE to the operator.
                        pWshParam = dWshParams.GetValue(pApField.Name)
                        'Another parameter would be the map, the apWorkManager and the ApField being processed
                        'define supporting data collection
                        sReturnMessage = pWshParam.Evaluate(Nothing, cApFields, False, "", dSupportingData, Nothing)

                    End If
                Next pApField
            End If
            ExtParametersByPoint = True
        Catch ex As Exception
            ExtParametersByPoint = False
        Finally
            pApField = Nothing
        End Try
    End Function


End Class

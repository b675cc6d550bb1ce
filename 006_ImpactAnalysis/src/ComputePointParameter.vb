' Adds an ArcMap command that computes configured parameters for each selected or all point
' features and writes the results into the point layer's attribute fields. OnClick checks that the
' document is saved, reads the active dataset's PointParams field definitions from the framework
' XML configuration, then hands off to ComputePointParamsWp. ComputePointParamsWk builds one
' WshParam per field, each backed by a COM operator created from its CUSTOPNAME. It then walks the
' feature cursor inside an editor session, evaluates all parameters through ExtParametersByPoint
' and stores the formatted values. When the indexed-layer flag is set, each point is first located
' in a cataloging unit polygon, and the linked layers are repointed to that unit's own
' geodatabase.
Imports System.Windows.Forms
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Microsoft.office.interop.word
Imports ESRI.ArcGIS.Editor
Imports System.IO
Imports ApFramework9
Imports WSHPTools9
Imports ApUniqueIDMgr


<ComClass(ComputePointParameter.ClassId, ComputePointParameter.InterfaceId, ComputePointParameter.EventsId)> _
Partial Public Class ComputePointParameter
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    ''' <summary>
    ''' Field definitions loaded in OnClick from the PointParams ApFields node of the active
    ''' function dataset.
    ''' </summary>
    Private m_paramApFields As ApFields
    Private m_paramCompMethods As Hashtable
    ''' <summary>
    ''' When true, ComputePointParamsWk finds each point's cataloging unit and rebinds the indexed
    ''' layers to that unit's data before evaluating.
    ''' </summary>
    Private m_bHasIndexedLayer As Boolean
    ''' <summary>
    ''' Root folder of the per-unit data. It is read from the GlobalPointDelineation DataPath node,
    ''' or asked of the user, and is kept with a trailing backslash so a unit ID can be appended
    ''' directly.
    ''' </summary>
    Private m_globaldatapath As String
    ''' <summary>
    ''' Value of the ActiveNode attribute, used as the TagName that selects the ApFunctionDataset in
    ''' every XPath built below.
    ''' </summary>
    Private m_activenode As String

#Region "COM GUIDs"
    Public Const ClassId As String = "271f0073-c046-4edc-8021-912fe3ecad8f"
    Public Const InterfaceId As String = "69036102-9c07-4270-a3be-aa1b88664f0c"
    Public Const EventsId As String = "c42e480c-78f0-401d-8dc5-ce5044bfe572"
#End Region

#Region "Class Factory Component Registration "

    ''' <summary>
    ''' COM registration hooks: these add the command to, and remove it from, the ArcMap command
    ''' category through MxCommands when the assembly is registered for COM.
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
    Private m_apConfigImpact As ApConfigImpact
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Private m_helpTopic As String

    ''' <summary>
    ''' Sets the caption, tooltip and category shown in ArcMap. m_name is the identifier the
    ''' framework uses, so it must stay unique and is not localized.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Characterize Impact Point"       'localizable text 
            m_category = "ImpactAnalysis"    'localizable text
            m_message = "Characterize Impact Point"  'localizable text 
            m_toolTip = "Characterize Impact Point" 'localizable text
            m_name = "CharacterizeImpactPoint"       'unique id, non-localizable 
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, vbExclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when hosted by ArcMap. Under any other hook the application, document and
    ''' configuration fields stay Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")

                m_helpFile = ApConfig.helpFileName 'Tool's help file
                m_helpTopic = "Characterize Impact Point"
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Builds a compiled help path from the topic, e.g. "Characterize Impact Point"
                ' becomes "::/ARCHYDRO_rtf/Characterize_Impact_Point".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 243
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: the document must be saved, and the map pointers, active node and field
    ''' definitions must all be resolved before processing starts. Any failure ends the click.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try

            Dim res As Boolean

            Try
                ' Returns false when the user leaves the document unsaved, so nothing is computed
                ' on an unsaved map.
                res = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip)
                If Not res Then
                    Exit Sub
                End If

                'Set the pointers
                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_mouseCursor = New MouseCursor
                m_activeView = m_map

                Dim sNodePath As String
                ' XPath to the ImpactAnalysis dataset list, whose ActiveNode attribute names the
                ' dataset configuration in use.
                sNodePath = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"
                Dim xmlNode_functionConfigSelected As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sNodePath)
                m_activenode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(xmlNode_functionConfigSelected, "ActiveNode")

                ' Nested XPath: the dataset whose TagName is the active node, then its PointParams
                ' function, then the ApFields node holding the parameter definitions.
                Dim sRefNodePath As String = "FrameworkConfig/" & ApConfig.configNodeName("") & _
                                             "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & _
                                             m_activenode & "']/ApFunction[@TagName='PointParams']/ApFields[@TagName='ApFields']"
                Dim xmlNode_reference As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sRefNodePath)
                ' Without a PointParams definition there is nothing to compute, so the command
                ' stops after telling the user.
                If Not xmlNode_reference Is Nothing Then
                    m_paramApFields = ApConfig.apProgMgr.GetApFields(xmlNode_reference)
                Else
                    MsgBox("PointParams node not defined under ApFunctions!")
                    Exit Sub
                End If

                ComputePointParamsWp(0)

            Catch ex As Exception
                ' Exceptions whose message matches ApCancel mean the user cancelled, so they close
                ' the command silently. Every other message is shown.
                If StrComp(ex.Message, ApErrorCode.ApCancel, CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, vbInformation, m_caption)
                End If
            End Try

        Finally
        End Try
    End Sub


    ''' <summary>
    ''' The command is always available, whatever the document state.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Computes every field in cApFields for the target features of the "Point" layer in apLayers
    ''' and writes the values back. It returns a success text, the full exception text on failure,
    ''' or an empty or unset message when the user cancels or no data path is chosen.
    ''' </summary>
    Function ComputePointParamsWk(ByVal apLayers As ApLayers, ByVal title As String, ByVal cApFields As ApFields, Optional ByVal ApLayersIndexed As ApLayers = Nothing) As String

        Dim resMessage As String
        Dim doTransform As Boolean
        Dim startedEditing As Boolean = False

        Dim pFClass As IFeatureClass
        Dim pHucClass As IFeatureClass
        Dim pHucField As ApField
        Dim pSpatialRefCU As ISpatialReference
        Dim pSpatialRefMap As ISpatialReference
        Dim pGeoDataset As IGeoDataset
        Dim pPointIn As IPoint
        Dim pPointOutHuc As IPoint

        Dim pTargetFCursor As IFeatureCursor

        Dim sHucID As String
        Dim sHucPath As String
        Dim sDataPath As String
        Dim sFilePath As String
        Dim sWorkspacePath As String
        Dim pWorkspace As IWorkspace

        '------Local cursor pointers
        Dim sSelFCMessage As String
        Dim bAllFeatures As Boolean
        Dim iSelCount As Long
        Dim pSelectionSet As ISelectionSet

        Dim pWshParams As dCollection
        Dim pSupportingData As dCollection
        Dim pSupDataParams As dCollection
        Dim sValue As String
        Dim sMessage As String
        Dim pWshParam As WshParam

        Dim pApLayer As ApLayer
        Dim pFLayer As IFeatureLayer
        Dim pApField As ApField
        Dim lIndex As Integer
        Dim pFeature As IFeature

        Dim pRef As IWshParamOp
        Dim sCompMethod As String
        Dim sCustOpName As String

        Dim pProgParams As New ExtractParams

        Try
            'Create parameters collection for wshparam objects
            pSupportingData = New dCollection

            Dim pAppLayer As ApLayer

            ' The point layer must carry the "Point" tag. Its field indexes are refreshed against
            ' the feature class so that later index lookups match the current schema.
            pAppLayer = apLayers.GetApLayerByTagName("Point")
            pFLayer = pAppLayer.pLayer
            pFClass = pFLayer.FeatureClass
            pAppLayer.Fields.UpdateFieldsIndex(pFClass)
            pApField = pAppLayer.Fields.GetApFieldByTagName("HYDROID")

            pGeoDataset = pFClass
            ' Falls back to the map's spatial reference when the feature class reports none.
            pSpatialRefMap = pGeoDataset.SpatialReference
            If pSpatialRefMap Is Nothing Then
                pSpatialRefMap = m_map.SpatialReference
            End If

            ' Indexed mode: the "CUPolygon" layer supplies cataloging unit polygons, and its NAME
            ' field identifies which unit a point lies in.
            If m_bHasIndexedLayer Then

                Dim pApLayerCU As ApLayer

                pApLayerCU = apLayers.GetApLayerByTagName("CUPolygon")
                Dim pFLayerCU As IFeatureLayer
                pFLayerCU = pApLayerCU.pLayer
                pHucClass = pFLayerCU.FeatureClass

                pApLayerCU.Fields.UpdateFieldsIndex(pHucClass)
                pHucField = pApLayerCU.Fields.GetApFieldByTagName("NAME")

                pGeoDataset = pHucClass
                pSpatialRefCU = pGeoDataset.SpatialReference
                doTransform = False
                ' Reprojection is decided only by comparing spatial reference names. If either
                ' reference is missing, points are used as they are.
                If Not pSpatialRefMap Is Nothing And Not pSpatialRefCU Is Nothing Then
                    If (pSpatialRefMap.Name <> pSpatialRefCU.Name) Then doTransform = True
                End If

                Dim strGlobalFCPath As String = "HYDRO_NET"
                Dim sNodePath As String = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
                Dim xmlGlobalFCNode As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sNodePath)

                If Not xmlGlobalFCNode Is Nothing Then
                    m_globaldatapath = xmlGlobalFCNode.text
                End If

                ' With no configured path, the user picks a folder. The choice is written back
                ' into the XML node when that node exists, so later runs can reuse it.
                If m_globaldatapath = "" Then
                    'ask the user for the data path
                    Dim oBFD As New FolderBrowserDialog
                    oBFD.Description = "Select the data path to the preprocessed cataloging units"
                    oBFD.ShowNewFolderButton = False
                    oBFD.ShowDialog()
                    m_globaldatapath = oBFD.SelectedPath
                    oBFD.Dispose()
                    oBFD = Nothing

                    sNodePath = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
                    xmlGlobalFCNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sNodePath)

                    If Not xmlGlobalFCNode Is Nothing Then
                        xmlGlobalFCNode.text = m_globaldatapath
                    End If
                End If

                If m_globaldatapath <> "" Then
                    ' Ensures a trailing separator, e.g. a path ending in "Data" becomes "Data\".
                    ' An empty path (dialog cancelled) leaves the function before any editing
                    ' starts.
                    m_globaldatapath = IIf(Right(m_globaldatapath, 1) = "\", m_globaldatapath, m_globaldatapath & "\")
                Else
                    Exit Try
                End If
            End If

            Dim pAppLayerParam As ApLayer
            ' Binds each parameter's referenced layers to the live map layers of the same tag.
            ' Entries without a layer take the table instead.
            For Each pApField In cApFields
                If Not pApField.ApLayers Is Nothing Then
                    If pApField.ApLayers.Count > 0 Then
                        For Each pAppLayerParam In pApField.ApLayers
                            pApLayer = apLayers.GetApLayerByTagName(pAppLayerParam.TagName)
                            If Not pApLayer Is Nothing Then
                                If Not pApLayer.pLayer Is Nothing Then
                                    pAppLayerParam.pLayer = pApLayer.pLayer
                                Else
                                    pAppLayerParam.pTable = pApLayer.pTable
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            Dim pWshParamsOut As dCollection
            pWshParamsOut = New dCollection

            ' Builds the evaluator collection, keyed by sKeys, that ExtParametersByPoint looks up
            ' by field name. Fields without a usable operator are left out of it.
            For Each pApField In cApFields

                pWshParam = New WshParam
                pWshParams = pApField.GetAdditionalParams() 'in case the parameter is just a wsh there is no additional params
                If Not pWshParams Is Nothing Then
                    sCompMethod = pWshParams.GetValueString("COMPMETHOD")
                End If

                pWshParam.init(pApField.Name, sCompMethod)

                If Not pWshParams Is Nothing Then
                    sCustOpName = pWshParams.GetValueString("CUSTOPNAME")
                Else
                    sCustOpName = ""
                End If

                ' A field without an operator is marked not Required and skipped, so it is never
                ' evaluated and never written.
                If Trim(sCustOpName) = "" Then
                    pApField.Required = False
                    MsgBox("Custom operation CUSTOPNAME not defined in the XML for the parameter " & pApField.TagName & ". This parameter will not be computed.")
                    GoTo ExitNextField
                Else
                    ' CUSTOPNAME is a COM ProgID. A failed creation returns Nothing, not an
                    ' exception.
                    pRef = TryToCreateObject(sCustOpName)
                    If pRef Is Nothing Then
                        pApField.Required = False
                        MsgBox("Custom operation " & sCustOpName & " used to compute parameter " & pApField.TagName & " not found. This parameter will not be computed.")
                        GoTo ExitNextField
                    Else
                        pWshParam.pOperator = pRef
                    End If
                End If

                'create the supporting data
                pSupportingData.Add(m_map, "MAP")
                pSupportingData.Add(ApConfig.apProgMgr, "PROGMGR")
                pSupportingData.SetValue(cApFields, "CAPFIELDS")

                'add it to the collection
                pWshParamsOut.Add(pWshParam, pWshParam.sKeys)
ExitNextField:
            Next

            ' A non-empty return means the selection could not be read. bAllFeatures reports that
            ' nothing was selected and the cursor covers every feature.
            sSelFCMessage = m_apConfigImpact.GetSelectionFeatureLayer(pFLayer, pTargetFCursor, iSelCount, pSelectionSet, bAllFeatures)
            If sSelFCMessage <> "" Then
                resMessage = "Could not get the selection set for " & pAppLayer.Name & "."
                Exit Try
            End If

            If bAllFeatures Then
                If MsgBox("There are no selected features in the layer " & pAppLayer.Name & "." & vbCrLf & "Do you want to process all the features?", vbOKCancel, m_caption) = vbCancel Then
                    resMessage = ""
                    Exit Try
                End If
            End If

            Dim pDataSet As IDataset
            pDataSet = pFClass
            pWorkspace = pDataSet.Workspace

            ' start editing
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEditing = True

            ApConfig.Editor.StartOperation()
            Dim lCounter As Long
            lCounter = 0
            pFeature = pTargetFCursor.NextFeature
            Dim bHasLookupFields As Boolean

            ' One pass per target feature: optionally rebind layers to its unit, evaluate all
            ' parameters, then write the non-empty values.
            Do Until pFeature Is Nothing

                bHasLookupFields = False

                If m_bHasIndexedLayer Then
                    pPointIn = pFeature.ShapeCopy

                    If Not ApLayersIndexed Is Nothing Then

                        If Not pHucClass Is Nothing Then

                            pPointOutHuc = Nothing
                            If doTransform Then
                                ' Projects a new point built from the X and Y coordinates, so the
                                ' feature's geometry copy itself is never reprojected.
                                pPointOutHuc = New Point
                                pPointOutHuc.PutCoords(pPointIn.X, pPointIn.Y)
                                Dim pGeometry As IGeometry
                                pGeometry = pPointOutHuc
                                pGeometry.SpatialReference = pSpatialRefMap
                                pGeometry.Project(pSpatialRefCU)
                            End If

                            If pPointOutHuc Is Nothing Then
                                pPointOutHuc = pPointIn
                            End If

                            ' The returned identifier doubles as the unit's folder name and its
                            ' geodatabase file name.
                            sHucID = ApConfigImpact.getHucIndex(pPointOutHuc, pHucClass, pHucField.index)

                        End If


                        If sHucID <> "" Then
                            sHucPath = m_globaldatapath & sHucID  'gdb level
                        End If

                        If sHucID <> "" Then
                            ' For ID "A1" the data path is root\A1\A1.gdb. If that folder is
                            ' missing, root\A1\A1.mdb is tried.
                            sDataPath = sHucPath & "\" & sHucID & ".gdb"
                            If Not IO.Directory.Exists(sDataPath) Then sDataPath = sHucPath & "\" & sHucID & ".mdb"
                        End If
                        If Not IO.File.Exists(sDataPath) And Not IO.Directory.Exists(sDataPath) Then MsgBox("sDataPathLocalV = " & sDataPath & " does not exist.")

                        ' Repoints the indexed layers to the current unit's workspace. The loop
                        ' below then hands those layers to each parameter that references them by
                        ' tag.
                        lIndex = ApConfigImpact.SetpLayer4ApLayers(ApLayersIndexed, m_map, sHucPath, sWorkspacePath, sDataPath, sFilePath, Nothing, Nothing, Nothing, Nothing, Nothing)

                        'Set linked ApLayers pointers to the ApLayersIndexed
                        For Each pApField In cApFields
                            If Not pApField.ApLayers Is Nothing Then
                                If pApField.ApLayers.Count > 0 Then
                                    For Each pAppLayerParam In pApField.ApLayers
                                        pApLayer = ApLayersIndexed.GetApLayerByTagName(pAppLayerParam.TagName)
                                        If Not pApLayer Is Nothing Then
                                            pAppLayerParam.pLayer = pApLayer.pLayer
                                        End If
                                    Next
                                End If
                            End If
                        Next

                    End If
                End If


                pSupportingData.SetValue(pFeature, "PFEATURE")

                ' A false Boolean comes back as the string "False". The exception raised then
                ' triggers the rollback in Catch.
                sValue = ExtParametersByPoint(ApConfig.apProgMgr, cApFields, sMessage, pWshParamsOut, pSupportingData)
                If Not CBool(sValue) Then
                    Throw New Exception("Could not compute the parameters for feature " & pFeature.OID & ".")
                End If

                ' Field indexes are resolved once by name and cached on the ApField. Only positive
                ' indexes receive values.
                For Each pApField In cApFields
                    If pApField.index < 0 Then
                        pApField.index = pFeature.Fields.FindField(pApField.Name)
                    End If
                    If pApField.index > 0 Then
                        bHasLookupFields = True
                        If Trim(pApField.Value) <> "" Then
                            Dim pValue As String = pApField.Value
                            If IsNumeric(pValue) Then
                                Dim sFormat As String = ""
                                pSupDataParams = pApField.GetAdditionalParams()
                                If Not pSupDataParams Is Nothing Then
                                    sFormat = pSupDataParams.GetValueString("FORMAT")
                                End If
                                If sFormat <> "" Then
                                    ' Numeric results are formatted per the FORMAT parameter, e.g.
                                    ' 12.3456 with "0.00" becomes "12.35", before assignment.
                                    pValue = Format(CDbl(pValue), sFormat)
                                End If
                            End If
                            pFeature.Value(pApField.index) = pValue
                        End If
                    End If
                Next

                ' A feature is stored only if at least one parameter maps to one of its fields.
                If bHasLookupFields Then
                    pFeature.Store()

                    lCounter = lCounter + 1
                    ' Every 1000 stored features the edits are saved and a new session begins,
                    ' which bounds the size of a single edit operation. With 2500 features, saves
                    ' occur at 1000 and 2000, and the last 500 are saved after the loop. Batches
                    ' saved this way are not undone by a later rollback.
                    If lCounter = 1000 Then
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                        ApConfig.Editor.StartEditing(pWorkspace)
                        ApConfig.Editor.StartOperation()
                        lCounter = 0
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                End If

                pFeature = pTargetFCursor.NextFeature
            Loop

            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)

            ' Operators can leave a message for the user under the MSG key of the supporting data.
            sMessage = pSupportingData.GetValueString("MSG")
            If sMessage <> "" Then
                MsgBox(sMessage)
            End If

            If Not pTargetFCursor Is Nothing Then
                Marshal.ReleaseComObject(pTargetFCursor)
                pTargetFCursor = Nothing
            End If

            ' When the user had a selection, it is reassigned to the layer after the cursor pass.
            If Not bAllFeatures Then
                m_apConfigImpact.ReAssignSelectionSet(m_map, pFLayer, pSelectionSet)
            End If

            m_activeView.Refresh()

            resMessage = "Characterize Impact Point successfully completed!"

        Catch ex As Exception

            ' On failure the current edit session is discarded, but only if this function opened
            ' it and it is still active.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            resMessage = ex.ToString

        Finally
            ' Releases the COM cursor, workspace and feature class on every exit path, including
            ' early Exit Try paths.
            If Not pTargetFCursor Is Nothing Then
                Marshal.ReleaseComObject(pTargetFCursor)
                pTargetFCursor = Nothing
            End If
            If Not pWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            If Not pFClass Is Nothing Then
                Marshal.ReleaseComObject(pFClass)
                pFClass = Nothing
            End If
        End Try
        Return resMessage

    End Function

    ''' <summary>
    ''' Returns the created object or Nothing. Clearing O in Finally does not affect the value
    ''' already returned.
    ''' </summary>
    Function TryToCreateObject(ByVal sOpName As String) As Object
        Dim O As Object
        Try
            O = CreateObject(sOpName)
            Return O
        Catch ex As Exception
            Return Nothing
        Finally
            O = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears every field value first, so a field without an evaluator stays empty. It then runs
    ''' each field's WshParam, which the caller reads back through pApField.Value. It returns False
    ''' if any evaluation throws.
    ''' </summary>
    Function ExtParametersByPoint(ByVal pProgmgr As ApProgWorkMgr, ByVal cApFields As ApFields, Optional ByVal strMsg As String = "", Optional ByVal dWshParams As dCollection = Nothing, Optional ByVal dSupportingData As dCollection = Nothing) As Boolean

        Dim pWshParam As WshParam
        Dim sValue As String

        Dim pApField As ApField

        Try

            For Each pApField In cApFields
                pApField.Value = ""
            Next

            If Not dWshParams Is Nothing Then
                For Each pApField In cApFields
                    pWshParam = dWshParams.GetValue(pApField.Name)
                    If pWshParam IsNot Nothing Then sValue = pWshParam.Evaluate(Nothing, cApFields, False, "", dSupportingData, Nothing)
                Next
            End If

            ExtParametersByPoint = True

        Catch ex As Exception

            ExtParametersByPoint = False

        Finally
            pApField = Nothing
        End Try

    End Function

End Class

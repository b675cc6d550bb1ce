' Adds an ArcMap command that exports one selected feature of a configured key layer, plus the
' features and rows linked to it, into a shapefile folder or a new personal geodatabase. OnCreate
' keeps the application hook and builds the help topic. OnClick then walks the framework's XML
' configuration to find the active dataset and active export, caches that export's layer
' definitions in m_ApLayers, and calls ExportDataWp. ExportDataWp flattens those definitions into
' one input list, has the framework resolve them against the map, and passes the result to
' ExportDataWk. ExportDataWk shows the export dialog, creates the output workspace and copies the
' key feature. It then copies matching features two link levels deep, following TOFIELD match
' fields, so OnClick must set m_ApLayers and m_ExportNodePath before the other two methods run.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute exposes the command to COM under the three GUID constants below, which is
''' how ArcMap creates it; once the class is registered, changing any of them registers a different
''' COM class.
''' </summary>
<ComClass(ExportData.ClassId, ExportData.InterfaceId, ExportData.EventsId)> _
Public Class ExportData
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "18ee8802-29d3-4209-a060-5424fb904d83"
    Public Const InterfaceId As String = "f2b298cc-e18e-4430-b802-5a1eff3f4eae"
    Public Const EventsId As String = "cbccfd75-e2e8-40e6-8f75-cb28990cc05f"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap commands
    ''' component category, so ArcMap offers it as a command.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Mirror of Reg: removes the class from the ArcMap commands category when the assembly is
    ''' unregistered.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Methods of Class"

    ''' <summary>
    ''' Set in OnCreate only when the hook is an IMxApplication; OnClick reads the document and
    ''' focus map through it on every click.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Supplies the selection helpers (GetSelectionFeatureLayer and ReAssignSelectionSet) that
    ''' ExportDataWk uses on the key layer.
    ''' </summary>
    Private m_apConfigImpact As ApConfigImpact
    Private m_utilsGen As ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Layer definitions of the active export, read from the configuration in OnClick. ExportDataWp
    ''' flattens them into its input list, and ExportDataWk walks their field links, so both depend
    ''' on OnClick having filled this field first.
    ''' </summary>
    Private m_ApLayers As ApFramework9.ApLayers
    Private m_helpTopic As String
    ''' <summary>
    ''' TagName values taken from the ActiveNode attributes of the dataset list and of the export
    ''' list; each one selects a child node in the next XPath that OnClick builds.
    ''' </summary>
    Private m_activenode As String
    Private m_activeexportnode As String
    ''' <summary>
    ''' XPath of the ExportData function node of the active dataset; ExportDataWk reads and writes
    ''' its ExportDir and OutputType children.
    ''' </summary>
    Private m_ExportNodePath As String

    ''' <summary>
    ''' Sets the BaseCommand caption, category, tooltip and name. The bitmap comes from an embedded
    ''' resource stream, and a failure there only shows a warning, so the command object is still
    ''' created. m_utilsGen is assigned before the Try, so it exists even when the bitmap load
    ''' fails.
    ''' </summary>
    Public Sub New()
        m_utilsGen = New ApFramework9.ApUtilsGen
        Try
            m_caption = "Export Analysis Data"
            m_category = "ImpactAnalysis"
            m_message = "Export Analysis Data"
            m_toolTip = "Export Analysis Data"
            m_name = "ExportAnalysisData"
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ImpactAnalysis.database_small_with_sparkle.bmp"))
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Only an IMxApplication hook is accepted; for any other hook m_app, m_doc and the help
    ''' settings stay unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "Export Analysis Data"
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' The trimmed topic has its spaces replaced by underscores and is prefixed with
                ' the "::/" form that addresses a topic inside a compiled help file, e.g. "Export
                ' Analysis Data" becomes "::/ARCHYDRO_rtf/Export_Analysis_Data".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 252
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub


    ''' <summary>
    ''' Entry point of the command. It checks that the document is saved, resolves the active
    ''' dataset and export from the XML configuration in three steps that each depend on the
    ''' previous one, caches the export's ApLayers, and hands over to ExportDataWp.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            ' Returns at once when the helper reports that the document is not saved; the prompt
            ' text and tooltip are handed to that helper.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, _
                                                             "Please save the ArcMap document before continuing.", _
                                                             Me.Tooltip, False) Then Exit Sub
            ' The document and focus map are read again on each click, because the map's name is
            ' passed to the framework later and the user may have switched maps since OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursorClass()

            Dim sActiveExportnodePath As String
            Dim sExportNodePath As String
            Dim sApFuncitonDatasetNodePath As String


            ' First step: the ApFunctionDatasets node of the ImpactAnalysis function under the
            ' current config node. Its ActiveNode attribute gives the TagName of the dataset to
            ' use.
            sApFuncitonDatasetNodePath = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='" & "ImpactAnalysis" & "']/ApFunctionDatasets"
            Dim nodeApFuncitonDataset As MSXML2.IXMLDOMNode
            nodeApFuncitonDataset = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sApFuncitonDatasetNodePath, Nothing)
            m_activenode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(nodeApFuncitonDataset, "ActiveNode", Nothing)


            ' Second step: the ApExports list of the ExportData function inside the active
            ' dataset. Its ActiveNode attribute picks which ApExport supplies the layers.
            sActiveExportnodePath = sApFuncitonDatasetNodePath & "/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='" & "ExportData" & "']/ApExports"
            Dim nodeActiveExport As MSXML2.IXMLDOMNode
            nodeActiveExport = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sActiveExportnodePath, Nothing)
            m_activeexportnode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(nodeActiveExport, "ActiveNode", Nothing)


            ' Same prefix as the ApExports path above, without the "/ApExports" tail. It is kept
            ' in a field so ExportDataWk can reach the ExportDir and OutputType settings that sit
            ' beside ApExports.
            m_ExportNodePath = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & _
                                m_activenode & "']/ApFunction[@TagName='" & "ExportData" & "']"

            '-------------------Caching up ApLayers------------------------
            sExportNodePath = m_ExportNodePath & "/ApExports/ApExport[@TagName='" & m_activeexportnode & "']/ApLayers"
            Dim nodeApLayers As MSXML2.IXMLDOMNode
            nodeApLayers = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sExportNodePath, Nothing)

            ' The framework turns the ApLayers node into an ApLayers collection keyed by each
            ' layer's TagName attribute. When the node is absent, the command stops with a message
            ' instead of exporting.
            If Not nodeApLayers Is Nothing Then
                Me.m_ApLayers = ApConfig.apProgMgr.GetApLayers(nodeApLayers, "TagName")

            Else
                MsgBox("ExportData node not defined under ApFunctions!")
                Exit Sub
            End If
            ' Passing 0 means not silent, so the worker's result text is shown to the user.
            ExportDataWp(0)

        Catch ee As Exception
            ' A cancellation arrives as an exception whose message equals the ApCancel code; the
            ' case-insensitive match lets it end the command without a message box.
            If StrComp(ee.Message, ApFramework9.ApErrorCode.ApCancel, CompareMethod.Text) <> 0 Then
                MsgBox(ee.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Checks that the framework is loaded, gathers every configured layer for resolution against
    ''' the map, and runs ExportDataWk. A nonzero silent value suppresses only the final result
    ''' message. Every error is shown here in a message box and never propagates to OnClick.
    ''' </summary>
    Private Sub ExportDataWp(ByVal silent As Integer)

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' Set up the input (layers from workspace)
            Dim pApLayers As New ApFramework9.ApLayers
            ' The configuration is flattened three levels deep: the top layers, the layers linked
            ' from their fields, and the layers linked from those layers' fields. Each one is
            ' marked ForInput and keyed by TagName, so one framework call can resolve them all.
            ' Three levels match the depth that ExportDataWk follows.
            For Each pApLayer As ApFramework9.ApLayer In Me.m_ApLayers
                pApLayer.ForInput = True
                pApLayers.Add(pApLayer, pApLayer.TagName)
                For Each apFlds As ApFramework9.ApField In pApLayer.Fields
                    If Not apFlds.ApLayers Is Nothing Then
                        For Each pLayer As ApFramework9.ApLayer In apFlds.ApLayers
                            pLayer.ForInput = True
                            pApLayers.Add(pLayer, pLayer.TagName)
                            For Each pField As ApFramework9.ApField In pLayer.Fields
                                If Not pField.ApLayers Is Nothing Then
                                    For Each pLayer1 As ApFramework9.ApLayer In pField.ApLayers
                                        pLayer1.ForInput = True
                                        pApLayers.Add(pLayer1, pLayer1.TagName)
                                    Next
                                End If
                            Next
                        Next
                    End If
                Next
            Next


            ' Parameters for the framework's layer resolution, each keyed by a resource string:
            ' dialog title, full help file path, help topic, a verify flag of 1, the focus map's
            ' name, and the config node name.
            Dim col As ApFramework9.dCollection = New ApFramework9.dCollection
            col.Add(Me.Caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            col.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            col.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            col.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            col.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            col.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))

            ' The framework returns a collection whose item 0 holds the resolved ApLayers, or
            ' Nothing, and whose item 1 holds an ApError; a Nothing result means resolution failed
            ' outright.
            col = ApConfig.apProgMgr.GetApLayersByCollection(pApLayers, col)

            If col Is Nothing Then
                Dim errmsg As String
                errmsg = "Problem with input themes.  Operation cancelled!"
                Dim er As ApplicationException
                er = New ApplicationException(errmsg)
                Throw er
            End If

            pApLayers = col(0)

            ' No layers with an error other than ApCancel raises that error's text in front of the
            ' generic message, and ApCancel exits quietly. No layers and no error does nothing at
            ' all, while an empty layer list counts as a failure.
            If pApLayers Is Nothing Then
                Dim pErr1 As ApFramework9.ApError = col(1)
                Dim errmsg1 As String
                If Not pErr1 Is Nothing Then
                    errmsg1 = "Problem with input themes.  Operation cancelled!"
                    If pErr1.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        errmsg1 = pErr1.toString & " " & errmsg1
                        Dim er1 As ApplicationException
                        er1 = New ApplicationException(errmsg1)
                        Throw er1
                    Else
                        Exit Sub
                    End If
                End If
            Else
                If pApLayers.Count = 0 Then
                    Dim errmsg2 As String
                    errmsg2 = "Problem with input layers,Operation cancelled!"
                    Dim er2 As ApplicationException
                    er2 = New ApplicationException(errmsg2)
                    Throw er2
                End If

                'now call the workinghorse
                Dim output As String

                ' The worker returns the text to show: a success message, the full exception text,
                ' or "" when it has already informed the user itself, which suppresses the message
                ' box here.
                output = ExportDataWk(pApLayers, Caption)
                If output <> "" Then
                    If silent = 0 Then
                        MsgBox(output, MsgBoxStyle.Information, Caption)
                    End If
                End If

            End If
        Catch ex As Exception
            ' This is the final handler for the exceptions raised above as well as unexpected
            ' ones; the command ends after the message.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ComputePointParameterWp")
        End Try
    End Sub

    ''' <summary>
    ''' apLayers are the layers resolved against the map, carrying pLayer or pTable, while
    ''' m_ApLayers is the configuration tree used to follow links. Starting from the single selected
    ''' key feature, the worker copies that feature, then the related features whose TOFIELD matches
    ''' a key field value, then features or rows linked in turn from each of those. It returns a
    ''' message string instead of throwing.
    ''' </summary>
    Public Function ExportDataWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String

        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor
        Dim pToFeatureCursor As IFeatureCursor

        Dim pTable As ITable
        Dim pExportTable As ITable

        Dim pCursor As ICursor

        Dim pFeature As IFeature
        Dim pToFeature As IFeature

        Dim pDataset As IDataset
        Dim fCount As Long
        Dim indexName As String
        Dim pInWorkspace As IWorkspace
        Dim outWorkspaceName As IWorkspace
        Dim pWorkspaceEdit As IWorkspaceEdit
        Dim alreadyInMySelection As Boolean
        Dim featureCount As Long
        Dim pSelectionSet As ISelectionSet
        ' In shapefile mode this is handed to the shapefile copy helpers and then on to
        ' CopyRow2Table. In geodatabase mode it is reset to Nothing after every copy, so
        ' CopyRow2Table receives Nothing there.
        Dim oldsource As Hashtable
        ' Passed to every class copy and every row copy, so the field mapping used to build an
        ' output class reaches the row copies that follow it.
        Dim pExportFields As ApFramework9.ApField

        Dim toFieldIdx As Integer

        Dim pExportFeatureClass As IFeatureClass
        Dim pExportToFeatureClass As IFeatureClass

        Dim pInQueryFilter As IQueryFilter

        Try


            ' The key layer is identified by the TagName of the configuration's only top-level
            ' layer, which is the layer whose selected feature drives the export.
            If m_ApLayers.Count = 1 Then
                Dim pApLayer As ApFramework9.ApLayer
                For Each pApLayer In m_ApLayers
                    indexName = pApLayer.TagName
                Next
            End If

            Dim pComputationsLayer As ApFramework9.ApLayer

            pComputationsLayer = apLayers.GetApLayerByTagName(indexName)

            pFeatureLayer = pComputationsLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Refreshes each configured field's index against the real feature class, so the
            ' .index values used below match that class's field order.
            pComputationsLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            Dim nameField As ApFramework9.ApField
            nameField = pComputationsLayer.Fields.GetApFieldByTagName("NAME")

            Dim pGeoDataset As IGeoDataset
            pGeoDataset = pFeatureClass


            Dim nameFldInx As String
            ' A configured field tagged NAME takes precedence; otherwise a column literally named
            ' NAME is looked up. FindField returns -1 when it is absent, which stops the export
            ' with a message and an empty result.
            If nameField Is Nothing Then
                nameFldInx = pFeatureClass.FindField("NAME")
            Else
                nameFldInx = nameField.index
            End If

            If nameFldInx < 0 Then
                MsgBox("Name field not found in key layer " & pComputationsLayer.Name & ".", , Me.m_caption)
                Exit Function
            End If

            Dim ssErrorString As String
            ' Fills the cursor, selection count, selection set and the already-selected flag
            ' through its arguments; any non-empty return string counts as failure.
            ssErrorString = m_apConfigImpact.GetSelectionFeatureLayer(pFeatureLayer, pFeatureCursor, fCount, pSelectionSet, alreadyInMySelection)
            If ssErrorString <> "" Then
                ExportDataWk = "Could not get the selection set for " & pComputationsLayer.Name & "."
                Exit Function
            End If

            ' Exactly one selected feature is required. With zero or several, the Else branch asks
            ' the user to select one and returns "".
            If fCount = 1 Then

                Dim currInCode, outDirectory, uidstring As String
                Dim currCode As Integer

                ' The dialog is prefilled from the configuration: ExportDir becomes the output
                ' path, and the key layer's spatial reference is shown and handed to the form as
                ' the default output reference.
                Dim pMyForm As frmExportData
                pMyForm = New frmExportData

                outDirectory = ""
                Dim pNode As MSXML2.IXMLDOMNode
                Dim myexportdir As String = m_ExportNodePath & "/ExportDir"
                pNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(myexportdir, Nothing)
                If Not pNode Is Nothing Then
                    outDirectory = pNode.text
                End If

                currInCode = ""
                Dim pOutputTypeNode As MSXML2.IXMLDOMNode
                Dim myoutputtypedir As String = m_ExportNodePath & "/OutputType"
                pOutputTypeNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(myoutputtypedir, Nothing)
                If Not pOutputTypeNode Is Nothing Then
                    currInCode = pOutputTypeNode.text
                End If

                ' OutputType "0" or "1" preselects that combo index, where 0 means shapefile and
                ' any other index means personal geodatabase, as in the workspace choice below.
                ' Values such as "2" or "abc" leave the combo as the form set it; AndAlso keeps
                ' CInt from running on non-numeric text.
                If IsNumeric(currInCode) AndAlso (CInt(currInCode) = 0 Or CInt(currInCode) = 1) Then
                    pMyForm.cboExportType.SelectedIndex = CInt(currInCode)
                End If

                pMyForm.txtOutputPath.Text = outDirectory
                pMyForm.m_SpatialRef = pGeoDataset.SpatialReference
                If Not pGeoDataset.SpatialReference Is Nothing Then
                    pMyForm.txtSpatialRef.Text = pGeoDataset.SpatialReference.Name
                End If

                pMyForm.ShowDialog()

                If pMyForm Is Nothing Then Exit Function
                If pMyForm.bCancel Then
                    pMyForm.Dispose()
                    Exit Function
                End If

                ' The chosen directory and export type are written back into the in-memory XML
                ' nodes when those nodes exist, so the next run prefills them.
                outDirectory = pMyForm.txtOutputPath.Text
                If Not pNode Is Nothing Then pNode.text = outDirectory

                Dim pOutSpatialRef As ISpatialReference = pMyForm.m_SpatialRef()
                currCode = pMyForm.cboExportType.SelectedIndex
                pMyForm.Dispose()
                If Not pOutputTypeNode Is Nothing Then pOutputTypeNode.text = currCode


                pDataset = pFeatureClass
                pInWorkspace = pDataset.Workspace
                featureCount = 0

                ' Only the first row is needed because exactly one feature is selected. Its NAME
                ' value starts the output name; a null NAME leaves uidstring empty, so the name
                ' starts with "_".
                pFeature = pFeatureCursor.NextFeature
                If Not pFeature Is Nothing Then
                    If Not IsDBNull(pFeature.Value(nameFldInx)) Then
                        uidstring = pFeature.Value(nameFldInx)
                    End If
                Else
                    MsgBox("No selected feature found in feature class " & pFeatureClass.AliasName & ".", , Me.m_caption)
                    Exit Function
                End If

                Dim myTime As DateTime = Now
                Dim bUseDateTime As Boolean = True
                Dim year As Integer = 0, month As Integer = 0, day As Integer = 0
                Dim hour As Integer = 0, minute As Integer = 0, second As Integer = 0
                Dim millisecond As Integer = 0
                Dim myNowString As String
                ' The helper returns the current time as a string and also hands back the
                ' individual date and time parts through its arguments.
                myNowString = ApConfigImpact.getReportDateTimeAsString(myTime, bUseDateTime, _
                                                                       year, month, day, hour, _
                                                                       minute, second, millisecond)

                ' For example, a feature named Dam1 gives "Dam1_" followed by the time string, so
                ' repeated exports of the same feature get distinct names.
                uidstring = uidstring & "_" & myNowString

                Dim bIsMDBWorkspace As Boolean
                ' For shapefiles, every export shares outDirectory, so the copies below pass
                ' uidstring & "_" as a name prefix to keep files apart. For a geodatabase, each
                ' export gets its own "<uidstring>.mdb" in outDirectory, so no prefix is passed.
                If (currCode = 0) Then
                    outWorkspaceName = ApConfigImpact.CreateShapeWorkspace(outDirectory)
                Else
                    outWorkspaceName = ApConfig.apUtilsGen.CreateMDBWorkSpace(uidstring & "" & ".mdb", bIsMDBWorkspace, outDirectory)
                    pWorkspaceEdit = outWorkspaceName
                End If


                'create outfilename and copy feature class into new workspace
                Dim pExportFixednameFeatureClass As IFeatureClass

                If currCode = 0 Then
                    pExportFeatureClass = ApConfigImpact.CopyFeatureClass2ShapeFile(pFeatureClass, outWorkspaceName, _
                                                                                    bIsMDBWorkspace, _
                                                                                    oldsource, Nothing, _
                                                                                    pExportFields, _
                                                                                    "Shape", uidstring & "_", "", pOutSpatialRef)
                Else
                    pExportFeatureClass = ApConfigImpact.CopyFeatureClassRoot(pFeatureClass, outWorkspaceName, _
                                                                              bIsMDBWorkspace, _
                                                                              Nothing, _
                                                                              pExportFields, _
                                                                              Nothing, pOutSpatialRef)
                    oldsource = Nothing
                End If

                'need to release the cursor for further edit
                If Not pFeatureCursor Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If

                ' Copies the key feature into its exported class. Each CopyRow2Table result is
                ' stored in bIsMDBWorkspace, which then feeds the next copy call.
                bIsMDBWorkspace = ApConfigImpact.CopyRow2Table(pExportFeatureClass, _
                                                               pFeature, pExportFields, oldsource)

                Dim pConfigLayer As ApFramework9.ApLayer
                pConfigLayer = m_ApLayers.GetApLayerByTagName(indexName)

                ' Each field of the configured key layer that lists ApLayers marks a link: its
                ' value in the key feature selects matching features in each listed layer.
                For Each pConfigField As ApFramework9.ApField In pConfigLayer.Fields
                    Dim ApConfigFieldInx As Integer
                    ' The index comes from the resolved key layer, refreshed earlier, and locates
                    ' the value in pFeature that the related layers are matched against.
                    ApConfigFieldInx = pComputationsLayer.Fields.GetApFieldByTagName(pConfigField.TagName).index
                    If Not pConfigField.ApLayers Is Nothing Then
                        Dim pConfigFieldLayer As ApFramework9.ApLayer
                        Dim pConfigMatchedLayer As ApFramework9.ApLayer
                        For Each pConfigFieldLayer In pConfigField.ApLayers
                            ' The same layer is found again by its tag; its fields are the ones
                            ' that carry the second-level links followed inside the loop below.
                            pConfigMatchedLayer = pConfigField.ApLayers.GetApLayerByTagName(pConfigFieldLayer.TagName)
                            Dim pToFeatureLayer As IFeatureLayer
                            Dim pToFeatureClass As IFeatureClass
                            ' Related layers whose resolved entry has no feature layer are
                            ' skipped, so no output class is created for them.
                            pToFeatureLayer = apLayers.GetApLayerByTagName(pConfigFieldLayer.TagName).pLayer
                            If Not pToFeatureLayer Is Nothing Then
                                pToFeatureClass = pToFeatureLayer.FeatureClass
                                apLayers.GetApLayerByTagName(pConfigFieldLayer.TagName).Fields.UpdateFieldsIndex(pToFeatureClass)
                                If (currCode = 0) Then
                                    pExportToFeatureClass = ApConfigImpact.CopyFeatureClass2ShapeFile(pToFeatureClass, outWorkspaceName, bIsMDBWorkspace, _
                                                                                                      oldsource, Nothing, _
                                                                                                      pExportFields, _
                                                                                                      "Shape", uidstring & "_", "", pOutSpatialRef)

                                Else
                                    pExportToFeatureClass = ApConfigImpact.CopyFeatureClassRoot(pToFeatureClass, outWorkspaceName, bIsMDBWorkspace, _
                                                                                            Nothing, _
                                                                                            pExportFields, _
                                                                                            Nothing, pOutSpatialRef)
                                    oldsource = Nothing
                                End If

                                'get ToFieldInx
                                Dim pToField As ApFramework9.ApField
                                ' The related layer's field tagged TOFIELD names the column that
                                ' must equal the key feature's value; without it, the output class
                                ' exists but no rows are copied into it.
                                pToField = pConfigFieldLayer.Fields.GetApFieldByTagName("TOFIELD")


                                'query pFeaturecursor based on the field match condition
                                If Not pToField Is Nothing Then
                                    pInQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                                    If Not IsDBNull(pFeature.Value(ApConfigFieldInx)) Then
                                        ' For example, a TOFIELD column named HydroID and a key
                                        ' value of 42 give "HydroID=42", while a null key value
                                        ' gives "HydroID is Null". The value is appended without
                                        ' quotes.
                                        pInQueryFilter.WhereClause = pToField.Name & "=" & pFeature.Value(ApConfigFieldInx)
                                    Else
                                        pInQueryFilter.WhereClause = pToField.Name & " is Null"
                                    End If

                                    ' Search is called with recycling off, so each returned
                                    ' feature stays a separate object while the nested loops below
                                    ' run further searches.
                                    pToFeatureCursor = pToFeatureClass.Search(pInQueryFilter, False)
                                    pToFeature = pToFeatureCursor.NextFeature

                                    ' Each matching related feature is copied, and then each of
                                    ' its layer's fields that lists ApLayers is followed one more
                                    ' level.
                                    While Not pToFeature Is Nothing
                                        bIsMDBWorkspace = ApConfigImpact.CopyRow2Table(pExportToFeatureClass, _
                                                                                      pToFeature, pExportFields, _
                                                                                      oldsource)
                                        'copy the related features and rows of this feature as well
                                        For Each pRelatingToField As ApFramework9.ApField In pConfigMatchedLayer.Fields
                                            If Not pRelatingToField.ApLayers Is Nothing Then
                                                Dim pConfigToLayer As ApFramework9.ApLayer
                                                Dim pToLayerCompute As ApFramework9.ApLayer
                                                Dim pFeatureLayerTo As IFeatureLayer
                                                Dim pFeatureClassTo As IFeatureClass
                                                ' A third-level entry resolves either to a feature
                                                ' layer (pLayer) or to a standalone table (pTable).
                                                ' This output-creation code runs inside the loop
                                                ' over matching related features, so it is reached
                                                ' once per such feature.
                                                For Each pConfigToLayer In pRelatingToField.ApLayers
                                                    ' Reset so the feature-or-table test below does not
                                                    ' reuse the class from the previous iteration.
                                                    pFeatureClassTo = Nothing
                                                    pToLayerCompute = apLayers.GetApLayerByTagName(pConfigToLayer.TagName)
                                                    pFeatureLayerTo = pToLayerCompute.pLayer
                                                    If Not pFeatureLayerTo Is Nothing Then
                                                        pFeatureClassTo = pFeatureLayerTo.FeatureClass
                                                        pTable = pFeatureClassTo
                                                        'update config layer based on the structure of the layers
                                                        pToLayerCompute.Fields.UpdateFieldsIndex(pFeatureClassTo)
                                                        If (currCode = 0) Then
                                                            pExportFixednameFeatureClass = ApConfigImpact.CopyFeatureClass2ShapeFile(pFeatureClassTo, _
                                                                                       outWorkspaceName, bIsMDBWorkspace, oldsource, Nothing, _
                                                                                       pExportFields, _
                                                                                        "Shape", uidstring & "_", "", pOutSpatialRef)
                                                        Else
                                                            pExportFixednameFeatureClass = ApConfigImpact.CopyFeatureClassRoot(pFeatureClassTo, _
                                                                                       outWorkspaceName, bIsMDBWorkspace, Nothing, _
                                                                                       pExportFields, _
                                                                                        Nothing, pOutSpatialRef)
                                                            oldsource = Nothing
                                                        End If

                                                    Else
                                                        ' Table branch: the structure is refreshed with
                                                        ' UpdateFieldsIndex2, and the layer's configured
                                                        ' Name is used when copying the table.
                                                        pTable = pToLayerCompute.pTable
                                                        'update structure
                                                        pToLayerCompute.Fields.UpdateFieldsIndex2(pTable)
                                                        If (currCode = 0) Then
                                                            pExportTable = ApConfigImpact.CopyTable2ShapeFileWks(pTable, _
                                                                                   outWorkspaceName, bIsMDBWorkspace, _
                                                                                    oldsource, Nothing, _
                                                                                    pExportFields, _
                                                                                    pToLayerCompute.Name, uidstring & "_", "")
                                                        Else
                                                            pExportTable = ApConfigImpact.CopyTableRoot(pTable, _
                                                                                   outWorkspaceName, bIsMDBWorkspace, _
                                                                                    Nothing, _
                                                                                    pExportFields, _
                                                                                    pToLayerCompute.Name)
                                                            oldsource = Nothing
                                                        End If

                                                    End If

                                                    If Not pTable Is Nothing Then
                                                        Dim pconfigToField As ApFramework9.ApField
                                                        pconfigToField = pConfigToLayer.Fields.GetApFieldByTagName("TOFIELD")

                                                        'using this toField search relatedFeature class or relatedtable
                                                        If Not pconfigToField Is Nothing Then
                                                            ' The linking field's index in the second-level
                                                            ' layer's resolved definition; its value in
                                                            ' pToFeature is what the third-level TOFIELD must
                                                            ' equal, in the same form as the first-level clause
                                                            ' above.
                                                            toFieldIdx = apLayers.GetApLayerByTagName(pConfigFieldLayer.TagName).Fields.GetApFieldByTagName(pRelatingToField.TagName).index
                                                            'query compute correspond to this toLayer
                                                            pInQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass

                                                            If Not IsDBNull(pToFeature.Value(toFieldIdx)) Then
                                                                pInQueryFilter.WhereClause = pconfigToField.Name & "=" & pToFeature.Value(toFieldIdx)
                                                            Else
                                                                pInQueryFilter.WhereClause = pconfigToField.Name & " is Null"
                                                            End If


                                                            ' The same feature-layer test as above decides
                                                            ' whether to search the feature class or the table,
                                                            ' so rows go into the output that was just created
                                                            ' for them.
                                                            If Not pFeatureLayerTo Is Nothing Then
                                                                Dim pToFeatureCursor2 As IFeatureCursor
                                                                Dim pToFeature2 As IFeature
                                                                pToFeatureCursor2 = pFeatureClassTo.Search(pInQueryFilter, False)
                                                                pToFeature2 = pToFeatureCursor2.NextFeature
                                                                'copy to feature into the output feature class
                                                                While Not pToFeature2 Is Nothing
                                                                    bIsMDBWorkspace = ApConfigImpact.CopyRow2Table(pExportFixednameFeatureClass, _
                                                                                               pToFeature2, pExportFields, _
                                                                                               oldsource)
                                                                    pToFeature2 = pToFeatureCursor2.NextFeature

                                                                End While
                                                                ' Inner cursors are released on every pass, because
                                                                ' the nested loops can open one per related feature
                                                                ' and link.
                                                                If Not pToFeatureCursor2 Is Nothing Then
                                                                    Marshal.ReleaseComObject(pToFeatureCursor2)
                                                                    pToFeatureCursor2 = Nothing
                                                                End If
                                                            Else
                                                                Dim pToRow As IRow

                                                                pCursor = pTable.Search(pInQueryFilter, False)
                                                                pToRow = pCursor.NextRow
                                                                'copy to row into the export output table
                                                                While Not pToRow Is Nothing
                                                                    bIsMDBWorkspace = ApConfigImpact.CopyRow2Table(pExportTable, _
                                                                                               pToRow, pExportFields, _
                                                                                               oldsource)
                                                                    pToRow = pCursor.NextRow

                                                                End While
                                                                If Not pCursor Is Nothing Then
                                                                    Marshal.ReleaseComObject(pCursor)
                                                                    pCursor = Nothing
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next

                                            End If

                                        Next
                                        ' Advances to the next matching related feature; the
                                        ' cursor is released once the loop ends.
                                        pToFeature = pToFeatureCursor.NextFeature
                                    End While

                                    If Not pToFeatureCursor Is Nothing Then
                                        Marshal.ReleaseComObject(pToFeatureCursor)
                                        pToFeatureCursor = Nothing
                                    End If

                                End If


                            End If

                        Next

                    End If


                Next



                ' When the selection helper reports that the selection was not already in place,
                ' ReAssignSelectionSet puts pSelectionSet back on the key layer in the map.
                If alreadyInMySelection = False Then
                    m_apConfigImpact.ReAssignSelectionSet(m_map, pFeatureLayer, pSelectionSet)
                End If
                ExportDataWk = "Export Analysis Data successfully completed!"

            Else
                Dim lResponse As Long
                ' The user is told here, so the result is "" and ExportDataWp shows nothing more.
                lResponse = MsgBox("You must select one and only one feature to process from " & pComputationsLayer.Name & "." & vbCrLf & _
                                   "Please select one feature and rerun the function.", , Me.m_caption)
                ExportDataWk = ""
            End If

        Catch ex As System.Exception

            ' Any failure along the way returns the full exception text, which ExportDataWp shows
            ' unless it runs silent; partial output already written stays in place.
            ExportDataWk = ex.ToString
        Finally
            ' COM objects still held are released here. Each one released earlier was set to
            ' Nothing, so it is not released twice.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not pInWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInWorkspace)
                pInWorkspace = Nothing
            End If
            If Not outWorkspaceName Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(outWorkspaceName)
                outWorkspaceName = Nothing
            End If
            If Not pToFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pToFeatureCursor)
                pToFeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pFeatureClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Always enabled; the saved-document check in OnClick and the framework check in ExportDataWp
    ''' decide at run time whether anything happens.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
End Class

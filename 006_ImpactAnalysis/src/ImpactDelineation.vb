' Provides an ArcMap tool that delineates an impact watershed from a point the user clicks.
' Clicking the tool (OnClick) captures the map, view and display transform, builds the expected
' layer definitions through the framework, and reads the active dataset node and data path from
' the XML configuration. Pressing the left mouse button turns the screen position into a map point
' and marks it with a temporary graphic. Releasing it runs ImpactDelineationWk, which gathers
' attributes from a dialog, hands the point and layer set to the global delineation routine,
' writes attributes to the resulting point and watershed features, selects them and zooms to the
' watershed. OnClick must precede the mouse events, because the transform, map and layer set it
' stores are used there.
Imports System.Runtime.InteropServices
Imports System.IO
Imports stdole

Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor

Imports ApFramework9
Imports ApEsriTools
Imports System.Xml
Imports ApFunctionsGn
Imports System.Math
Imports MSXML2
Imports System.Data.OleDb
Imports System.Xml.XPath
Imports ADODB
Imports ApCatchTools
Imports ApDataObjects
''' <summary>
''' COM-visible tool; the ComClass attribute ties its COM identity to the three GUID constants
''' below.
''' </summary>
<ComClass(ImpactDelineation.ClassId, ImpactDelineation.InterfaceId, ImpactDelineation.EventsId)> _
Public Class ImpactDelineation
    Inherits BaseTool
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "90fbf635-c49a-42ea-8915-d4b152f96479"
    Public Const InterfaceId As String = "a8b2364c-314d-4f28-a6b3-0ade3b2f5ffb"
    Public Const EventsId As String = "e634a671-dbe7-44e9-b469-6fa5e944b68c"
#End Region

    'ArcMap objects
    Private m_app As IApplication
    ''' <summary>
    ''' Document, focus map and active view are captured again on each OnClick, so the tool follows
    ''' whichever map has focus when it is activated.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created once in OnCreate from the application hook with the "ApN" context.
    ''' </summary>
    Private m_ApConfigImpact As ApConfigImpact
    Private m_mousecursor As IMouseCursor
    'active datapath
    Private m_globaldatapath As String
    Private m_networkdatapath As String
    'active function node
    Private m_activenode As String
 
    Private m_helpTopic As String
  
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass
    
    ''' <summary>
    ''' Rebuilt as a fresh multipoint on each mouse press, so it only ever holds the latest clicked
    ''' point.
    ''' </summary>
    Private m_pointCol As IPointCollection
    ''' <summary>
    ''' Latest clicked map point; set in OnMouseDown and consumed by ImpactDelineationWk when the
    ''' mouse is released.
    ''' </summary>
    Private m_point As IPoint
    Private m_graphCon As IGraphicsContainer
    Private m_disp As IScreenDisplay
    ''' <summary>
    ''' Screen-to-map transform taken in OnClick; OnMouseDown relies on it already being set.
    ''' </summary>
    Private m_dispTrans As IDisplayTransformation
    Private m_title As String
    ''' <summary>
    ''' Layer set resolved by ImpactDelineationWp; it stays Nothing if resolution fails or is
    ''' cancelled, and is passed as is to the delineation.
    ''' </summary>
    Private m_apLayers As ApLayers
    ' method: OnCreate.  required to register type with Arc map
    ' purpose: Initialize command to instantiate objects.
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        'set the context information
        m_ApConfigImpact = New ApConfigImpact(m_app, True, "ApN")

        ' Bitmap for menu or toolbar
        MyBase.m_bitmap = Nothing
        ' Category that will appear in Customize dialog
        MyBase.m_category = "ImpactAnalysis"
        ' Caption of command
        MyBase.m_caption = "Impact Delineation"
        ' Help text that will sometimes appear in status bar
        MyBase.m_message = "Interactively delineate the watershed for the impact point"
        ' Non-localizable name of command
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
        ' ToolTip text
        MyBase.m_toolTip = MyBase.m_caption

        'set help filename
        MyBase.m_helpFile = ApConfig.helpFileName

        ' We will use a custom cursor, so don't use the one from the bitmap
        m_cursor = Cursors.Cross

        ' The embedded bitmap replaces the Nothing assigned above; the resource name must match
        ' the assembly's default namespace plus file name, or GetManifestResourceStream returns
        ' Nothing and the Bitmap constructor fails.
        Me.m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ImpactAnalysis.pointer_with_large_globe.bmp"))

        m_helpFile = ApConfig.helpFileName
        m_helpTopic = "Impact Delineation"
        m_helpTopic = IIf(m_helpTopic = "", MyBase.m_caption, m_helpTopic)
        ' Builds the compiled-help topic path by trimming the topic and replacing spaces with
        ' underscores, e.g. "Impact Delineation" becomes "::/ARCHYDRO_rtf/Impact_Delineation".
        m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
        m_helpID = 245

    End Sub
    Public Overrides Sub OnClick()
        ' Order matters: the map must be set before ImpactDelineationWp, which reads m_map.Name,
        ' and the active node must be read before the DataPath query that embeds it.
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)


            'Set the map, graphics container and screen display    
            m_graphCon = m_activeview.GraphicsContainer
            m_disp = m_activeview.ScreenDisplay
            m_dispTrans = m_disp.DisplayTransformation
            ' Resolves the three layer definitions into m_apLayers; it reports its own errors and
            ' never throws, so the configuration reads below still run when layer resolution
            ' fails.
            ImpactDelineationWp()

            Dim File As String
            File = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"
            Dim node As MSXML2.IXMLDOMNode
            node = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(File)
            m_activenode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(node, "ActiveNode")
  
            'get the folder
            File = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & Me.m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
            node = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(File)
            ' A missing DataPath node leaves any previously chosen path in place;
            ' ImpactDelineationWk then prompts if the path is empty or no longer exists.
            If Not node Is Nothing Then
                m_globaldatapath = node.text
            End If
        Catch ex As Exception
            'needed for reentrant calls from other modules
            If StrComp(ex.Message, CStr(ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try
    End Sub
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Only the left button (1) triggers delineation, matching the point capture in
        ' OnMouseDown.
        If Button <> 1 Then
            Return
        End If
        Dim [error] As Long
        Try
            ' ImpactDelineationWk shows its own error text and rethrows, so an exception here is
            ' mapped to 20003 and the generic message below appears as a second notice.
            [error] = ImpactDelineationWk(Me.m_apLayers, Me.m_title)
        Catch ex As Exception
            [error] = 20003
        End Try
        ' Zero covers both success and the early exits (no data path chosen, dialog cancelled);
        ' zero and ApCancel both produce no message.
        If [error] <> ApErrorCode.ApCancel AndAlso [error] <> 0 Then
            MsgBox("Error occurred while performing delineation!", MsgBoxStyle.Information, Me.m_title)
        End If
    End Sub

    'this method collects the watershed delineation
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        If Button <> 1 Then
            Return
        End If

        ' Converts device pixels to map coordinates using the transform captured in OnClick; a
        ' press before the tool was clicked would find it Nothing.
        m_point = m_dispTrans.ToMapPoint(X, Y)

        ' add the point
        m_pointCol = New Multipoint
        m_pointCol.AddPoint(m_point)

        ' Draws a temporary marker named "ImpactPointDel"; ImpactDelineationWk removes every
        ' element with that name in its Finally block, so the marker lasts only until the
        ' delineation ends.
        ApConfig.apProgMgr.pUtils.AddGraphicPoint(m_point, m_map, 6, Nothing, 0, "ImpactPointDel", False, 0, False)
        m_activeview.Refresh()


    End Sub
    ''' <summary>
    ''' Declares the layers the delineation needs and lets the framework match them to map layers or
    ''' create them. Each definition is created, added under its tag name, and given its fields. On
    ''' success m_apLayers is set; every failure is shown in a message box and swallowed.
    ''' </summary>
    Private Sub ImpactDelineationWp(Optional ByVal silent As Integer = 0)
        Try
            ' Without the framework's program manager no configuration or layer lookup can work,
            ' so the method stops before building anything.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim progsilent As Integer
            progsilent = IIf(ApConfig.apProgMgr.iProgDebug = 0, 0, 1)
            Dim retervalue As Integer
            retervalue = 0
            Dim apLayers As ApLayers
            Dim apLayer As ApLayer
            Dim apFields As ApFields
            Dim apField As ApField
            apLayers = New ApLayers
            '1) Get ApLayer Configuration information
            'set global layer configuration only 1 is allowed at a time in current implementation
            '--------------------------------------------------------------------------------------
            'Get watershed across a common layer
            apLayer = apLayers.Create("CUPolygon", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", -1)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            apField = apFields.Create("NAME", ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            apLayer = apLayers.Create("GlobalWatershedPoint", False, ApLayerType.apFeatureLayer, ApLayerCreation.apCanAppendToFC, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "ImpactPoint", "Impact Point", "Impact Point", "", ApHas.apNo, ApHas.apNo, "", -1)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DRAINID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("NAME", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 25, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DESCRIPTION", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 25, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            ' Unlike the other fields, PROJECTMGR carries explicit name values;
            ' ImpactDelineationWk fills it with the project manager entered in the dialog.
            apField = apFields.Create("PROJECTMGR", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, "ProjectMgr", "ProjectMgr", 25, 0, "ProjectMgr", 1)
            apFields.Add(apField, apField.TagName)

            apLayer = apLayers.Create("GlobalWatershed", False, ApLayerType.apFeatureLayer, ApLayerCreation.apCanAppendToFC, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "ImpactWatershed", "Impact Watershed", "Impact Watershed", "", ApHas.apNo, ApHas.apNo, "", -1)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DRAINID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("NAME", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 25, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DESCRIPTION", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 25, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("GLOBALWSHD", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            ' The watershed layer has GLOBALWSHD and RELATEDOIDS but no PROJECTMGR field, so the
            ' project manager is stored only on the point feature.
            apField = apFields.Create("RELATEDOIDS", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 250, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            ' Context for the framework's layer dialog, each value keyed by a resource string:
            ' title, help file and topic, a verify flag of 0, the map name and the configuration
            ' node.
            Dim dTitleNames As dCollection
            dTitleNames = New dCollection
            dTitleNames.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            dTitleNames.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            dTitleNames.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            dTitleNames.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            dTitleNames.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            dTitleNames.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            Dim dOut As ApFramework9.dCollection
            ' The returned collection carries the resolved layers under key "0" and an ApError
            ' under key "1".
            dOut = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dTitleNames)

            Dim msg As String
            If dOut Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Dim error1 As New ApplicationException(msg)
                Throw (error1)

            End If
            Me.m_apLayers = dOut.GetValue("0")

            ' There are five outcomes. No collection throws. Layers missing with a non-cancel
            ' error throws, with the error text prefixed. Layers missing with a cancel exits
            ' quietly. Layers present but empty throws. Layers missing with no error falls through
            ' and leaves m_apLayers Nothing.
            If Me.m_apLayers Is Nothing Then
                Dim ApError As ApError
                ApError = dOut.GetValue("1")
                If Not ApError Is Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    If ApError.Number <> ApErrorCode.ApCancel Then
                        msg = ApError.toString & " " & msg
                        Dim error1 As New ApplicationException(msg)
                        Throw (error1)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                If Me.m_apLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Dim error1 As New ApplicationException(msg)
                    Throw (error1)
                End If
            End If

        Catch ex As Exception
            ' Errors are shown and not rethrown, so OnClick continues.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ImpactDelineationWp")
        End Try
    End Sub
    ''' <summary>
    ''' Runs one delineation at m_point with the given layers. It returns 0 on success and on early
    ''' exits, since Exit Function before any assignment leaves the Long at its default 0. On
    ''' failure it rolls back an edit session it opened, shows the exception and rethrows. The
    ''' temporary point graphic is removed on every path.
    ''' </summary>
    Public Function ImpactDelineationWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        ' Records whether this call opened the edit session, so the Catch block only rolls back a
        ' session it started.
        Dim bStartedEditing As Boolean = False
        Try
            Dim fBrowseDialog As FolderBrowserDialog
            Dim configfilekey As String
            Dim projectMgr As String

            'Get the datapath for the folder
            If m_globaldatapath = "" Or Not System.IO.Directory.Exists _
                    (m_globaldatapath) Then
                fBrowseDialog = New FolderBrowserDialog
                fBrowseDialog.Description = "Select the data path to the preprocessed cataloging units"
                fBrowseDialog.ShowNewFolderButton = False
                fBrowseDialog.ShowDialog()
                ' Cancelling the folder dialog leaves SelectedPath empty, which the check below
                ' turns into a message and an early return of 0.
                m_globaldatapath = fBrowseDialog.SelectedPath
                fBrowseDialog.Dispose()
                fBrowseDialog = Nothing


                Dim pXmlNode As IXMLDOMNode

                Dim File As String

                File = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & Me.m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"

                pXmlNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(File)

                'no node return null
                If Not pXmlNode Is Nothing Then
                    pXmlNode.text = m_globaldatapath
                End If
            End If

            If m_globaldatapath = "" Or Not System.IO.Directory.Exists _
                 (m_globaldatapath) Then
                MsgBox("Global datapath is not set.", MsgBoxStyle.OkOnly, m_caption)
                Exit Function
            End If

            '2. Dialogue window appears, to define parameters for additional watershed
            '     attributes, such as Watershed Name, Description, Project ID
            Dim frmImpDelin As frmImpactDelineation
            frmImpDelin = New frmImpactDelineation
            Dim pXmlNodepm As IXMLDOMNode
            Dim xmlpm As String
            ' The ProjectMgr node supplies the default project manager shown in the dialog;
            ' whatever the user enters is written back to the same node.
            xmlpm = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & Me.m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/ProjectMgr"
            pXmlNodepm = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(xmlpm)
            projectMgr = ""
            If Not pXmlNodepm Is Nothing Then
                projectMgr = pXmlNodepm.text
            End If
            frmImpDelin.txtPM.Text = projectMgr
            frmImpDelin.ShowDialog()
            If frmImpDelin Is Nothing Then Exit Function
            ' A cancelled dialog ends the run without delineating; the Finally block still removes
            ' the marker.
            If frmImpDelin.bCancel = True Then frmImpDelin.Dispose() : Exit Function

            'Get the values of the attributes-name,Description, ProjectMgr from the dialogue window
            Dim strname As String
            Dim strDescription As String
            strname = frmImpDelin.txtName.Text
            strDescription = frmImpDelin.txtDescription.Text
            projectMgr = frmImpDelin.txtPM.Text
            frmImpDelin.Dispose()
            If Not pXmlNodepm Is Nothing Then
                pXmlNodepm.text = projectMgr
            End If

            'Search for up and down hydro junctions and limits- scale dependant settings
            Dim sinktolscale As Double
            ' Search tolerances passed to the delineation under SearchTolScale and
            ' SearchTolScaleGeo; they are fixed here and not read from configuration.
            sinktolscale = 80
            Dim gsinktolscale As Double
            gsinktolscale = 0.05

            'Dim delineation error indicators (the user does not want to try again, or other
            Dim lWshdOID As Integer
            Dim lPntOID As Integer

            configfilekey = "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & Me.m_activenode & "']"


            ' The settings table is both input and output. The XML config name, tolerances,
            ' dataset node path and layer set go in; the returned table brings back MOID, PNTOID
            ' and RETURNMSG.
            Dim settings As Hashtable
            settings = New Hashtable
            ApConfigBasic.HashtableAddValue(settings, "XMLPATH", "", False)
            ApConfigBasic.HashtableAddValue(settings, "XMLCONFIG", "ArcHydroTools.xml", False)
            ApConfigBasic.HashtableAddValue(settings, "SearchTolScale", sinktolscale, False)
            ApConfigBasic.HashtableAddValue(settings, "SearchTolScaleGeo", gsinktolscale, False)
            ApConfigBasic.HashtableAddValue(settings, "CustomFunctionNode", configfilekey, True)
            ApConfigBasic.HashtableAddValue(settings, "GLOBALLAYERS", apLayers, True)
            settings = ApConfigImpact.doGlobalDelineationWork(m_point, m_map, True, settings)

            ' If() turns a Nothing result into -1, so a missing key and an explicit -1 both mean
            ' that feature was not produced.
            lWshdOID = If(ApConfigBasic.HashtableGetValue(settings, "MOID", -1, True), -1)
            lPntOID = If(ApConfigBasic.HashtableGetValue(settings, "PNTOID", -1, True), -1)
            'get the global watershed point id, and watershed OID
            If lWshdOID <> -1 And lPntOID <> -1 Then
                Dim watershedLayer As ApLayer
                Dim GWPointLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                Dim GWPointFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
                Dim gwpdataSet As ESRI.ArcGIS.Geodatabase.IDataset
                watershedLayer = apLayers.GetApLayerByTagName("GlobalWatershedPoint")
                GWPointLayer = watershedLayer.pLayer
                GWPointFClass = GWPointLayer.FeatureClass
                ' Refreshes the field indexes against the actual feature class, so the
                ' ApField.index values used in Value(...) address the right columns.
                watershedLayer.fields.UpdateFieldsIndex(GWPointFClass)
                gwpdataSet = GWPointFClass

                Dim gwlayer As ApLayer
                Dim gwFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                Dim gwFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
                gwlayer = apLayers.GetApLayerByTagName("GlobalWatershed")
                gwFLayer = gwlayer.pLayer
                gwFClass = gwFLayer.FeatureClass
                gwlayer.fields.UpdateFieldsIndex(gwFClass)

                Dim workspace As IWorkspace
                workspace = gwpdataSet.Workspace
                ' The edit session is opened on the point feature class's workspace, and the
                ' watershed feature is edited inside that same session, so both classes are
                ' expected in that workspace.
                ApConfig.Editor.StartEditing(workspace)
                bStartedEditing = True
                ApConfig.Editor.StartOperation()


                Dim namefld As ApField
                Dim descfld As ApField
                Dim prmgrfld As ApField
                'get the attributes fields
                'NAME
                namefld = watershedLayer.fields.GetApFieldByTagName("NAME")
                'DESCRIPTION
                descfld = watershedLayer.fields.GetApFieldByTagName("DESCRIPTION")
                prmgrfld = watershedLayer.fields.GetApFieldByTagName("PROJECTMGR")
                'get the global watershed point feature
                Dim pGwpFeature As IFeature
                ' GetFeature throws if lPntOID does not exist, which sends control to the Catch
                ' block and discards the edits.
                pGwpFeature = GWPointFClass.GetFeature(lPntOID)
                'Copy in the NAME,DESCRIPTION
                pGwpFeature.Value(namefld.index) = strname
                pGwpFeature.Value(descfld.index) = strDescription
                pGwpFeature.Value(prmgrfld.index) = projectMgr
                'store the updates
                pGwpFeature.Store()

                Dim p1GwpFeature As IFeature
                Dim name1fld As ApField
                Dim desc1fld As ApField
                'get the attributes fields
                'NAME
                name1fld = gwlayer.fields.GetApFieldByTagName("NAME")
                'DESCRIPTION
                desc1fld = gwlayer.fields.GetApFieldByTagName("DESCRIPTION")
                'copy in the attributes
                p1GwpFeature = gwFClass.GetFeature(lWshdOID)
                p1GwpFeature.Value(name1fld.index) = strname
                p1GwpFeature.Value(desc1fld.index) = strDescription
                p1GwpFeature.Store()
                'store and stop editing the workspace with a save
                ApConfig.Editor.StopOperation("")
                ' True saves the edits and ends the session this call opened.
                ApConfig.Editor.StopEditing(True)

                Dim pQfilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
                pQfilter = New ESRI.ArcGIS.Geodatabase.QueryFilter

                ' The where clause selects one feature by OID, e.g. "OBJECTID=42" when the point
                ' OID is 42 and the OID field is OBJECTID.
                pQfilter.WhereClause = GWPointFClass.OIDFieldName & "=" & lPntOID
                Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
                pSelSet = GWPointFClass.Select(pQfilter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, gwpdataSet.Workspace)
                Dim pGWPFeatureSelection As IFeatureSelection
                pGWPFeatureSelection = GWPointLayer
                pGWPFeatureSelection.SelectionSet = pSelSet

                pQfilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                pQfilter.WhereClause = gwFClass.OIDFieldName & "=" & lWshdOID
                Dim pSSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
                pSSet = gwFClass.Select(pQfilter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, gwpdataSet.Workspace)
                p1GwpFeature = gwFClass.GetFeature(lWshdOID)
                Dim pGWFeatureSelection As IFeatureSelection
                pGWFeatureSelection = gwFLayer
                pGWFeatureSelection.SelectionSet = pSSet

                Dim pSelEvents As ISelectionEvents
                pSelEvents = m_map
                ' Raising SelectionChanged on the map lets views and tables react to the selection
                ' sets assigned directly to the two layers.
                pSelEvents.SelectionChanged()
                'set the extent using the global watershed feture
                Dim env As IEnvelope
                env = p1GwpFeature.ShapeCopy.Envelope
                ' Expands the watershed's envelope by a factor of 1.2 around its center, so a
                ' watershed 1000 units wide is shown in an extent 1200 units wide.
                env.Expand(1.2, 1.2, True)
                m_activeview.Extent = env

                m_activeview.Refresh()


            End If
            ' The return value is set before the messages, so a nonempty RETURNMSG still returns 0
            ' and replaces the success message.
            ImpactDelineationWk = 0

            Dim sMsgOut As String
            sMsgOut = ApConfigBasic.HashtableGetString(settings, "RETURNMSG", "")
            If sMsgOut <> "" Then
                MsgBox(sMsgOut, MsgBoxStyle.OkOnly, m_caption)
                Exit Function
            End If
            MsgBox("Impact Delineation successfully completed", MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            ' Abandons the operation and stops editing without saving, but only if this call
            ' started the session and it is still open.
            If bStartedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_caption)
            ImpactDelineationWk = 20003
            ' Rethrowing hands the exception to OnMouseUp, whose own catch maps it to 20003; the
            ' value assigned above is not delivered.
            Throw (ex)
        Finally
            ' Runs on every exit, including early returns, so the "ImpactPointDel" marker never
            ' outlives one run.
            m_activeview.Refresh()
            ApConfig.apProgMgr.pUtils.RemoveElementsByName(m_map, "ImpactPointDel")

        End Try

    End Function
End Class

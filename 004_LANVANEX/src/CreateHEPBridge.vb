' Implements an ArcMap tool that places bridge-type hydraulic element points (HEPs) on a DEM and
' records each bridge in a configured sub-element table. A left click sets up the layers if
' needed, turns the screen position into a map point and calls CreateHEPBridgeWk, which shows an
' attribute dialog and stores one point. The OID of each stored point is added to
' m_deleteStringHEPPoint until the bridge is finished or cancelled. For BRIDGE PIER, the click
' finishes the bridge at once. For BRIDGE DECK and BRIDGE OPENING, a right click shows
' Finish/Cancel, and CreateSubElementWk then writes the sub-element row or deletes the pending
' points. The forms and flags in ApConfigLANVANEX and the shared fields of frmEditAttributes pass
' state between the tool, its dialogs and the finish/cancel step.
Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports System.Data.OleDb
Imports System.Data

Imports ApFramework9
Imports ApUniqueIDMgr
Imports ESRI.ArcGIS.Display

Imports ESRI.APWR.ApHydro

Imports Microsoft.VisualBasic
Imports System.Reflection
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' COM-visible ArcMap tool; the three GUID constants below fix its COM identity, so changing them
''' makes it a new command to ArcMap.
''' </summary>
<ComClass(CreateHEPBridge.ClassId, CreateHEPBridge.InterfaceId, CreateHEPBridge.EventsId)> _
Public Class CreateHEPBridge
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "088a92a0-7026-4c39-a7eb-31fc05e1d524"
    Public Const InterfaceId As String = "6f330079-6e92-4c2d-aeab-046d46afbf48"
    Public Const EventsId As String = "f765382c-1ff3-484e-8730-92abc02fcf69"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_mousecursor As IMouseCursor
    Private m_ApConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As New ApUtilsGen

    Private m_activeview As IActiveView
    ''' <summary>
    ''' Map-space location of the last left click; CreateHEPBridgeWk samples the DEM and builds the
    ''' new point from it, and it is snapped and may be reprojected in place.
    ''' </summary>
    Private m_point As IPoint
    ''' <summary>
    ''' Resolved layer set (RawDEM, HYDRAULIC_ELEMENT_POINT, HydroJunction); stays Nothing until
    ''' CreateHEPBridgeWp succeeds, and both worker methods read it rather than their apLayers
    ''' argument.
    ''' </summary>
    Private m_apLayers As ApLayers
    Private m_helpTopic As String
    Private m_subElemEditAttributesForm As frmEditAttributes
    ''' <summary>
    ''' Unique-ID generator, created lazily on the first stored point; CreateSubElementWk only
    ''' assigns a HYDROID to the new sub-element row once this exists.
    ''' </summary>
    Private m_uidMgr As IApUIDGen
    ''' <summary>
    ''' Pending point OIDs held as an unclosed SQL list such as "(12,15"; each delete path appends
    ''' ")" and uses it in an IN clause, then resets it to "" so the next point starts a new list.
    ''' </summary>
    Private m_deleteStringHEPPoint As String

    ''' <summary>
    ''' Editor snap environment, taken from ApConfig.Editor on each point creation and used to snap
    ''' the clicked point before it is stored.
    ''' </summary>
    Private m_snapEnv As ISnapEnvironment
    ''' <summary>
    ''' True when no bridge is in progress (set on activation, finish and cancel), False once a
    ''' point has been stored; its value is handed to the point dialog as
    ''' frmEditAttributes.m_upstream.
    ''' </summary>
    Private m_bridgeComplete As Boolean
    ''' <summary>
    ''' Last HEP point stored; CreateSubElementWk passes it to the sub-element dialog as
    ''' m_usFeature.
    ''' </summary>
    Private m_hepFeature As IFeature

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers and unregisters the class in the ArcMap commands category so it can be placed on
    ''' toolbars.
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

    Public Sub New()

        MyBase.New()

        Try
            m_caption = "Create HEP Bridge Type"
            m_category = "LANVANEX"
            m_message = "Create HEP Bridge Type"
            m_toolTip = "Create HEP Bridge Type"
            m_name = "CreateHEPBridgeType"

            ' The icon comes from the embedded resource LANVANEX.bridge.bmp; if it is missing the
            ' exception is caught and only a warning is shown, so the tool is still created.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("LANVANEX.bridge.bmp"))
            m_cursor = System.Windows.Forms.Cursors.Cross
            m_helpID = 227
        Catch ex As Exception
            MsgBox("ApTool construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            ' Only an ArcMap application hook is accepted; with any other hook the fields stay
            ' Nothing and later calls that use m_app will fail.
            If Not TypeOf hook Is IMxApplication Then Exit Sub
            m_app = hook
            m_doc = m_app.Document
            m_ApConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
            m_helpFile = ApConfig.helpFileName
            m_helpTopic = "Create HEP"
            ' Builds the compiled-help topic path by trimming and replacing spaces with
            ' underscores, so "Create HEP" becomes "::/ARCHYDRO_rtf/Create_HEP".
            m_helpTopic = "::/ARCHYDRO_rtf/" + Replace$(Trim$(m_helpTopic), " ", "_")

        Catch ex As Exception
            MsgBox("ApTool creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
    ''' <summary>
    ''' Chosen from the HEP type currently in the help-list combo, compared case-insensitively; any
    ''' type other than DECK or OPENING gets the pier text.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Tooltip() As String
        Get
            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE DECK", CompareMethod.Text) = 0 Then
                Return "For BRIDGE DECK, right click to finish adding points for BRIDGE DECK SubElement"
            ElseIf StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE OPENING", CompareMethod.Text) = 0 Then
                Return "For BRIDGE OPENING, right click to finish adding points for BRIDGE OPENING SubElement"
            Else
                Return "Click on a point to create BRIDGE PIER"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same text as Tooltip, so the status bar and tooltip always agree for the selected HEP type.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE DECK", CompareMethod.Text) = 0 Then
                Return "For BRIDGE DECK, right click to finish adding points for BRIDGE DECK SubElement"
            ElseIf StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE OPENING", CompareMethod.Text) = 0 Then
                Return "For BRIDGE OPENING, right click to finish adding points for BRIDGE OPENING SubElement"
            Else
                Return "Click on a point to create BRIDGE PIER"
            End If
        End Get
    End Property

    Public Overrides Sub OnClick()

        Try

            ' A non-BRIDGE type hands over to the LANVANEX.CreateHEP tool. That tool is added to a
            ' temporary shortcut menu only to get a command item that can become the current tool.
            If Not ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text.StartsWith("BRIDGE") Then
                ' A fresh shortcut bar is created on each such click; its first added item becomes
                ' the active tool, so this tool is no longer current afterwards.
                Dim commandBars As ICommandBars = m_app.Document.CommandBars
                Dim commands(1) As ICommandItem
                Dim commandBar As ICommandBar = commandBars.Create("HEP", ESRI.ArcGIS.SystemUI.esriCmdBarType.esriCmdBarTypeShortcutMenu)
                Dim command As New UIDClass
                command.Value = "LANVANEX.CreateHEP" ' dll name.class name

                commands(0) = commandBar.Add(command)
                m_app.CurrentTool = commands(0)

            Else

                ' Bridge types cache the focus map and its active view, which later refreshes and
                ' the point dialog use, and mark that no bridge is in progress.
                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                m_mousecursor = New MouseCursor
                m_activeview = m_map
                m_bridgeComplete = True

            End If
            Return

        Catch ex As Exception
            ApConfigG.ShowMsg(Me.m_caption & " activation failure:" & vbCrLf & Me.GetType().ToString & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Right click is the Finish/Cancel step for BRIDGE DECK and BRIDGE OPENING; returning True
    ''' tells ArcMap the tool handled the context menu.
    ''' </summary>
    Public Overloads Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' used override instead of onClick since onClick does not provide x,y

        Dim msgReturn As String

        Try
            ' removed create map coz its setup once AH menu item is clicked.

            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE PIER", CompareMethod.Text) = 0 Then
                Exit Function
            End If

            ' The Finish/Cancel menu is shown first; CreateSubElementWk then acts on whichever of
            ' BOOL_BRIDGE_CANCEL or BOOL_BRIDGE_FINISH is set, and does nothing when neither is.
            Me.ShowContextMenu()
            OnContextMenu = True
            Dim result = CreateSubElementWk(m_apLayers, m_caption, msgReturn)
            ' A return of 0 or ApCancel is silent; any other code, such as 20003, shows the
            ' message the worker built.
            If (result <> ApErrorCode.ApCancel And result <> 0) Then MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)

            '**lanvanex specific
        Catch ex As Exception

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds a two-entry popup from the LANVANEX.BridgeFinish and LANVANEX.BridgeCancel commands,
    ''' with subtypes 1 and 2, and shows it at screen position 0,0; any failure is swallowed.
    ''' </summary>
    Private Sub ShowContextMenu()

        Try
            Dim menu As ICommandBar = m_app.Document.CommandBars.Create("MyShortCut", ESRI.ArcGIS.SystemUI.esriCmdBarType.esriCmdBarTypeShortcutMenu)
            Dim item As UID = New UIDClass
            item.Value = "LANVANEX.BridgeFinish"
            item.SubType = 1 'Finish
            menu.Add(item, 0)

            item.Value = "LANVANEX.BridgeCancel"
            item.SubType = 2 'Cancel
            menu.Add(item, 1)

            menu.Popup(0, 0)
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Guards against leaving the tool with an unfinished deck or opening: pending points are
    ''' either deleted on the user's consent or the switch is refused.
    ''' </summary>
    Public Overloads Overrides Function Deactivate() As Boolean
        Dim Msg As String
        Dim gpUtil As IGPUtilities2

        Try
            'Determine if it is necessary to Call base.Deactivate based on your logic that uses a Select Case or If blocks.
            'Typically this is the place to stop the command in case the user changes tools, 
            'beginning a new drawing while using the sketch tool is a good example.

            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE PIER", CompareMethod.Text) = 0 Then
                Deactivate = MyBase.Deactivate
                Exit Function
            End If

            ' An empty OID list means nothing is pending and the tool can be left without a
            ' prompt.
            If m_deleteStringHEPPoint = "" Then     'if deleteStringHEPPoint is not empty then clear those feature if user decides to change tools or switch
                Return MyBase.Deactivate
            End If

            Msg = "You did not finish adding HEPs. Edits since the last RightClick->Finish will be deleted." & vbCrLf
            Msg = Msg & "Do you want to continue?"
            ' Yes deletes every pending point; No returns False so ArcMap keeps this tool active
            ' and the bridge can still be finished.
            If MsgBox(Msg, MsgBoxStyle.YesNo, ApConfigLANVANEX.FRM_HELPLIST.Text) = MsgBoxResult.Yes Then

                Dim apHEPPointLayer As ApLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
                Dim HEPPointfeatureLayer As IFeatureLayer = apHEPPointLayer.pLayer
                Dim HEPpointOC As IFeatureClass = HEPPointfeatureLayer.FeatureClass
                apHEPPointLayer.Fields.UpdateFieldsIndex(HEPpointOC)
                gpUtil = New GPUtilities
                If m_deleteStringHEPPoint <> "" Then
                    gpUtil.SetupEditSession(HEPpointOC)
                    ' Closing the list turns, for example, "(12,15" into "(12,15)", giving the
                    ' clause "OBJECTID IN (12,15)" when the OID field is OBJECTID.
                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                    Dim pQfilter As IQueryFilter = New QueryFilter
                    pQfilter.WhereClause = HEPpointOC.OIDFieldName & " IN " & m_deleteStringHEPPoint
                    Dim pTable2 As ITable = HEPpointOC
                    ' DeleteSearchedRows removes the rows inside the edit session opened just
                    ' above; CleanupEditSession(False) then ends that session.
                    pTable2.DeleteSearchedRows(pQfilter) ' Deletes the row from the table(may or many not have geom) specified filter criteria.
                    gpUtil.CleanupEditSession(False)

                    m_deleteStringHEPPoint = ""
                    m_bridgeComplete = True
                Else
                    Return True
                End If
            Else
                Return False
            End If

        Catch

        Finally
            ' Runs on every path so deleted points disappear from the map. A tool that handed over
            ' to CreateHEP on its click has no view.
            If Not m_activeview Is Nothing Then m_activeview.Refresh()
        End Try
    End Function

    ''' <summary>
    ''' Only the left button (1) creates a point; other buttons fall through without any action.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '**lanvanex specific
        Dim toolok As Boolean
        Dim problemwithlayers As String
        Dim msgReturn As String

        Dim display As IMxApplication
        Dim screenDisplay As IScreenDisplay
        Dim displayTransformation As IDisplayTransformation
        Try
            toolok = False
            If Button = 1 Then
                ' When the current layers fail the check, the layer set is rebuilt through
                ' CreateHEPBridgeWp and checked again; a Nothing result means the user cancelled
                ' or setup failed, so the click is dropped silently.
                toolok = ApConfig.allLayersOk(m_apLayers, problemwithlayers)
                If toolok = False Then
                    Call CreateHEPBridgeWp(1)
                    If m_apLayers Is Nothing Then
                        toolok = False
                        Exit Sub
                    End If
                    toolok = ApConfig.allLayersOk(m_apLayers, problemwithlayers)
                End If
                If Not toolok Then
                    MsgBox(problemwithlayers)
                    Exit Sub
                End If

                ' The click is converted through the focus screen's display transformation, so
                ' m_point is in map units before CreateHEPBridgeWk samples the DEM.
                display = m_app
                screenDisplay = display.Display.FocusScreen
                displayTransformation = screenDisplay.DisplayTransformation
                m_point = displayTransformation.ToMapPoint(X, Y)

                Dim result = CreateHEPBridgeWk(m_apLayers, m_caption, msgReturn) 'silent
                If (result <> ApErrorCode.ApCancel And result <> 0) Then MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)

                ' A pier is one point, so the bridge is finished straight away by setting the
                ' finish flag and calling CreateSubElementWk; a Nothing form means the point
                ' dialog was dismissed with Finish and no point was stored.
                If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE PIER", CompareMethod.Text) = 0 Then
                    If Not ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES Is Nothing Then
                        ApConfigLANVANEX.BOOL_BRIDGE_FINISH = True
                        result = CreateSubElementWk(m_apLayers, m_caption, msgReturn)
                        If (result <> ApErrorCode.ApCancel And result <> 0) Then MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ' Exceptions whose message is the ApCancel code as text are user cancellations and are
            ' not reported.
            If StrComp(ex.Message, CStr(ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Describes the layers and fields the tool needs and has the framework match them to the map;
    ''' the result goes into m_apLayers, and callers test that field rather than the return value.
    ''' </summary>
    Private Function CreateHEPBridgeWp(ByVal silent As Integer) As Long
        'set up the layers used by the tool

        Dim newField As ApField
        Dim layerFields As ApFields
        Dim newLayer As ApLayer
        Dim apLayersCol As dCollection
        Dim msg As String
        Dim apErr As ApError

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Function
            End If

            m_apLayers = New ApLayers()

            ' added for new point tool
            newLayer = m_apLayers.Create("RawDEM", True, ApLayerType.apRasterLayer)
            m_apLayers.Add(newLayer, newLayer.TagName)

            'HEP point layers
            newLayer = m_apLayers.Create("HYDRAULIC_ELEMENT_POINT", True, ApLayerType.apFeatureLayer, ApLayerCreation.apMustAppendToFC, , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, , , , , , , , "")
            layerFields = newLayer.Fields
            newField = layerFields.Create("HYDROCODE", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("SUBELEMENT_TYPE", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("POINT_TYPE_DESC", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("SUBELEMENT_INDEX_CNT", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("ELEMENTZ", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 8, 0, Nothing, 1)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("SUBELEMENTID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            layerFields.Add(newField, newField.TagName)
            m_apLayers.Add(newLayer, newLayer.TagName)
            'junction layer
            newLayer = m_apLayers.Create("HydroJunction", True, ApLayerType.apFeatureLayer)
            layerFields = newLayer.Fields
            newField = layerFields.Create("HYDROID", ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("HYDROCODE", ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeString)
            layerFields.Add(newField, newField.TagName)
            m_apLayers.Add(newLayer, newLayer.TagName)
            'get the apLayers
            apLayersCol = New dCollection
            apLayersCol.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            apLayersCol.Add(ApConfigG.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            apLayersCol.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            apLayersCol.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            apLayersCol.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            apLayersCol.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' The returned collection holds the matched ApLayers at index 0 and, when matching
            ' failed, an ApError at index 1.
            apLayersCol = ApConfig.apProgMgr.GetApLayersByCollection(m_apLayers, apLayersCol)
            If apLayersCol Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(msg)
            End If

            ' Layers Nothing with no error, or with an ApCancel error, exits quietly with
            ' m_apLayers left Nothing; any other error is raised and reported below.
            m_apLayers = apLayersCol.GetValue(0)
            If m_apLayers Is Nothing Then
                apErr = apLayersCol.GetValue(1)
                If apErr Is Nothing Then
                    Exit Function
                Else
                    m_apLayers = Nothing
                    msg = "Problem with input themes.  Operation cancelled!"
                    If apErr.Number <> ApErrorCode.ApCancel Then
                        msg = apErr.toString & " " & msg
                        Throw New ApplicationException(msg)
                    Else
                        Exit Function
                    End If
                End If
            Else
                ' An empty but non-null layer set is also treated as a failure.
                If (m_apLayers.Count = 0) Then 'should never happen - just in case!
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(msg)
                End If
            End If
        Catch ex As Exception
            ' Every failure in this method ends here in a message box, so OnMouseDown sees only a
            ' Nothing m_apLayers.
            MsgBox(ex.Message, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "CreateHEPBridgeWp")
        End Try
    End Function

    ''' <summary>
    ''' Creates one bridge point: validates the layers, subtype domain and config, collects
    ''' attributes through a modal dialog, then stores the point and adds its OID to the pending
    ''' list. Returns 0 on success or when Finish is chosen, and 20003 with msgReturn set on any
    ''' failure.
    ''' </summary>
    Public Function CreateHEPBridgeWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long

        Dim gpUtil As IGPUtilities2
        Dim apHEPPointLayer As ApLayer
        Dim pubHEPFeatureClass As IFeatureClass
        Dim pHEPPointFeatureLayer As IFeatureLayer
        Dim hepcodeField As ApField
        Dim subelementcntField As ApField
        Dim subelementIDField As ApField
        Dim hepPointCodeField As ApField

        Dim apHP As ApLayer
        Dim hpJunctionFeatureClass As IFeatureClass
        Dim hpFeatureLayer As IFeatureLayer
        Dim pHPJuncFeatureSel As IFeatureSelection
        Dim selLen As Long
        Dim selectionSet As ISelectionSet
        Dim featureCursor As IFeatureCursor
        Dim pUpFeature As IFeature
        Dim pSelFeature As IFeature
        Dim index As Long
        Dim fieldIndex As Long
        Dim pWksp As IWorkspace
        Dim domainname As String
        Dim typname As String
        Dim domain As IDomain
        Dim codedDomain As ICodedValueDomain
        Dim wSpaceDomains As IWorkspaceDomains
        Dim schemaDomains As IWorkspaceDomains
        Dim wSpace As IWorkspace
        Dim pDataset As IDataset
        Dim fld As ApField
        Dim fields As ApFields
        Dim hepLayer As ApLayer
        Dim subelmNode As MSXML2.IXMLDOMNode
        Dim apLayersNode As MSXML2.IXMLDOMNode
        Dim hepApLayers As ApLayers
        Dim cellValue As String
        Dim gCode As String
        Dim pTable As ITable
        Dim pFeature As IFeature
        Dim frmEdit As frmEditAttributes

        Try
            gpUtil = New GPUtilities
            m_snapEnv = ApConfig.Editor

            ' Non-bridge types belong to the CreateHEP tool, so they are refused here with code
            ' 20003.
            If Not ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text.StartsWith("BRIDGE") Then
                msgReturn = "Click CreateHEP Tool to create HEP of Non-BRIDGE type!"
                CreateHEPBridgeWk = 20003
                Exit Function
            End If

            Dim pDEMLayer As ApLayer = m_apLayers.GetApLayerByTagName("RawDEM")
            Dim pRasterLayer As IRasterLayer = pDEMLayer.pLayer
            Dim pRasterGeoDataset As IGeoDataset = pRasterLayer.Raster

            apHEPPointLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT") 'locate the point layer
            pHEPPointFeatureLayer = apHEPPointLayer.pLayer
            pubHEPFeatureClass = pHEPPointFeatureLayer.FeatureClass
            apHEPPointLayer.Fields.UpdateFieldsIndex(pubHEPFeatureClass)
            hepcodeField = apHEPPointLayer.Fields.GetApFieldByTagName("HYDROCODE")
            subelementcntField = apHEPPointLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
            subelementIDField = apHEPPointLayer.Fields.GetApFieldByTagName("SUBELEMENTID")
            hepPointCodeField = apHEPPointLayer.Fields.GetApFieldByTagName("POINT_TYPE_DESC")
            apHP = m_apLayers.GetApLayerByTagName("HydroJunction")
            hpFeatureLayer = apHP.pLayer
            hpJunctionFeatureClass = hpFeatureLayer.FeatureClass
            apHP.Fields.UpdateFieldsIndex2(hpJunctionFeatureClass)
            ' The HydroJunction selection is read up front; its count is checked only when the HEP
            ' type's config asks for a HydroJunction selection, and only the first feature is
            ' used.
            pHPJuncFeatureSel = hpFeatureLayer   ' pFtrLayer
            selectionSet = pHPJuncFeatureSel.SelectionSet
            selLen = selectionSet.Count
            selectionSet.Search(Nothing, False, featureCursor)

            pUpFeature = featureCursor.NextFeature

            pDataset = pubHEPFeatureClass
            pWksp = pDataset.Workspace
            'open the domain and subtype related to hep code

            typname = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            Dim subtypes As ISubtypes
            subtypes = pubHEPFeatureClass
            ' Point types are stored as subtypes, so a point layer without a subtype field cannot
            ' hold bridge points.
            If subtypes.HasSubtype = False Then
                msgReturn = "Subtype field not defined for layer " & apHEPPointLayer.Name & "."
                CreateHEPBridgeWk = 20003
                Exit Function
            End If
            typname = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            pDataset = pubHEPFeatureClass
            pWksp = pDataset.Workspace
            ' The subtype code for the combo text, for example "BRIDGE DECK", selects which
            ' subtype-level domain POINT_TYPE_DESC should use.
            index = GDBHelper.ReturnSubTypeCode(subtypes, typname, gCode)
            domain = subtypes.Domain(index, hepPointCodeField.Name)
            If domain Is Nothing Then
                'find the domain name based on HEP code
                wSpaceDomains = pWksp 'data base
                ' With no subtype domain, a name is derived from the type: "Bridge Deck" is
                ' upper-cased and stripped of spaces to "BRIDGEDECK", giving
                ' "dPOINTTYPE_BRIDGEDECK"; PIPE and BARREL both map to "dPOINTTYPE_PIPEBARREL".
                domainname = Trim(UCase(typname))
                domainname = Replace(domainname, " ", "")
                If domainname = "PIPE" Or domainname = "BARREL" Then
                    domainname = "dPOINTTYPE_PIPEBARREL"
                Else
                    domainname = "dPOINTTYPE_" & domainname
                End If
                'domain names for hep point code do not match 1:1 with subtype code
                If Not wSpaceDomains Is Nothing Then _
                domain = wSpaceDomains.DomainByName(domainname)
                ' When the data workspace lacks the domain but the schema workspace has it, all
                ' domains are copied from the schema into the data workspace first.
                If domain Is Nothing Then
                    wSpace = ApConfig.apProgMgr.GetSchemaWorkspace(ApConfig.configNodeName(""))
                    If Not wSpace Is Nothing Then
                        schemaDomains = wSpace
                        domain = schemaDomains.DomainByName(domainname)
                        If Not domain Is Nothing Then
                            Call m_utilsGen.CopyDomains(wSpace, pWksp) 'copy hep code, sw type and other domains if any
                        End If
                    End If
                End If
                ' The domain is re-read from the data workspace so the subtype points at the local
                ' copy; a failure to assign it is ignored and the point is still created.
                domain = wSpaceDomains.DomainByName(domainname)
                If Not domain Is Nothing Then
                    Try
                        subtypes.Domain(index, hepPointCodeField.Name) = domain
                    Catch ex As Exception
                    End Try
                End If
            End If

            'find the HEP point code sub element table
            subelmNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "HEPTypes/HEPType[@Name='" & typname & "']")
            If subelmNode Is Nothing Then
                msgReturn = "HEPDataEntry Node not defined for " & typname & "!"
                CreateHEPBridgeWk = 20003
                Exit Function
            End If
            'get the apLayers
            apLayersNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']")
            If apLayersNode Is Nothing Then
                msgReturn = "HEPDataEntry/ApLayers Node not defined!"
                CreateHEPBridgeWk = 20003
                Exit Function
            End If
            'set up the layers
            hepApLayers = ApConfig.apProgMgr.GetApLayers(apLayersNode, "TagName")
            'check the sub element table of the HEP type
            Dim subelementTable As String = subelmNode.attributes.getNamedItem("SubElementTable").text
            Dim subElementLayer As ApLayer
            If StrComp(subelementTable, "None", CompareMethod.Text) <> 0 Then
                subElementLayer = hepApLayers.GetApLayerByTagName(subelementTable)
                If Not subElementLayer Is Nothing Then
                    ' A missing table is created from its ApLayer definition after the schema
                    ' domains are copied, so its coded-value fields resolve; if it still has no
                    ' table, the call fails with 20003.
                    pTable = m_utilsGen.OpenTable(pWksp, subelementTable)
                    If pTable Is Nothing Then
                        'copy the domains and create the missing subelement table
                        wSpace = ApConfig.apProgMgr.GetSchemaWorkspace(ApConfig.configNodeName(""))
                        Call m_utilsGen.CopyDomains(wSpace, pWksp)
                        Dim createResult As Integer = m_utilsGen.CreateFeatureLayerFromApLayer(subElementLayer, pWksp, "OBJECTID", "SHAPE", Nothing, Nothing, Nothing, Nothing, Nothing, 0, False)
                        pTable = subElementLayer.pTable
                        If pTable Is Nothing Then
                            msgReturn = "Subelement table " & subelementTable & " associated to subtype " & typname & " does not exist in workspace " & pWksp.PathName & "."
                            CreateHEPBridgeWk = 20003
                            Exit Function
                        End If
                    End If
                Else
                    msgReturn = "Subelement table ApLayer not properly defined for subelement table " & subelementTable & "."
                    CreateHEPBridgeWk = 20003
                    Exit Function
                End If
            End If
            'check if an upstream/downstream feature selection is needed
            Dim selLayerTag As String
            ' Selection "None" means no selected feature is needed; any other tag needs at least
            ' one selected feature in the map, and for HydroJunction exactly one selected
            ' junction.
            selLayerTag = subelmNode.attributes.getNamedItem("Selection").text
            If StrComp(selLayerTag, "None", CompareMethod.Text) <> 0 Then
                If m_map.SelectionCount = 0 Then
                    msgReturn = "Please select a feature from " & selLayerTag & " and try again!"
                    CreateHEPBridgeWk = 20003
                    Exit Function
                End If

                If StrComp(selLayerTag, "HydroJunction", CompareMethod.Text) = 0 Then
                    If selLen = 0 Then
                        msgReturn = "Please select a HydroJunction feature and try again!"
                        CreateHEPBridgeWk = 20003
                        Exit Function
                    ElseIf selLen > 1 Then
                        msgReturn = "Please select only one feature from " & selLayerTag & " and try again!"
                        CreateHEPBridgeWk = 20003
                        Exit Function
                    Else
                        pSelFeature = pUpFeature
                    End If
                End If
            End If
            hepLayer = hepApLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            fields = hepLayer.Fields
            Dim elementZ As Double
            ' Elevation is the DEM cell value under the click; a non-numeric result, such as no
            ' data, leaves elementZ at 0.
            cellValue = RasterHelper.GetCellValue(m_point, pRasterLayer, gCode)
            If IsNumeric(cellValue) Then
                elementZ = cellValue
            End If
            'set up frmEditAttributes for new HEP Point feature
            frmEdit = New frmEditAttributes
            frmEditAttributes.m_upstream = m_bridgeComplete '*lanvanex
            frmEditAttributes.m_apFields = fields
            frmEdit.Text = "Hydraulic Element Point - " & ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            frmEditAttributes.m_map = m_map
            frmEditAttributes.m_hepApLayer = apHEPPointLayer
            frmEditAttributes.m_elevation = elementZ
            frmEditAttributes.m_selectedFeature = pSelFeature
            frmEditAttributes.m_objectClass = pubHEPFeatureClass
            ' The form is published through ApConfigLANVANEX so code outside this class can reach
            ' it, and so Finish can be reported by clearing that reference.
            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES = frmEdit
            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.ShowDialog()

            ' A Nothing form after the dialog means Finish: the pending points of this bridge are
            ' deleted, no new point is stored, and the method returns 0.
            If ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES Is Nothing Then
                'finish pressed
                If m_deleteStringHEPPoint <> "" Then
                    gpUtil.SetupEditSession(pubHEPFeatureClass)
                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                    Dim pQfilter As IQueryFilter = New QueryFilter
                    pQfilter.WhereClause = pubHEPFeatureClass.OIDFieldName & " IN " & m_deleteStringHEPPoint
                    Dim pTable2 As ITable = pubHEPFeatureClass
                    pTable2.DeleteSearchedRows(pQfilter) ' Deletes the row from the table(may or many not have geom) specified filter criteria.
                    m_deleteStringHEPPoint = ""
                    gpUtil.CleanupEditSession(False)
                End If
                Exit Function
            End If

            m_mousecursor.SetCursor(2)
            ' The unique-ID generator is created through COM by its ProgID the first time a point
            ' is stored.
            If (m_uidMgr Is Nothing) Then
                m_uidMgr = CreateObject("ApUniqueIDMgr.ApUIDGen")
            End If

            ' ID tables and an edit session on the point layer's workspace are set up before the
            ' feature is created, and the point is snapped to the editor's snap environment.
            Call ApConfig.apProgMgr.CreateUniqueIdTables(pDataset.Workspace, ApConfig.apProgMgr.GetAppConst(0), ApConfig.apProgMgr.GetAppConst(1), "LAYERKEY", "HYDROID", "LAYERNAME", "", "IDNAME")
            Call ApConfig.startEditor(pWksp, pubHEPFeatureClass)
            m_snapEnv.SnapPoint(m_point)
            pFeature = pubHEPFeatureClass.CreateFeature
            ' The click is projected into the feature's spatial reference, when it has one, so the
            ' stored shape lines up with the layer.
            If Not pFeature.Shape.SpatialReference Is Nothing Then m_point.Project(pFeature.Shape.SpatialReference)
            pFeature.Shape = m_point
            pFeature.Store()
            ' The first point opens the list, as "(" plus the OID, and later points append a comma
            ' and their OID, so OIDs 12 then 15 give "(12,15".
            If m_deleteStringHEPPoint = "" Then
                m_deleteStringHEPPoint = "(" & pFeature.OID
            Else
                m_deleteStringHEPPoint = m_deleteStringHEPPoint & "," & pFeature.OID
            End If

            'populate the HEP attributes
            Dim subelementTypeField As String
            subelementTypeField = subtypes.SubtypeFieldName
            Dim rowsCount As Long
            Dim fieldValue As Object

            ' Grid rows map to the ApFields by position: rowsCount advances for every ApField,
            ' even those missing or read-only in the class, so the dialog must list one row per
            ' ApField in the same order.
            For Each fld In fields
                fieldIndex = pubHEPFeatureClass.FindField(fld.Name)
                If fieldIndex <> -1 Then
                    If pubHEPFeatureClass.Fields.Field(fieldIndex).Editable Then
                        Dim row As DataGridViewRow = ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.dgrdFeatures.Rows(rowsCount)
                        fieldValue = row.Cells(1).Value
                        ' DBNull cells and cells holding the text "Null" leave the feature's value
                        ' unchanged.
                        If Not IsDBNull(fieldValue) Then
                            If fieldValue <> "Null" Then
                                ' The subtype field receives the subtype code for the entered
                                ' name; an unknown name falls back to the class's default subtype.
                                If StrComp(fld.Name, subelementTypeField, CompareMethod.Text) = 0 Then 'object class lacks alias on model name field - this will need to be guid based query. 
                                    index = GDBHelper.ReturnSubTypeCode(subtypes, fieldValue, gCode)
                                    If index <> -1 Then
                                        fieldValue = index
                                    Else
                                        fieldValue = subtypes.DefaultSubtypeCode
                                    End If
                                Else
                                    ' Other fields use the field's own coded domain or, failing
                                    ' that, the subtype domain for the last subtype code found;
                                    ' the entered description is turned into its stored code.
                                    codedDomain = pubHEPFeatureClass.Fields.Field(fieldIndex).Domain
                                    If codedDomain Is Nothing Then codedDomain = subtypes.Domain(index, fld.Name) '(need to set the value of the domain first just in case it's null)
                                    If Not codedDomain Is Nothing Then
                                        fieldValue = GDBHelper.ReturnCodedValueDomainCode(codedDomain, fieldValue, gCode)

                                    End If
                                End If
                                pFeature.Value(fieldIndex) = fieldValue
                            End If
                        End If
                    End If
                End If
                rowsCount += 1
            Next

            ' The attributes are stored and the edit session is saved, then this feature is
            ' remembered for the sub-element step and the bridge is marked as in progress.
            pFeature.Store()
            Call ApConfig.stopEditor(pDataset.Workspace, True, "")
            m_hepFeature = pFeature ' save the reference of hepFeature for the BridgeOpening or BridgeDeck so thier New FID gets saved.

            m_bridgeComplete = False 'This ensures that subelementEditAttributes form is disabled until a bridgedeck/opening selection is initiated

            Exit Function
        Catch ex As Exception
            ' On any error the edit session is stopped without saving, discarding the point, and
            ' 20003 is returned with the exception text.
            Call ApConfig.stopEditor(pDataset.Workspace, False, "")
            msgReturn = ex.ToString
            CreateHEPBridgeWk = 20003
            Exit Function
        Finally
            ' m_activeview is set in OnClick; the view is refreshed on every exit path, including
            ' the early 20003 returns.
            m_activeview.Refresh()

            If Not featureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            ' Disposing frees the dialog, but the ApConfigLANVANEX reference to it is left in
            ' place, which OnMouseDown checks for a pier.
            If Not frmEdit Is Nothing Then
                frmEdit.Dispose()
                frmEdit = Nothing
            End If

            If Not wSpace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wSpace)
                wSpace = Nothing
            End If

            ' With exactly one junction selected, the selection set is applied back to the
            ' HydroJunction layer and the view redrawn, so the junction stays selected for the
            ' next point.
            If selLen = 1 Then
                m_ApConfigLANVANEX.ReAssignSelectionSet(m_map, hpFeatureLayer, selectionSet)
                m_activeview.Refresh()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Ends a bridge. With BOOL_BRIDGE_CANCEL set it deletes the pending points. With
    ''' BOOL_BRIDGE_FINISH set it creates one sub-element row, fills it from a dialog and writes its
    ''' HYDROID into the SUBELEMENTID of the matching points. Returns 0 on success or cancel and
    ''' 20003 with msgReturn set on error.
    ''' </summary>
    Public Function CreateSubElementWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim fld As ApField
        Dim fCount As Long
        Dim gpUtil As IGPUtilities2
        Dim index As Long
        Dim fieldValue As Object
        Dim pUpFeature As IFeature
        Dim pubHEPFeatureClass As IFeatureClass
        Dim pHEPPointFeatureLayer As IFeatureLayer
        Dim Optag As Object
        Dim opTable As String
        Dim pRow As IRow
        Dim pBgdTable As ITable
        Dim apHEPType As MSXML2.IXMLDOMNode
        Dim pFeatureCursor As IFeatureCursor
        Dim wSpace As IWorkspace
        Dim domain As ICodedValueDomain
        Dim domainCode As String
        Dim typname As String

        Try
            gpUtil = New GPUtilities
            typname = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            ' The HEP type's config node names the sub-element table; a type without a node fails
            ' before any data is touched.
            apHEPType = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "HEPTypes/HEPType[@Name='" & typname & "']")

            If apHEPType Is Nothing Then
                msgReturn = "HEPDataEntry Node not defined for " & typname & "!"
                CreateSubElementWk = 20003
                Exit Function
            End If

            Dim pBgdLayer As ApLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            pHEPPointFeatureLayer = pBgdLayer.pLayer
            pubHEPFeatureClass = pHEPPointFeatureLayer.FeatureClass
            pBgdLayer.Fields.UpdateFieldsIndex(pubHEPFeatureClass)

            ' BRIDGECANCEL * lanvanex specific
            If ApConfigLANVANEX.BOOL_BRIDGE_CANCEL = True AndAlso m_deleteStringHEPPoint <> "" Then
                gpUtil.SetupEditSession(pubHEPFeatureClass)
                m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"

                Dim pQfilter As IQueryFilter = New QueryFilter
                pQfilter.WhereClause = pubHEPFeatureClass.OIDFieldName & " IN " & m_deleteStringHEPPoint
                Dim pTable2 As ITable = pubHEPFeatureClass
                pTable2.DeleteSearchedRows(pQfilter) ' Delete the row from the table(may or many not have geom) specified filter criteria.
                gpUtil.CleanupEditSession(False)

                m_deleteStringHEPPoint = ""
                m_bridgeComplete = True : ApConfigLANVANEX.BOOL_BRIDGE_CANCEL = False
                Exit Function
            End If

            ' The layer set passed in is replaced by the one defined in the HEPDataEntry config,
            ' when that node exists, so the sub-element table's ApLayer comes from the config.
            If ApConfigLANVANEX.BOOL_BRIDGE_FINISH = True Then
                Dim hepcodeField As ApField
                hepcodeField = pBgdLayer.Fields.GetApFieldByTagName("HYDROCODE")

                Dim sbElmContCntField As ApField
                sbElmContCntField = pBgdLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
                Dim sbElmContIdField As ApField
                sbElmContIdField = pBgdLayer.Fields.GetApFieldByTagName("SUBELEMENTID")
                Dim pDataset As IDataset
                pDataset = pubHEPFeatureClass
                wSpace = pDataset.Workspace
                Dim apLayersNode As MSXML2.IXMLDOMNode
                apLayersNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']")
                If Not apLayersNode Is Nothing Then
                    apLayers = ApConfig.apProgMgr.GetApLayers(apLayersNode, "TagName")
                End If
                opTable = apHEPType.attributes.getNamedItem("SubElementTable").text 'should always be SubElement

                Dim subElementLayer As ApLayer
                If StrComp(opTable, "None", CompareMethod.Text) <> 0 Then
                    subElementLayer = apLayers.GetApLayerByTagName(opTable)
                    If Not subElementLayer Is Nothing Then
                        ' The row is created and stored with only a HYDROID before the dialog
                        ' opens; the HYDROID is set only when the UID manager exists, which
                        ' happens once CreateHEPBridgeWk has stored a point.
                        pBgdTable = m_utilsGen.OpenTable(wSpace, opTable)
                        If Not pBgdTable Is Nothing Then
                            Call gpUtil.SetupEditSession(pBgdTable)
                            pRow = pBgdTable.CreateRow
                            If Not m_uidMgr Is Nothing Then
                                Dim guids() As Double
                                m_uidMgr.GetUniqueIDs(pDataset.Name, pubHEPFeatureClass, 1, guids, "HYDROID", "", "")
                                index = pBgdTable.FindField("HYDROID")
                                If index <> -1 Then
                                    pRow.Value(index) = guids(0)
                                    pRow.Store()
                                End If
                            End If
                            Call gpUtil.CleanupEditSession(False)

                            Dim opLayerfields As ApFields = subElementLayer.Fields
                            m_subElemEditAttributesForm = New frmEditAttributes


                            'set up frmEditAttributes for new SubELEMENT Feature
                            frmEditAttributes.m_apFields = opLayerfields
                            frmEditAttributes.m_map = m_map
                            frmEditAttributes.m_hepApLayer = pBgdLayer
                            m_subElemEditAttributesForm.Text = "SubElement Table - " & ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
                            frmEditAttributes.m_objectClass = pBgdTable

                            ' The dialog receives the last stored point and the row's HYDROID
                            ' through Shared fields of frmEditAttributes; Optag keeps that HYDROID
                            ' for the SUBELEMENTID update below.
                            frmEditAttributes.m_usFeature = m_hepFeature
                            Dim hydroidField As ApField = opLayerfields.GetApFieldByTagName("HYDROID")
                            index = pBgdTable.FindField(hydroidField.Name)
                            If index <> -1 Then
                                'look up the hydroid for the op table
                                Optag = pRow.Value(index)
                                If Not IsDBNull(Optag) Then
                                    frmEditAttributes.m_hydroID = CLng(Optag)
                                End If
                            End If

                            ' As with the point dialog, the form is published through
                            ' ApConfigLANVANEX and a Nothing reference after ShowDialog means
                            ' Cancel.
                            ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES = m_subElemEditAttributesForm
                            ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.ShowDialog()

                            ' A Nothing reference after the dialog means Cancel. The empty row
                            ' made above and the pending points are both removed, and the next
                            ' point starts a new bridge.
                            If ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES Is Nothing Then
                                'cancel pressed

                                If Not pRow Is Nothing Then
                                    Call gpUtil.SetupEditSession(pBgdTable)
                                    pRow.Delete()
                                    Call gpUtil.CleanupEditSession(False)
                                End If

                                If m_deleteStringHEPPoint <> "" Then
                                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                                    Dim pQfilter As IQueryFilter = New QueryFilter
                                    pQfilter.WhereClause = pubHEPFeatureClass.OIDFieldName & " IN " & m_deleteStringHEPPoint
                                    Dim pTable2 As ITable = pubHEPFeatureClass

                                    ' get edit session for HEP
                                    gpUtil.SetupEditSession(pubHEPFeatureClass)
                                    pTable2.DeleteSearchedRows(pQfilter) ' Delete the row from the table(may or many not have geom) specified filter criteria.
                                    ' Clean up edit session for HEP
                                    gpUtil.CleanupEditSession(False)

                                End If

                                m_deleteStringHEPPoint = ""
                                m_bridgeComplete = True : ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False
                                Exit Function
                            Else
                                'set up the field values
                                Call gpUtil.SetupEditSession(pBgdTable)
                                ' Grid rows map to the sub-element ApFields by position: fCount
                                ' advances for every field, including those missing or read-only
                                ' in the table.
                                fCount = 0
                                For Each fld In opLayerfields
                                    index = pBgdTable.FindField(fld.Name)
                                    If index <> -1 Then
                                        If pBgdTable.Fields.Field(index).Editable Then
                                            Dim row As DataGridViewRow = ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.dgrdFeatures.Rows(fCount)
                                            fieldValue = row.Cells(1).Value
                                            If Not IsDBNull(fieldValue) Then
                                                ' A coded description is turned into its code
                                                ' through the field's own domain or, failing that,
                                                ' the workspace domain named on the ApField.
                                                domain = pBgdTable.Fields.Field(index).Domain

                                                If Not domain Is Nothing Then
                                                    fieldValue = GDBHelper.ReturnCodedValueDomainCode(domain, fieldValue, domainCode)
                                                Else
                                                    If fld.DomainName <> "" Then
                                                        Dim wSpaceDom As IWorkspaceDomains = wSpace
                                                        domain = wSpaceDom.DomainByName(fld.DomainName)
                                                        If Not domain Is Nothing Then
                                                            fieldValue = GDBHelper.ReturnCodedValueDomainCode(domain, fieldValue, domainCode)
                                                        End If
                                                    End If
                                                End If

                                                ' The text "Null" means no value, so the row keeps
                                                ' whatever it already holds, such as the HYDROID set
                                                ' earlier.
                                                If fieldValue <> "Null" Then
                                                    pRow.Value(index) = fieldValue
                                                End If
                                            End If
                                        End If
                                    End If
                                    fCount = fCount + 1
                                Next

                                pRow.Store()
                                Call gpUtil.CleanupEditSession(False)
                                ' After the row is stored, the pending points are now part of a
                                ' finished bridge and are no longer subject to deletion.
                                m_deleteStringHEPPoint = ""   ' final addition of STR row
                                ' finished adding subelements
                                index = pBgdTable.FindField(hepcodeField.Name)
                                Dim codeVal = pRow.Value(index)
                                index = pBgdTable.FindField(sbElmContCntField.Name)
                                Dim seContent = pRow.Value(index)


                                ' update the subelement id of the matching heps
                                Call gpUtil.SetupEditSession(pubHEPFeatureClass)

                                ' Runs when both values are present.
                                If Not IsDBNull(codeVal) And Not IsDBNull(seContent) Then

                                    Dim queryFilter1 As IQueryFilter
                                    queryFilter1 = New QueryFilter
                                    ' Quotes in the code are doubled and the count is inserted
                                    ' unquoted; code BR1 with count 3 gives "HYDROCODE = 'BR1' AND
                                    ' SUBELEMENT_INDEX_CNT = 3".
                                    queryFilter1.WhereClause = hepcodeField.Name & " = '" & Replace(Convert.ToString(codeVal), "'", "''") & "' AND " & _
                                                               sbElmContCntField.Name & " = " & seContent
                                    pFeatureCursor = pubHEPFeatureClass.Search(queryFilter1, False)

                                    pUpFeature = pFeatureCursor.NextFeature
                                    ' Each matching point gets the sub-element row's HYDROID in
                                    ' its SUBELEMENTID field, linking the points to the new row.
                                    While Not pUpFeature Is Nothing
                                        pUpFeature.Value(sbElmContIdField.index) = Optag
                                        pUpFeature.Store()

                                        pUpFeature = pFeatureCursor.NextFeature

                                    End While

                                    If Not pFeatureCursor Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                                        pFeatureCursor = Nothing
                                    End If

                                End If

                                Call gpUtil.CleanupEditSession(False)
                                ' finishing here
                            End If
                        End If
                    End If
                End If
                ' After a finish, the form reference is dropped, the pending list cleared and the
                ' finish flag reset, so the next click starts a new bridge.
                m_subElemEditAttributesForm = Nothing
                m_bridgeComplete = True
                m_deleteStringHEPPoint = ""
                ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False
            End If


        Catch ex As Exception
            ' CleanupEditSession(True) ends any open edit session on error so partial edits are
            ' not saved; the caller receives 20003 and the exception text.
            Call gpUtil.CleanupEditSession(True) 'abort
            msgReturn = ex.ToString
            CreateSubElementWk = 20003
            Exit Function
        Finally
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' The view is refreshed on every exit, so added or deleted points appear at once.
            m_activeview.Refresh()
        End Try
    End Function

End Class

' Adds an ArcMap command that connects bridge-type HydroJunctions into the drainage network. For
' each qualifying junction it records the junction in the DrainConn table and draws structure-link
' edges from the junction through each of the two drainage areas that DrainConn lists for the
' boundary under it. OnCreate keeps the application hook and builds the configuration helper.
' OnClick captures the focus map and calls ConnectHydroJunctionsWp, which describes the required
' layers and fields, has the ApFramework9 program manager resolve them against the map, and hands
' the resolved set to ConnectHydroJunctionsWk. The worker edits inside one session on the junction
' workspace, saving after every 5000 new DrainConn rows, and sets CONNECTDONE to 1 on handled
' junctions so later runs skip them.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.Editor

''' <summary>
''' ComClass exposes the command to COM under the three GUIDs below; BaseCommand supplies the
''' caption, category, tooltip and help fields that the constructor fills.
''' </summary>
<ComClass(ConnectHydroJunctions.ClassId, ConnectHydroJunctions.InterfaceId, ConnectHydroJunctions.EventsId)> _
Public Class ConnectHydroJunctions
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These fixed identifiers are what COM registration records; changing any of them makes
    ''' registration treat the command as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "BB4812CB-329E-465E-9B27-B5A309F9F810"
    Public Const InterfaceId As String = "0CC79CE2-77E6-41C4-97E0-5902400DD756"
    Public Const EventsId As String = "0399BA36-FE8F-4558-AAB7-CFF57D95D271"
#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application; otherwise it stays
    ''' Nothing and OnClick fails inside its Try and reports an activation failure.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>
    ''' Refreshed on every click from the document's focus map; the same map object is also stored
    ''' as its IActiveView.
    ''' </summary>
    Private m_map As IMap
    Private m_activeView As IActiveView
    ''' <summary>
    ''' Created fresh in OnClick; the worker uses it to change the cursor while it runs.
    ''' </summary>
    Private m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Built in OnCreate; supplies the selection lookup and spatial query helpers the worker
    ''' depends on.
    ''' </summary>
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    ''' <summary>
    ''' Created with the instance; used to prepare the junction dataset and to snap points to raster
    ''' cell centres.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    ''' <summary>
    ''' Starts as the caption and is turned into a path inside the help file by OnCreate;
    ''' ConnectHydroJunctionsWp then passes it in the catalog to GetApLayersByCollection.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' Only sets the BaseCommand display and help fields; the application hook is not available
    ''' until OnCreate.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Connect HydroJunctions"
            m_category = "LANVANEX"
            m_message = "Connect HydroJunctions"
            m_toolTip = "Connect HydroJunctions"
            m_name = "SnapHydroJunctions"
            m_helpTopic = m_caption
            m_helpID = 202
        Catch ex As Exception
            MsgBox("ConnectHydroJunctions construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Called during COM registration to add the class to the ArcMap commands component category so
    ''' ArcMap lists it under its category; Unreg removes that entry again.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub


    ''' <summary>
    ''' ArcMap calls this once with its application object when the command is created; any other
    ''' hook type leaves the fields unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                ' Builds the topic path from the trimmed caption with spaces turned into
                ' underscores, e.g. "Connect HydroJunctions" becomes
                ' "::/ARCHYDRO_rtf/Connect_HydroJunctions". This relies on m_helpTopic still
                ' holding the caption set in the constructor.
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("ConnectHydroJunctions creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Each click re-reads the document and its focus map, so the command works against whichever
    ''' data frame is active at that time rather than the one present at creation.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursorClass
            ' Zero means not silent, so the result message is shown to the user.
            ConnectHydroJunctionsWp(0)
        Catch ex As Exception
            ApConfigG.ShowMsg("ConnectHydroJunctions activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Always enabled; a missing framework or missing layers are reported only once the command
    ''' runs.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Declares the layers and fields the operation needs, lets the ApFramework9 program manager
    ''' match them to the current map, and runs the worker on the result. A nonzero silent
    ''' suppresses only the final result message; error messages still appear.
    ''' </summary>
    Private Sub ConnectHydroJunctionsWp(ByVal silent As Int32)
        Try
            Dim errProcess As ApFramework9.ApError
            Dim strProcess As String
            ' apProgMgr being Nothing means the framework has not been loaded, so none of the
            ' layer resolution below could run.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            ' Each Create and Add pair registers one required input under its tag name; the worker
            ' later looks layers and fields up by exactly these tag names, so renaming a tag here
            ' means renaming it there too.
            Dim apLayers As New ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField

            ' The flow direction raster supplies both the cell size and the grid along which
            ' structure links are traced.
            apLayer = apLayers.Create("FlowDirGrid", True, ApFramework9.ApLayerType.apRasterLayer, , Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.tagname)

            apLayer = apLayers.Create("DrainageArea", True, ApFramework9.ApLayerType.apFeatureLayer, , Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.tagname)
            apFields = apLayer.Fields
            ' Fields that the worker only reads are created with apfmeIgnore; most fields it
            ' writes, including CONNECTDONE and every HydroEdge and DrainConn field it fills, use
            ' apMustExist.
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("JUNCTIONID", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)

            apLayer = apLayers.Create("DrainageBoundary", True, ApFramework9.ApLayerType.apFeatureLayer, , Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.tagname)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)

            apLayer = apLayers.Create("HydroJunction", True, ApFramework9.ApLayerType.apFeatureLayer, , Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("HYDRAULIC_TYPE_DESC", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apLayers.Add(apLayer, apLayer.tagname)
            apField = apFields.Create("JUNCTION_PLACEMENT_DESC", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            ' CONNECTDONE is the worker's progress flag: null or 0 means the junction is still to
            ' be connected, and it is set to 1 once the junction's DrainConn record has been
            ' found.
            apField = apFields.Create("CONNECTDONE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apLayers.Add(apLayer, apLayer.tagname)
            apLayer = apLayers.Create("HydroEdge", True, ApFramework9.ApLayerType.apFeatureLayer, , Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("FLOWDIR", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeSmallInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("EDGETYPE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeSmallInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("FTYPE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("ENABLED", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("ISPREFERRED", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeSmallInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)

            apLayers.Add(apLayer, apLayer.tagname)
            apLayer = apLayers.Create("BoundaryDrainageLine", True, ApFramework9.ApLayerType.apFeatureLayer, , Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            apFields = apLayer.Fields
            apField = apFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("LINKID", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("FTYPE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)

            apLayers.Add(apLayer, apLayer.tagname)
            ' DrainConn is a table layer; FEATUREID holds the key being connected, FEATUREID1 and
            ' FEATUREID2 hold drainage-area HYDROIDs, and CONNECTTYPE holds the kind of link.
            apLayer = apLayers.Create("DrainConn", True, ApFramework9.ApLayerType.apTableLayer, , Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            apFields = apLayer.Fields
            apField = apFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("FEATUREID1", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("FEATUREID2", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apField = apFields.Create("CONNECTTYPE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.tagname)
            apLayers.Add(apLayer, apLayer.tagname)

            ' Each catalog value is keyed by a resource string from the program manager: the
            ' title, the full help file path, the help topic, a verify flag of 1, the focus map
            ' name and the configuration node name. m_map must already have been set by OnClick.
            Dim apCatalog As New ApFramework9.dCollection
            apCatalog.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            apCatalog.Add(ApConfigG.GetAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            apCatalog.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            apCatalog.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            apCatalog.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            apCatalog.Add(ApConfig.configNodeName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))
            ' The result collection carries the resolved layers under key "0" and, when resolution
            ' fails, an ApError under key "1".
            Dim apResult As ApFramework9.dCollection = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, apCatalog)
            Dim _apLayers As ApFramework9.ApLayers = apResult.GetValue(CStr(0))
            ' No layers and no error falls through to the end without any message.
            If _apLayers Is Nothing Then
                errProcess = apResult.GetValue(CStr(1))
                If errProcess IsNot Nothing Then

                    strProcess = "Problem with input themes.  Operation cancelled!"
                    ' Any error other than a user cancel is shown with the framework's error text
                    ' placed before the cancel notice.
                    If errProcess.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        strProcess = errProcess.toString & " " & strProcess
                        ApConfigG.ShowMessage(strProcess, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, 0, False, -1)
                        Exit Sub
                    Else
                        ' A user cancel skips straight to the end with no message.
                        GoTo out
                    End If
                End If
            Else
                ' An empty but non-null layer set also stops the command before any editing
                ' starts.
                If _apLayers.Count = 0 Then
                    strProcess = "Problem with input layers,Operation cancelled!"
                    ApConfigG.ShowMessage(strProcess, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, 0, False, -1)
                    Exit Sub
                End If
                ' The worker returns either an error text or a count summary; an empty string, as
                ' when the user declines to process all junctions, shows nothing.
                strProcess = ConnectHydroJunctionsWk(_apLayers, m_caption)
                If (silent = 0) AndAlso Not (strProcess = "") Then MsgBox(strProcess, MsgBoxStyle.Information, m_caption)
            End If
out:

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ConnectHydroJunctions")
        End Try
    End Sub
    ''' <summary>
    ''' Does the editing for every qualifying junction and returns a message for the caller; any
    ''' exception inside the Try is returned as its ToString text instead of propagating. apLayers
    ''' must hold every tag name declared in ConnectHydroJunctionsWp, or a null reference ends the
    ''' run.
    ''' </summary>
    Public Function ConnectHydroJunctionsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        Dim functionReturnValue As String
        Dim apLayer, drainAreaApLayer, junctionApLayer, hydroEdgeApLayer, boundaryApLayer, drainLineApLayer, drainConnApLayer As ApFramework9.ApLayer
        Dim drainAreaLayer As IFeatureLayer
        Dim drainAreaFeatureClass As IFeatureClass
        Dim boundaryFeatureClass As IFeatureClass
        Dim boundaryLayer As IFeatureLayer
        Dim drainLineFeatureClass As IFeatureClass
        Dim drainLineLayer As IFeatureLayer
        Dim junctionLayer As IFeatureLayer
        Dim junctionFeatureCursor As IFeatureCursor
        Dim junctionFC As IFeatureClass
        Dim configXmlnode As MSXML2.IXMLDOMNode
        Dim xmlNode As MSXML2.IXMLDOMNode
        Dim crs As ICursor
        Dim featureCursor As IFeatureCursor
        Dim apFC As IFeatureCursor
        Dim dissolveFC As IFeatureCursor
        Dim parentJunctionCursor As IFeatureCursor
        ' Tracks whether this call opened the edit session, so Finally only discards edits this
        ' call owns.
        Dim startedEditing As Boolean = False
        Try
            Dim apDataset As IDataset
            Dim workspace As IWorkspace
            Dim parentJunctionApField, boundaryApField As ApFramework9.ApField
            Dim junctionConnectDoneApField As ApFramework9.ApField
            Dim hydroEdgeFlowDirectionApField, hydroEdgeFTypeApField, hydroEdgeTypeApField As ApFramework9.ApField
            Dim hydroEdgeEnabledApField, hydroEdgeDrainIDApField, hydroEdgeIsPreferredApField As ApFramework9.ApField
            Dim boundaryHydroIDApField, drainAreaHydroIDApField, junctionHydroIDApField As ApFramework9.ApField
            Dim junctionTypeApField, junctionPlacementApField, drainAreaDrainIDApField, drainLineLinkID As ApFramework9.ApField
            Dim drainConn_DrainIDToApField, drainConn_DrainIDFromApField, drainConn_JunctionIDApField As ApFramework9.ApField
            Dim connectTypeApField As ApFramework9.ApField
            Dim boundaryFeature As IFeature
            Dim drainLineFeature As IFeature
            Dim edgeFeature As IRow
            Dim hydroEdgeFeature As IFeature
            Dim nextJunctionFeature As IFeature
            Dim parentJunctionFeature As IFeature
            Dim hydroEdgeDissolveLayer As IFeatureLayer
            Dim hydroEdgeDissolveFClass As IFeatureClass
            Dim drainConnTable As ITable
            Dim nextDissolvejunctionFeature As IFeature
            Dim nextdrainAreaFeature As IFeature
            Dim crsks As ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim selectionCount, spatialCount As Long
            Dim cnt As Long, editCounter As Long
            Dim myQueryFilter As IQueryFilter
            Dim noDissolve As Boolean
            Dim connectPending As Boolean
            Dim index As Integer
            Dim cellSize, cellSizeSQ As Double
            Dim whereClause As String
            Dim distanceOp As IDistanceOp
            Dim apRasterHelper As Global.ESRI.APWR.ApHydro.RasterHelper
            Dim snappedPoint As IPoint
            Dim snapToPolygonBuffer As ITopologicalOperator3
            Dim bufferGeometry As IGeometry
            Dim pCurve, upStreamCurve, downStreamCurve As ICurve
            Dim ptCol As IPointCollection
            Dim flowDirectionGrid As IGeoDataset
            Dim flowDirectionLayer As IRasterLayer
            Dim rasterEnv As IRasterAnalysisEnvironment
            Dim testPolygon As IArea
            Dim geomColl As IGeometryCollection
            Dim strTag, strProcess As String
            Dim drainID, linkID, parentJunctionID As Object
            Dim rstP, rst1, rst2, junctionTypeValue As Object
            ' Maps each configured junction type name to its connection method; only types whose
            ' method is BridgeType, compared case-insensitively, are processed below.
            Dim colJunctionType As Collections.Hashtable = New Collections.Hashtable()

            ' Read from the JunctionTypes parameters of the ConnectJunctions function in the
            ' configuration XML; without that node nothing is edited.
            configXmlnode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "ConnectJunctions", "JunctionTypes", "")
            If configXmlnode Is Nothing Then
                strProcess = "Could not find the ApFunction(ConnectJunctions)>JunctionTypes" & ControlChars.CrLf & "node in the XML, Operation cancelled!"
                GoTo out
            End If
            ' Every child node must carry Name and ConnectionMethod attributes. A missing
            ' attribute raises a null reference and a repeated Name makes Hashtable.Add throw;
            ' either ends the run with the exception text before editing starts.
            For index = 0 To configXmlnode.childNodes.length - 1
                xmlNode = configXmlnode.childNodes.item(index)
                colJunctionType.Add(xmlNode.attributes.getNamedItem("Name").text, xmlNode.attributes.getNamedItem("ConnectionMethod").text)
            Next

            apLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            flowDirectionLayer = apLayer.pLayer
            flowDirectionGrid = flowDirectionLayer.Raster
            drainAreaApLayer = apLayers.GetApLayerByTagName("DrainageArea")
            drainAreaLayer = drainAreaApLayer.pLayer
            drainAreaFeatureClass = drainAreaLayer.FeatureClass
            ' Refreshes the stored field indexes from the actual class so the index values used
            ' below point at the right columns; the same call follows each layer lookup.
            drainAreaApLayer.Fields.UpdateFieldsIndex2(drainAreaFeatureClass)
            boundaryApLayer = apLayers.GetApLayerByTagName("DrainageBoundary")
            boundaryLayer = boundaryApLayer.pLayer
            boundaryFeatureClass = boundaryLayer.FeatureClass
            boundaryApLayer.Fields.UpdateFieldsIndex2(boundaryFeatureClass)
            drainLineApLayer = apLayers.GetApLayerByTagName("BoundaryDrainageLine")
            drainLineLayer = drainLineApLayer.pLayer
            drainLineFeatureClass = drainLineLayer.FeatureClass
            drainLineApLayer.Fields.UpdateFieldsIndex2(drainLineFeatureClass)
            junctionApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            junctionLayer = junctionApLayer.pLayer
            junctionFC = junctionLayer.FeatureClass
            junctionApLayer.Fields.UpdateFieldsIndex2(junctionFC)
            hydroEdgeApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            hydroEdgeDissolveLayer = hydroEdgeApLayer.pLayer
            hydroEdgeDissolveFClass = hydroEdgeDissolveLayer.FeatureClass
            hydroEdgeApLayer.Fields.UpdateFieldsIndex2(hydroEdgeDissolveFClass)
            drainConnApLayer = apLayers.GetApLayerByTagName("DrainConn")
            drainConnTable = drainConnApLayer.pTable
            drainConnApLayer.Fields.UpdateFieldsIndex2(drainConnTable)
            ' Editing happens in the junction class's workspace, and the HydroEdge,
            ' BoundaryDrainageLine and DrainConn rows written below are created under this same
            ' session.
            apDataset = junctionFC
            workspace = apDataset.Workspace
            m_utilsGen.Try2RegisterAsVersioned(apDataset, True)
            ' Cursor and status bar show progress; the status bar text is replaced again for each
            ' junction handled.
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Connecting Hydro Junctions"
            ' Because the session opens before the selection is read, the Finally block has to
            ' close it on every exit, including the early cancels below.
            ApConfig.Editor.StartEditing(workspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            ' Returns an error text that is empty on success, and fills the cursor, the selection
            ' count, the selection set and the noDissolve flag; the prompt below treats noDissolve
            ' as meaning no features are selected.
            strProcess = m_apConfigLANVANEX.GetSelectionFeatureLayer(junctionLayer, junctionFeatureCursor, selectionCount, crsks, noDissolve)
            If strProcess <> "" Then
                strProcess = "Could not get the selection set for " & junctionApLayer.Name & ",Operation cancelled!"
                GoTo out
            End If
            If noDissolve = True Then
                Dim result As Long = MsgBox("There are no selected features in the layer " & junctionApLayer.Name & "." & ControlChars.CrLf & "Do you want to process all the features?", MsgBoxStyle.YesNo, m_caption)
                ' Declining returns an empty message, so the caller shows nothing; the open
                ' session is discarded in Finally.
                If result = MsgBoxResult.No Then
                    strProcess = ""
                    GoTo out
                End If
            End If

            ' All field handles are resolved once before the loop, and every index used later
            ' relies on the UpdateFieldsIndex2 calls above.
            junctionTypeApField = junctionApLayer.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            junctionPlacementApField = junctionApLayer.Fields.GetApFieldByTagName("JUNCTION_PLACEMENT_DESC")
            junctionHydroIDApField = junctionApLayer.Fields.GetApFieldByTagName("HYDROID")
            junctionConnectDoneApField = junctionApLayer.Fields.GetApFieldByTagName("CONNECTDONE")
            hydroEdgeFlowDirectionApField = hydroEdgeApLayer.Fields.GetApFieldByTagName("FLOWDIR")
            hydroEdgeFTypeApField = hydroEdgeApLayer.Fields.GetApFieldByTagName("FTYPE")
            hydroEdgeTypeApField = hydroEdgeApLayer.Fields.GetApFieldByTagName("EDGETYPE")
            hydroEdgeEnabledApField = hydroEdgeApLayer.Fields.GetApFieldByTagName("ENABLED")
            hydroEdgeDrainIDApField = hydroEdgeApLayer.Fields.GetApFieldByTagName("DRAINID")
            hydroEdgeIsPreferredApField = hydroEdgeApLayer.Fields.GetApFieldByTagName("ISPREFERRED")
            boundaryHydroIDApField = boundaryApLayer.Fields.GetApFieldByTagName("HYDROID")
            drainAreaHydroIDApField = drainAreaApLayer.Fields.GetApFieldByTagName("HYDROID")
            ' JUNCTIONID on a drainage area names, by HYDROID, the junction at which a new link
            ' should end.
            parentJunctionApField = drainAreaApLayer.Fields.GetApFieldByTagName("JUNCTIONID")
            boundaryApField = drainLineApLayer.Fields.GetApFieldByTagName("FTYPE")
            ' drainAreaDrainIDApField and boundaryApField both come from the BoundaryDrainageLine
            ' layer, not from the drainage area or boundary layers.
            drainAreaDrainIDApField = drainLineApLayer.Fields.GetApFieldByTagName("DRAINID")
            drainLineLinkID = drainLineApLayer.Fields.GetApFieldByTagName("LINKID")
            ' FEATUREID is the key looked up; FEATUREID1 gives the drainage area for the first
            ' structure link and FEATUREID2 the one for the second.
            drainConn_JunctionIDApField = drainConnApLayer.Fields.GetApFieldByTagName("FEATUREID")
            drainConn_DrainIDFromApField = drainConnApLayer.Fields.GetApFieldByTagName("FEATUREID1")
            drainConn_DrainIDToApField = drainConnApLayer.Fields.GetApFieldByTagName("FEATUREID2")
            connectTypeApField = drainConnApLayer.Fields.GetApFieldByTagName("CONNECTTYPE")
            ' Re-running the selection set with a placement filter replaces the cursor from
            ' GetSelectionFeatureLayer, so only junctions whose JUNCTION_PLACEMENT_DESC is 'MAN'
            ' are visited.
            myQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
            myQueryFilter.WhereClause = junctionPlacementApField.Name & " = 'MAN'"
            crsks.Search(myQueryFilter, False, junctionFeatureCursor)
            nextJunctionFeature = junctionFeatureCursor.NextFeature
            apRasterHelper = New RasterHelper()
            ' The raster analysis environment returned here is narrowed to each drainage area's
            ' extent before every traced path.
            rasterEnv = RasterHelper.SetNewDefaultEnvironment(flowDirectionGrid, whereClause)
            cellSize = RasterHelper.GetMeanCellSize(flowDirectionGrid, whereClause)
            ' cellSizeSQ is the area of one grid cell; e.g. a 10-unit cell gives 100, and a
            ' drainage area whose rounded area equals this is treated as a single cell.
            cellSizeSQ = (cellSize) ^ 2

            ' Each pass handles one junction; the edit counter grows only when a new DrainConn row
            ' is created.
            Do Until nextJunctionFeature Is Nothing
                linkID = nextJunctionFeature.Value(junctionHydroIDApField.index)

                ' A null or zero CONNECTDONE means the junction still needs connecting; any other
                ' value, such as the 1 written below, skips it, so a rerun passes over junctions
                ' already saved.
                rstP = nextJunctionFeature.Value(junctionConnectDoneApField.index)
                If IsDBNull(rstP) Then
                    connectPending = True
                ElseIf rstP = 0 Then
                    connectPending = True
                Else
                    connectPending = False
                End If
                ' Junctions without a HYDROID are skipped because that value becomes the link key
                ' in the new records.
                If IsDBNull(linkID) = False And connectPending = True Then
                    m_app.StatusBar.Message(0) = "Connecting HydroJunction with OBJECTID = " & CStr(nextJunctionFeature.OID)
                    junctionTypeValue = nextJunctionFeature.Value(junctionTypeApField.index)
                    If Not IsDBNull(junctionTypeValue) Then
                        ' A type value missing from the configuration, or mapped to any method
                        ' other than BridgeType, leaves the junction untouched and its CONNECTDONE
                        ' unchanged.
                        If colJunctionType.Contains(CStr(junctionTypeValue)) = True Then
                            strTag = colJunctionType(CStr(junctionTypeValue))
                            If (String.Compare(strTag, "BridgeType", True) = 0) Then
                                ' Only the first intersecting drainage boundary is used; if the
                                ' junction touches several, the query decides which one comes
                                ' first.
                                apFC = m_apConfigLANVANEX.SpatialQuery(boundaryFeatureClass, nextJunctionFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, spatialCount)
                                boundaryFeature = apFC.NextFeature
                                If Not boundaryFeature Is Nothing Then
                                    ' The boundary's HYDROID is the DrainConn key whose row names
                                    ' the two drainage areas recorded for it.
                                    drainID = boundaryFeature.Value(boundaryHydroIDApField.index)
                                    If (IsDBNull(drainID) = False) Then
                                        myQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                                        myQueryFilter.WhereClause = drainConn_JunctionIDApField.Name & " = " & drainID
                                        ' Releasing the previous DrainConn cursor before each new
                                        ' search keeps at most one such cursor open at a time.
                                        If Not crs Is Nothing Then
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(crs)
                                            crs = Nothing
                                        End If
                                        crs = drainConnTable.Search(myQueryFilter, False)
                                        ' Only the first DrainConn row for the boundary is used.
                                        edgeFeature = crs.NextRow
                                        If Not edgeFeature Is Nothing Then
                                            rst1 = edgeFeature.Value(drainConn_DrainIDFromApField.index)
                                            rst2 = edgeFeature.Value(drainConn_DrainIDToApField.index)
                                            If (IsDBNull(rst1) = False And IsDBNull(rst2) = False) Then
                                                ' The junction gets its own DrainConn row that
                                                ' copies the boundary's two drainage areas; e.g.
                                                ' boundary 57 with areas 12 and 13 and junction
                                                ' HYDROID 900 adds the row 900, 12, 13, "Junction".
                                                edgeFeature = drainConnTable.CreateRow
                                                edgeFeature.Value(drainConn_JunctionIDApField.index) = linkID
                                                edgeFeature.Value(drainConn_DrainIDFromApField.index) = rst1
                                                edgeFeature.Value(drainConn_DrainIDToApField.index) = rst2
                                                edgeFeature.Value(connectTypeApField.index) = "Junction"
                                                edgeFeature.Store()
                                                ' cnt feeds the final summary and editCounter drives
                                                ' the periodic save.
                                                cnt = cnt + 1
                                                editCounter = editCounter + 1
                                            End If
                                            If Not crs Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(crs)
                                                crs = Nothing
                                            End If
                                            ' The structure links need both drainage areas, so
                                            ' they are drawn only when both IDs are present.
                                            If (IsDBNull(rst1) = False And IsDBNull(rst2) = False) Then
                                            myQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                                            ' FEATUREID1 is matched against the drainage areas'
                                            ' HYDROID, and the first match is the area the first
                                            ' link runs through.
                                            myQueryFilter.WhereClause = drainAreaHydroIDApField.Name & " = " & rst1
                                            dissolveFC = drainAreaFeatureClass.Search(myQueryFilter, False)
                                            nextDissolvejunctionFeature = dissolveFC.NextFeature
                                            If Not nextDissolvejunctionFeature Is Nothing Then
                                                testPolygon = nextDissolvejunctionFeature.ShapeCopy
                                                ' An area whose rounded size differs from one cell
                                                ' gets a traced path, and one that rounds to exactly
                                                ' one cell gets a straight line to its centroid.
                                                ' E.g. with 10-unit cells an area of 100.4 rounds to
                                                ' 100 and takes the straight-line branch, while 200
                                                ' is traced.
                                                If Math.Round(testPolygon.Area, 0) <> Math.Round(cellSizeSQ, 0) Then
                                                    rasterEnv.Reset()
                                                    ' Limits raster processing to this drainage area's
                                                    ' envelope and makes that the default for the raster
                                                    ' operator created next.
                                                    rasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, nextDissolvejunctionFeature.Extent.Envelope)
                                                    rasterEnv.SetAsNewDefaultEnvironment()
                                                    snappedPoint = New Point
                                                    snapToPolygonBuffer = nextDissolvejunctionFeature.ShapeCopy
                                                    ' Shrinking the polygon inward by a tenth of a cell
                                                    ' makes the point found next lie inside the area
                                                    ' instead of on its boundary.
                                                    bufferGeometry = snapToPolygonBuffer.Buffer(-cellSize / 10)
                                                    pCurve = bufferGeometry
                                                    ' Finds the point on the shrunken outline nearest
                                                    ' the junction; the polygon is used through its
                                                    ' ICurve interface.
                                                    pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, nextJunctionFeature.ShapeCopy, False, snappedPoint, 0, 0, False)
                                                    ' Moving the point to its cell centre places it on a
                                                    ' single flow direction cell before tracing.
                                                    snappedPoint = m_utilsGen.SnapToCellCenter(snappedPoint, flowDirectionGrid)
                                                    ptCol = New Multipoint
                                                    ptCol.AddPoint(snappedPoint)
                                                    distanceOp = New RasterDistanceOp
                                                    ' The flow direction grid is passed as both the
                                                    ' cost-distance and the backlink raster, so the path
                                                    ' follows the flow directions from the snapped cell;
                                                    ' only the first returned polyline is kept.
                                                    geomColl = distanceOp.CostPathAsPolyline(ptCol, flowDirectionGrid, flowDirectionGrid)
                                                    upStreamCurve = geomColl.Geometry(0)
                                                Else
                                                    ' One-cell areas skip the raster work and get a
                                                    ' straight two-point line from the junction to the
                                                    ' area's centroid.
                                                    ptCol = New Polyline
                                                    ptCol.AddPoint(nextJunctionFeature.ShapeCopy)
                                                    ptCol.AddPoint(testPolygon.Centroid)
                                                    upStreamCurve = ptCol
                                                End If
                                                ' Forces the link to start exactly at the junction,
                                                ' whichever branch built it.
                                                upStreamCurve.FromPoint = nextJunctionFeature.ShapeCopy
                                                ' If the area names a parent junction and that
                                                ' junction exists, the link is made to end at it;
                                                ' otherwise the link keeps its computed end.
                                                parentJunctionID = nextDissolvejunctionFeature.Value(parentJunctionApField.index)
                                                If Not IsDBNull(parentJunctionID) Then
                                                    myQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                                                    myQueryFilter.WhereClause = junctionHydroIDApField.Name & " = " & parentJunctionID
                                                    parentJunctionCursor = junctionFC.Search(myQueryFilter, False)
                                                    parentJunctionFeature = parentJunctionCursor.NextFeature
                                                    If Not parentJunctionFeature Is Nothing Then
                                                        upStreamCurve.ToPoint = parentJunctionFeature.ShapeCopy
                                                    End If
                                                    If Not parentJunctionCursor Is Nothing Then
                                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(parentJunctionCursor)
                                                        parentJunctionCursor = Nothing
                                                    End If
                                                End If
                                                ' Each link is written twice: as a HydroEdge with
                                                ' FLOWDIR 0, EDGETYPE 1, ENABLED 0, ISPREFERRED 1
                                                ' and FTYPE "Structure Link", and as a
                                                ' BoundaryDrainageLine with the junction's HYDROID
                                                ' as LINKID; both carry the drainage area ID as
                                                ' DRAINID.
                                                hydroEdgeFeature = hydroEdgeDissolveFClass.CreateFeature
                                                hydroEdgeFeature.Shape = upStreamCurve
                                                hydroEdgeFeature.Value(hydroEdgeFlowDirectionApField.index) = 0
                                                hydroEdgeFeature.Value(hydroEdgeFTypeApField.index) = "Structure Link"
                                                hydroEdgeFeature.Value(hydroEdgeTypeApField.index) = 1
                                                hydroEdgeFeature.Value(hydroEdgeEnabledApField.index) = 0
                                                hydroEdgeFeature.Value(hydroEdgeDrainIDApField.index) = rst1
                                                hydroEdgeFeature.Value(hydroEdgeIsPreferredApField.index) = 1
                                                hydroEdgeFeature.Store()
                                                drainLineFeature = drainLineFeatureClass.CreateFeature
                                                drainLineFeature.Shape = upStreamCurve
                                                drainLineFeature.Value(boundaryApField.index) = "Structure Link"
                                                drainLineFeature.Value(drainLineLinkID.index) = linkID
                                                drainLineFeature.Value(drainAreaDrainIDApField.index) = rst1
                                                drainLineFeature.Store()
                                            End If
                                            If Not dissolveFC Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(dissolveFC)
                                                dissolveFC = Nothing
                                            End If

                                            ' The same steps repeat for FEATUREID2 to build the
                                            ' second link; the two blocks differ only in which
                                            ' drainage area and ID they use, so a change to one
                                            ' needs the matching change in the other.
                                            myQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                                            myQueryFilter.WhereClause = drainAreaHydroIDApField.Name & " = " & rst2
                                            dissolveFC = drainAreaFeatureClass.Search(myQueryFilter, False)
                                            nextdrainAreaFeature = dissolveFC.NextFeature
                                            If Not nextdrainAreaFeature Is Nothing Then
                                                testPolygon = nextdrainAreaFeature.ShapeCopy
                                                If Math.Round(testPolygon.Area, 0) <> Math.Round(cellSizeSQ, 0) Then
                                                    rasterEnv.Reset()
                                                    rasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, nextdrainAreaFeature.Extent.Envelope)
                                                    rasterEnv.SetAsNewDefaultEnvironment()
                                                    snappedPoint = New Point
                                                    snapToPolygonBuffer = nextdrainAreaFeature.ShapeCopy
                                                    bufferGeometry = snapToPolygonBuffer.Buffer(-cellSize / 10)
                                                    pCurve = bufferGeometry
                                                    pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, nextJunctionFeature.ShapeCopy, False, snappedPoint, 0, 0, False)
                                                    snappedPoint = m_utilsGen.SnapToCellCenter(snappedPoint, flowDirectionGrid)
                                                    ptCol = New Multipoint
                                                    ptCol.AddPoint(snappedPoint)
                                                    distanceOp = New RasterDistanceOp
                                                    geomColl = distanceOp.CostPathAsPolyline(ptCol, flowDirectionGrid, flowDirectionGrid)
                                                    downStreamCurve = geomColl.Geometry(0)
                                                Else
                                                    ptCol = New Polyline
                                                    ptCol.AddPoint(nextJunctionFeature.ShapeCopy)
                                                    ptCol.AddPoint(testPolygon.Centroid)
                                                    downStreamCurve = ptCol
                                                End If
                                                downStreamCurve.FromPoint = nextJunctionFeature.ShapeCopy
                                                parentJunctionID = nextdrainAreaFeature.Value(parentJunctionApField.index)
                                                If Not IsDBNull(parentJunctionID) Then
                                                    myQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                                                    myQueryFilter.WhereClause = junctionHydroIDApField.Name & " = " & parentJunctionID
                                                    parentJunctionCursor = junctionFC.Search(myQueryFilter, False)
                                                    parentJunctionFeature = parentJunctionCursor.NextFeature
                                                    If Not parentJunctionFeature Is Nothing Then
                                                        downStreamCurve.ToPoint = parentJunctionFeature.ShapeCopy
                                                    End If
                                                    If Not parentJunctionCursor Is Nothing Then
                                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(parentJunctionCursor)
                                                        parentJunctionCursor = Nothing
                                                    End If
                                                End If
                                                hydroEdgeFeature = hydroEdgeDissolveFClass.CreateFeature
                                                hydroEdgeFeature.Shape = downStreamCurve
                                                hydroEdgeFeature.Value(hydroEdgeFlowDirectionApField.index) = 0
                                                hydroEdgeFeature.Value(hydroEdgeFTypeApField.index) = "Structure Link"
                                                hydroEdgeFeature.Value(hydroEdgeTypeApField.index) = 1
                                                hydroEdgeFeature.Value(hydroEdgeEnabledApField.index) = 0
                                                hydroEdgeFeature.Value(hydroEdgeDrainIDApField.index) = rst2
                                                hydroEdgeFeature.Value(hydroEdgeIsPreferredApField.index) = 1
                                                hydroEdgeFeature.Store()
                                                drainLineFeature = drainLineFeatureClass.CreateFeature
                                                drainLineFeature.Shape = downStreamCurve
                                                drainLineFeature.Value(boundaryApField.index) = "Structure Link"
                                                drainLineFeature.Value(drainLineLinkID.index) = linkID
                                                drainLineFeature.Value(drainAreaDrainIDApField.index) = rst2
                                                drainLineFeature.Store()
                                            End If
                                            If Not dissolveFC Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(dissolveFC)
                                                dissolveFC = Nothing
                                            End If
                                            End If
                                            ' Set whenever a DrainConn row exists for the
                                            ' boundary, even if a drainage-area ID was null or an
                                            ' area was not found and no links were drawn, so such
                                            ' a junction is not retried.
                                            nextJunctionFeature.Value(junctionConnectDoneApField.index) = 1
                                            nextJunctionFeature.Store()
                                        End If
                                    End If
                                End If
                                ' The boundary query cursor is released for each junction, whether
                                ' or not a boundary was found.
                                If Not apFC Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(apFC)
                                    apFC = Nothing
                                End If
                            End If
                        End If
                    End If
                End If
                ' After 5000 new DrainConn rows the session is saved and reopened, so a later
                ' failure discards only the edits made since that save. The equality test works
                ' because the counter grows by at most one per junction and is checked after each
                ' one.
                If editCounter = 5000 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(workspace)
                    ApConfig.Editor.StartOperation()
                    editCounter = 0
                End If
                nextJunctionFeature = junctionFeatureCursor.NextFeature
            Loop
            If Not junctionFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(junctionFeatureCursor)
                junctionFeatureCursor = Nothing
            End If
            If Not featureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            ' Normal completion saves all remaining edits and closes the session, so the check in
            ' Finally then discards nothing.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            ApConfig.pDoc.ActiveView.Refresh()
            ' cnt counts new DrainConn rows, and each connected junction adds at most one.
            strProcess = cnt & " Bridge type HydroJunction(s) (Bridge, Culvert, Dam, Levee, Boundary Control Structure)" & ControlChars.CrLf & "connected to the deranged network!"

' Early exits reach here with strProcess holding the cancel text, or an empty string when the user
' declined.
out:
            functionReturnValue = strProcess
        Catch ex As Exception

            ' The full exception text, including the stack trace, becomes the returned message.
            functionReturnValue = ex.ToString
        Finally
            ' Cursors are released here too, so exits through GoTo or an exception do not leave
            ' COM cursors open.
            If Not crs Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(crs)
                crs = Nothing
            End If
            If Not junctionFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(junctionFeatureCursor)
                junctionFeatureCursor = Nothing
            End If
            If Not parentJunctionCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(parentJunctionCursor)
                parentJunctionCursor = Nothing
            End If
            If Not dissolveFC Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(dissolveFC)
                dissolveFC = Nothing
            End If
            If Not featureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            If Not apFC Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(apFC)
                apFC = Nothing
            End If
            ' A session is still open here only after an early exit or an exception; its edits
            ' since the last save are discarded.
            If startedEditing AndAlso (ApConfig.Editor.EditState = esriEditState.esriStateEditing) Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' Forcing a collection and waiting for finalizers lets the runtime release the COM
            ' objects that were not released explicitly, such as the features and rows read in the
            ' loop.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
        Return functionReturnValue
    End Function
End Class

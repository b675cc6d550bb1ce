' Snaps HydroJunction points onto the nearest DrainageBoundary polyline when they lie within a
' distance the user enters. OnCreate keeps the ArcMap application and builds the help topic.
' OnClick then refreshes the map and cursor and calls SnapJunctionsWp, so OnCreate and OnClick
' must both run before the worker. SnapJunctionsWp asks ApFramework9 to resolve the two required
' layers and their fields, then passes them to SnapJunctionsWk. SnapJunctionsWk reads the junction
' types to snap from the XML configuration and builds a spatial index of the boundaries. It moves
' the matching junctions inside an editor session, which it saves after every 5000 snaps and once
' more at the end.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports System
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports System.IO
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Snap input HydroJunctions to the drainage boundaries
''' </summary>
<ComClass(SnapJunctions.ClassId, SnapJunctions.InterfaceId, SnapJunctions.EventsId)> _
Public Class SnapJunctions
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs fix the COM identity given to ComClass; changing any of them registers the
    ''' command as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "84E2FE43-4338-4E45-867B-48B3C7FFEAE4"
    Public Const InterfaceId As String = "1F4344C1-002B-4DE1-A5A1-10E1577F05DF"
    Public Const EventsId As String = "FAD370AF-311D-4148-B9AC-3AAA980B57A6"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    ''' <summary>
    ''' Used only to register the HydroJunction dataset as versioned before editing starts.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    ''' <summary>
    ''' Starts as the caption; OnCreate rewrites it into a topic path inside the help file.
    ''' </summary>
    Private m_helpTopic As String

#Region "Public Functions"
    ''' <summary>
    ''' Registering in the ArcMap commands category is what lets the command appear in ArcMap's
    ''' Customize dialog.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    Public Sub New()
        Try
            m_caption = "Snap HydroJunctions"
            m_category = "LANVANEX"
            m_message = "Snap HydroJunctions"
            m_toolTip = "Snap HydroJunctions"
            m_name = "SnapHydroJunctions"
            m_helpTopic = m_caption
            m_helpID = 195

        Catch ex As Exception
            MsgBox("SnapJunctions construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Only an ArcMap application hook is accepted; for any other hook m_app stays Nothing and the
    ''' later calls that use it fail.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook

                m_doc = m_app.Document

                m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                ' For example, "Snap HydroJunctions" becomes
                ' "::/ARCHYDRO_rtf/Snap_HydroJunctions", because spaces are replaced by
                ' underscores after trimming.
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If

        Catch ex As Exception
            ApConfigG.ShowMsg("SnapJunctions creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The document and focus map are read again on every click, so the command works on whatever
    ''' map is active at that moment; the map also serves as the active view.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            'Initializations
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New ESRI.ArcGIS.Framework.MouseCursor

            ' Passing 0 means not silent, so the result text is shown in a message box.
            SnapJunctionsWp(0)

        Catch ex As Exception
            ApConfigG.ShowMsg("SnapJunctions activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Any nonzero silent value suppresses the final message box, although error and cancel prompts
    ''' are still shown.
    ''' </summary>
    Private Sub SnapJunctionsWp(ByVal silent As Integer)
        Dim apError As ApFramework9.ApError
        Dim apField As ApFramework9.ApField
        Dim apFields As ApFramework9.ApFields
        Dim apLayer As ApFramework9.ApLayer
        Dim apLayers As ApFramework9.ApLayers
        Dim apLayersCol As ApFramework9.ApLayers
        Dim apLayersParamCol As ApFramework9.dCollection
        Dim apLayersResultCol As ApFramework9.dCollection
        Dim message As String
        Dim msgstr As String

        Try

            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'Initializations
            apLayersCol = New ApFramework9.ApLayers
            ' Declares what the tool needs: a polyline DrainageBoundary layer and a point
            ' HydroJunction layer. HYDRAULIC_TYPE_DESC must exist, while a missing
            ' INCLUDECONNECT_DESC is ignored rather than rejected.
            With apLayersCol
                apLayer = .Create("DrainageBoundary", True, , , , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, , )
                .Add(apLayer, apLayer.TagName)
                apLayer = .Create("HydroJunction", True, , , , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, , )
                apFields = apLayer.Fields
                apField = apFields.Create("HYDRAULIC_TYPE_DESC", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString)
                apFields.Add(apField, apField.TagName)
                apField = apFields.Create("INCLUDECONNECT_DESC", ApFramework9.ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, , , 0, , , 1)
                apFields.Add(apField, apField.TagName)
                .Add(apLayer, apLayer.TagName)
            End With

            ' Each parameter is keyed by a resource string from the program manager, so the keys
            ' come from that resource table.
            apLayersParamCol = New ApFramework9.dCollection
            With apLayersParamCol
                .Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
                .Add(ApConfigG.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
                .Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
                .Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
                .Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
                .Add(ApConfig.configNodeName(""), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))
            End With

            ' The result holds the resolved layers at index 0 and, when resolution fails, an
            ' ApError at index 1.
            apLayersResultCol = ApConfig.apProgMgr.GetApLayersByCollection(apLayersCol, apLayersParamCol)
            apLayers = apLayersResultCol.GetValue(0)

            If apLayers Is Nothing Then
                apError = apLayersResultCol.GetValue(1)
                If Not apError Is Nothing Then
                    message = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel ends the command quietly, without an error message.
                    If apError.Number = ApFramework9.ApErrorCode.ApCancel Then Exit Sub
                    message = apError.toString & " " & message
                    ApConfigG.ShowMessage(message, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, 0, False, -1)
                    Exit Sub
                End If
            Else
                ' An empty layer collection is treated as a failure even though no error object
                ' was returned.
                If apLayers.Count = 0 Then
                    message = "Problem with input layers,Operation cancelled!"
                    ApConfigG.ShowMessage(message, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, 0, False, -1)
                    Exit Sub
                End If

                msgstr = SnapJunctionsWk(apLayers, m_caption)
                If silent = 0 Then
                    If msgstr <> "" Then MsgBox(msgstr, MsgBoxStyle.Information, m_caption)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "SnapJunctions")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the text the caller displays: an empty string means a quiet cancel, a count line
    ''' means success, and any exception is returned as its full text.
    ''' </summary>
    Public Function SnapJunctionsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        'Declarations
        Dim apFieldHydraulicType As ApFramework9.ApField
        Dim apFieldIncludeConnect As ApFramework9.ApField

        Dim apLayerHj As ApFramework9.ApLayer
        Dim apLayerCb As ApFramework9.ApLayer

        Dim fCb As IFeatureClass

        Dim fHj As IFeatureClass
        Dim fCursorHj As IFeatureCursor

        Dim flCb As IFeatureLayer
        Dim flHj As IFeatureLayer

        Dim ds As IDataset
        Dim ws As IWorkspace

        'Query hydraulic type and include types
        Dim hydraulicTypeString As String
        Dim hydraulicTypeCodes() As String
        Dim hydraulicTypeList As ArrayList
        Dim startedEditing As Boolean = False

        Try

            ApConfigLANVANEX.FRM_SNAP = New frmSnap

            ApConfigLANVANEX.FRM_SNAP.ShowDialog()
            ' The dialog result is not inspected; only a cleared shared form reference is treated
            ' as a cancel.
            If ApConfigLANVANEX.FRM_SNAP Is Nothing Then
                SnapJunctionsWk = ""
                Exit Function
            End If

            'Assign the snap distance parameter
            Dim dSnapTolerance As Double
            ' CDbl throws on text that is not a number, and the Catch block turns that into the
            ' returned message. The tolerance is compared with distances measured in the boundary
            ' feature class's coordinate units.
            dSnapTolerance = CDbl(ApConfigLANVANEX.FRM_SNAP.txtSnap.Text)

            ' SnapType is a comma-separated list; "A,B" gives the entries "A" and "B". Entries are
            ' not trimmed, so "A, B" yields " B".
            hydraulicTypeString = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "SnapHydroJunctions", "SnapType", "")

            If hydraulicTypeString = "" Then
                SnapJunctionsWk = "Please check the junction Types for snapping in the XML configuration file."
                Exit Function
            End If

            hydraulicTypeCodes = hydraulicTypeString.Split(","c)

            Dim upperBound As Long
            upperBound = hydraulicTypeCodes.GetUpperBound(0)

            hydraulicTypeList = New ArrayList

            ' An ArrayList is used so that each junction's type can be tested with Contains.
            For intA As Integer = 0 To upperBound
                hydraulicTypeList.Add(hydraulicTypeCodes(intA))
            Next

            '*********************************************************************************************************************************
            'Initializations
            'DrainageBoundary
            apLayerCb = apLayers.GetApLayerByTagName("DrainageBoundary")
            flCb = apLayerCb.pLayer
            fCb = flCb.FeatureClass
            ' UpdateFieldsIndex2 refreshes the field indexes against the actual feature class, so
            ' the .index values used in the loop point at the right columns.
            apLayerCb.Fields.UpdateFieldsIndex2(fCb)

            'HydroJunctions
            apLayerHj = apLayers.GetApLayerByTagName("HydroJunction")
            flHj = apLayerHj.pLayer
            fHj = flHj.FeatureClass
            apLayerHj.Fields.UpdateFieldsIndex2(fHj)

            'Register as Version
            ds = fHj
            ws = ds.Workspace
            m_utilsGen.Try2RegisterAsVersioned(ds, True)

            'Start editing
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Snapping Hydro Junctions"

            ' startedEditing is set at once, so the Finally block only stops a session that this
            ' method opened.
            ApConfig.Editor.StartEditing(ws)
            startedEditing = True
            ApConfig.Editor.StartOperation()

            Dim selectionErrDescript As String
            Dim hjCount As Long
            Dim hjSelOn As Boolean
            Dim SelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = Nothing
            ' Returns error text, or an empty string when it succeeds, and fills the cursor,
            ' count, selection set and hjSelOn flag by reference.
            selectionErrDescript = m_apConfigLANVANEX.GetSelectionFeatureLayer(flHj, fCursorHj, hjCount, SelectionSet, hjSelOn)
            If selectionErrDescript <> "" Then
                SnapJunctionsWk = "Could not get the selection set for " & apLayerHj.Name & ",Operation cancelled!"
                ' Returning here happens after editing has started; the Finally block stops that
                ' session without saving.
                Exit Function
            End If

            If hjSelOn Then
                Dim mesgResponse As Long
                mesgResponse = MsgBox("There are no selected features in the layer " & apLayerHj.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                If mesgResponse = MsgBoxResult.Cancel Then
                    SnapJunctionsWk = ""
                    Exit Function
                End If
            End If

            'Loop through HydroJunctions
            apFieldHydraulicType = apLayerHj.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            apFieldIncludeConnect = apLayerHj.Fields.GetApFieldByTagName("INCLUDECONNECT_DESC")
            Dim hasIncludeConnect As Boolean
            ' The flag needs both the ApField and a real column in the class, because that field
            ' is allowed to be absent.
            hasIncludeConnect = Not apFieldIncludeConnect Is Nothing AndAlso fHj.FindField(apFieldIncludeConnect.Name) > -1

            'Query the features to include and the features that do not have an INCLUDECONNECT_DESC value yet
            Dim qfSnap As IQueryFilter
            qfSnap = New QueryFilter
            ' For example: "INCLUDECONNECT_DESC = 1 or INCLUDECONNECT_DESC Is Null". Without the
            ' column the filter has no where clause, so every feature in the selection set is
            ' returned.
            If hasIncludeConnect Then
                qfSnap.WhereClause = apFieldIncludeConnect.Name & " = 1 or " & apFieldIncludeConnect.Name & " Is Null"
            End If

            ' Passing False for recycling makes each row its own object, so Store can be called on
            ' it while the cursor is still open.
            SelectionSet.Search(qfSnap, False, fCursorHj)

            Dim fHjJunction As IFeature
            Dim fHjJoinCat As IFeature
            fHjJunction = fCursorHj.NextFeature

            Dim geodataset As IGeoDataset
            geodataset = fCb


            Dim featureIndex As IFeatureIndex2
            Dim indexquery As IIndexQuery2
            ' The index covers the whole extent of the boundary class in its own spatial
            ' reference; it is built once and queried for every junction.
            featureIndex = New FeatureIndex
            indexquery = CType(featureIndex, IIndexQuery2)

            Dim trackCancel As ITrackCancel
            ' The tracker is never cancelled here, so indexing runs to completion.
            trackCancel = New CancelTracker

            featureIndex.FeatureClass = fCb
            featureIndex.OutputSpatialReference(fCb.ShapeFieldName) = geodataset.SpatialReference
            featureIndex.Index(trackCancel, geodataset.Extent)

            Dim intSnapOID As Long

            Dim lngHjProcessedCount As Long

            Dim intCatchmentEditOps As Long

            Dim junctionPnt As IPoint
            Dim junctionPntNew As IPoint
            Dim asRatio As Boolean
            Dim bRightSide As Boolean

            Dim pntPosition As Double
            Dim snapDistance As Double

            Dim pBaseCurve As ICurve
            Do Until fHjJunction Is Nothing
                ' A Null include flag is written as 1 and stored even when the junction is not
                ' snapped afterwards.
                If hasIncludeConnect AndAlso IsDBNull(fHjJunction.Value(apFieldIncludeConnect.index)) Then
                    fHjJunction.Value(apFieldIncludeConnect.index) = 1
                    fHjJunction.Store()
                End If

                m_app.StatusBar.Message(0) = "Snapping HydroJunction with OBJECTID = " & CStr(fHjJunction.OID)
                Dim hydraulicType As Object = fHjJunction.Value(apFieldHydraulicType.index)

                ' Contains uses Equals, so a field value matches only when it is identical to a
                ' configured entry, including case and spaces.
                If Not IsDBNull(hydraulicType) AndAlso hydraulicTypeList.Contains(hydraulicType) Then
                    ' Gives the OID of the closest indexed boundary, or a negative OID when none
                    ' is found.
                    indexquery.NearestFeature(fHjJunction.Shape, intSnapOID, snapDistance)
                    If intSnapOID > -1 Then
                        fHjJoinCat = fCb.GetFeature(intSnapOID)
                        pBaseCurve = fHjJoinCat.ShapeCopy

                        junctionPnt = New Point
                        ' Projects the junction onto the boundary without extending its ends.
                        ' junctionPnt receives the nearest point on the curve and snapDistance is
                        ' overwritten with the distance to it. For example, with a tolerance of 5,
                        ' a junction 3 units away is moved and one 7 units away is left as it is.
                        pBaseCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, fHjJunction.ShapeCopy, asRatio, junctionPnt, pntPosition, snapDistance, bRightSide)

                        If snapDistance <= dSnapTolerance Then
                            ' Only X and Y are copied into a fresh point, which then replaces the
                            ' junction geometry.
                            junctionPntNew = New Point
                            junctionPntNew.PutCoords(junctionPnt.X, junctionPnt.Y)

                            fHjJunction.Shape = junctionPntNew
                            fHjJunction.Store()
                            lngHjProcessedCount = lngHjProcessedCount + 1

                            'Need to check the editing logic with levels of editing (when you edit starting in ArcMap, you are at level 1
                            'It seems that even if you are editing directly in ArcCatalog, the edit level is at 1)
                            'So, for now, editing is stopped every 5000 processed junctions

                            intCatchmentEditOps = intCatchmentEditOps + 1
                            ' Only snapped junctions count toward this limit. At 5000 the edits
                            ' are saved, the session is reopened and the counter resets, so a
                            ' later failure loses at most the edits since the last save.
                            If intCatchmentEditOps = 5000 Then
                                ApConfig.Editor.StopOperation("")
                                ApConfig.Editor.StopEditing(True)
                                ApConfig.Editor.StartEditing(ws)
                                ApConfig.Editor.StartOperation()
                                intCatchmentEditOps = 0
                            End If
                        End If 'Junction was snapped

                    End If 'Catchment was found near Junction
                End If 'Junction was of the Hydraulic Type sought

                fHjJunction = fCursorHj.NextFeature
            Loop

            ' The cursor is released as soon as the loop ends, and set to Nothing so the Finally
            ' block does not release it twice.
            If Not fCursorHj Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fCursorHj)
                fCursorHj = Nothing
            End If

            ' This save commits the last partial batch of edits.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)

            SnapJunctionsWk = lngHjProcessedCount & " HydroJunction(s) processed."

        Catch ex As Exception
            SnapJunctionsWk = ex.ToString

        Finally
            If Not fCursorHj Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fCursorHj)
                fCursorHj = Nothing
            End If

            ' Reached with the session still open only after an error or an early return; stopping
            ' without saving discards the edits made since the last batch save, while earlier
            ' batches stay saved.
            If startedEditing AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            ' Forcing a collection and waiting for finalizers helps free the COM objects that this
            ' method left behind.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Function
End Class

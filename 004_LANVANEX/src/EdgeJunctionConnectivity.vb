' Adds an ArcMap command that fills an edge-junction connectivity table: for each HydroEdge it
' records the edge's HYDROID and the HYDROIDs of the HydroJunctions at its start and end points.
' OnCreate takes the application hook and sets up the helpers. OnClick reads the current focus map
' and calls EdgeJunctionConnectivityWp. That method describes the required layers, lets the
' ApFramework9 dialog bind them to the map, and passes the chosen layers to
' EdgeJunctionConnectivityWk. EdgeJunctionConnectivityWk does the edits, saves them in batches,
' and logs endpoints that sit on more than one junction.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Editor
Imports ApFramework9

<ComClass(EdgeJunctionConnectivity.ClassId, EdgeJunctionConnectivity.InterfaceId, EdgeJunctionConnectivity.EventsId)> _
Public Class EdgeJunctionConnectivity
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three identifiers are the values the ComClass attribute uses for COM registration, so
    ''' they must stay fixed once the command is registered.
    ''' </summary>
    Public Const ClassId As String = "DCD59836-1EF1-4B81-B723-A5BBE837482C"
    Public Const InterfaceId As String = "45352108-1444-4CB8-862F-EEE553FB537D"
    Public Const EventsId As String = "D057D10C-1CE4-42B1-95B6-E16BF945CDED"
#End Region

    ''' <summary>
    ''' These fields hold the application, document and map state. OnCreate sets them once, OnClick
    ''' refreshes them, and EdgeJunctionConnectivityWk reads them.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As New ApUtilsGen
    ''' <summary>
    ''' Starts as the caption and is rewritten in OnCreate into a compiled-help topic path.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' Sets the command's display text and help ID. The help topic is copied from the caption here,
    ''' so a change to the caption also changes the help topic built in OnCreate.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Edge Junction Connectivity" ' localizable text 
            m_category = "LANVANEX"  ' localizable text
            m_message = "Edge Junction Connectivity"  ' localizable text
            m_toolTip = "Edge Junction Connectivity" ' localizable text 
            m_name = "EdgeJunctionConnectivity" ' unique id, non-localizable (e.g. "MxDocument_PageLayout")
            m_helpTopic = m_caption
            m_helpID = 203
        Catch ex As Exception
            MsgBox("EdgeJunctionConnectivity construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub

#Region "Component Category Registration"
    ''' <summary>
    ''' Called during COM registration so that ArcMap lists the command under its MxCommands
    ''' category. Unreg reverses it.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Setup only happens when the hook is an ArcMap application. With any other hook, m_app stays
    ''' Nothing and a later OnClick fails inside its Try block, where the error is shown as an
    ''' activation failure.
    ''' </summary>
    Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                ' The LANVANEX config object supplies the SpatialQuery used for the endpoint
                ' lookups.
                m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")

                m_helpFile = ApConfig.helpFileName
                ' Turns the caption into a path inside the help file. For example, "Edge Junction
                ' Connectivity" becomes "::/ARCHYDRO_rtf/Edge_Junction_Connectivity".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("EdgeJunctionConnectivity creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub


    Overrides Sub OnClick()
        Try
            ' The document and focus map are read again on every click, because the user may have
            ' switched maps since OnCreate ran.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap()
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursor
            ' Passing 0 means not silent, so the result message is shown to the user.
            EdgeJunctionConnectivityWp(0)
        Catch ex As Exception
            ApConfigG.ShowMsg("EdgeJunctionConnectivity activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' The command is always enabled. Whether ApFramework9 is loaded is checked only when the
    ''' command is clicked.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds a description of the inputs, asks the framework to match it to the map, and runs the
    ''' work. A silent value other than 0 suppresses the final result box but not the error
    ''' messages.
    ''' </summary>
    Private Sub EdgeJunctionConnectivityWp(ByVal silent As Integer)
        Try
            ' The framework's program manager is needed for the resource strings and the layer
            ' dialog below, so the method stops early without it.
            If (ApConfig.apProgMgr Is Nothing) Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return
            End If

            Dim rtnError As ApError
            Dim newApField As ApField
            Dim newApFields As ApFields
            Dim newApLayer As ApLayer
            Dim newApLayers As ApLayers
            Dim filteredApLayers As ApLayers

            Dim cColl As dCollection
            Dim lColl As dCollection

            Dim rtnMsg As String
            Dim resultMsg As String

            newApLayers = New ApLayers
            'create junction layer
            newApLayer = newApLayers.Create("HydroJunction", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            newApFields = newApLayer.Fields
            newApField = newApFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            newApFields.Add(newApField, newApField.TagName)

            ' Each description is added under its tag name. EdgeJunctionConnectivityWk later looks
            ' the layers up by these same tags.
            newApLayers.Add(newApLayer, newApLayer.TagName)
            'create edge layer
            newApLayer = newApLayers.Create("HydroEdge", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)


            newApFields = newApLayer.Fields
            newApField = newApFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            newApFields.Add(newApField, newApField.TagName)

            newApLayers.Add(newApLayer, newApLayer.TagName)

            'create edge junction connectivity table
            newApLayer = newApLayers.Create("EdgeJnConn", False, ApLayerType.apTableLayer, ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)

            newApFields = newApLayer.Fields

            newApField = newApFields.Create("FEATUREID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            newApFields.Add(newApField, newApField.TagName)
            newApField = newApFields.Create("FROMJNID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            newApFields.Add(newApField, newApField.TagName)
            newApField = newApFields.Create("TOJNID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            newApFields.Add(newApField, newApField.TagName)


            newApLayers.Add(newApLayer, newApLayer.TagName)


            'let user choose and display choose super junctions dialog..........
            cColl = New dCollection
            ' These are the dialog parameters, each keyed by a framework resource string: title,
            ' help file and topic, the verify flag (0), the map name, and the config node.
            cColl.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            cColl.Add(ApConfigG.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            cColl.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            cColl.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            cColl.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            cColl.Add(ApConfig.configNodeName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' The result collection holds the matched ApLayers at index 0 and, when that is
            ' Nothing, an ApError at index 1.
            lColl = ApConfig.apProgMgr.GetApLayersByCollection(newApLayers, cColl)
            filteredApLayers = CType(lColl.GetValue(0), ApLayers)
            If (filteredApLayers Is Nothing) Then
                rtnError = CType(lColl.GetValue(1), ApError)
                ' If there are no layers and no error object, the method returns without any
                ' message.
                If (rtnError Is Nothing) Then Return

                rtnMsg = "Problem with input themes.  Operation cancelled!"
                ' When the user cancels, the method returns without a message. Any other error is
                ' shown, with the framework's error text put before the generic text.
                If (rtnError.Number <> ApErrorCode.ApCancel) Then
                    rtnMsg = rtnError.toString & " " & rtnMsg
                    ApConfigG.ShowMessage(rtnMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                End If
                Return
            End If
            ' An empty match is treated like a failure, because EdgeJunctionConnectivityWk needs
            ' all three tagged layers.
            If (filteredApLayers.Count = 0) Then
                rtnMsg = "Problem with input layers,Operation cancelled!"
                ApConfigG.ShowMessage(rtnMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                Return
            End If

            ' The worker returns either a summary or the text of an exception, and either one is
            ' shown here.
            resultMsg = EdgeJunctionConnectivityWk(filteredApLayers, m_caption)
            If (silent = 0 AndAlso resultMsg <> "") Then MsgBox(resultMsg, MsgBoxStyle.Information, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "EdgeJunctionConnectivity")
        End Try
    End Sub




    ''' <summary>
    ''' Public entry point that does the edits, given an ApLayers holding the tags HydroJunction,
    ''' HydroEdge and EdgeJnConn. The title parameter is not used in the body. It returns a summary
    ''' message, or the exception text if a step throws.
    ''' </summary>
    Public Function EdgeJunctionConnectivityWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim pDataset As IDataset
        Dim junctionApLayer As ApLayer
        Dim edgeApLayer As ApLayer
        Dim junctionFC As IFeatureClass
        Dim project As ApLayer
        Dim junctionConnectivityTabl As ITable
        Dim rtnMsg As String
        Dim pFeatureLayer As IFeatureLayer
        Dim wKSP As IWorkspace
        Dim ratingsPathName As String
        Dim logFileStream As FileStream = Nothing
        Dim logFileName As String = ""
        Dim dtString As String
        Dim streamWriter As StreamWriter = Nothing
        Dim junctConnectionFeatureID As Long = 0
        Dim oidJunct As Long = 0
        Dim junctConnectionRow As IRow
        Dim modValue As Long = 0
        Dim edgeFC As IFeatureClass
        Dim edgeFLay As IFeatureLayer
        Dim edgeFeat As IFeature
        Dim edgeCurve As ICurve
        Dim fromPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim toPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim junctIDApField As ApField
        Dim edgeIDApField As ApField
        Dim edgeJunctConnApField As ApField
        Dim fromJnIDApField As ApField
        Dim toJnIDApField As ApField
        Dim intersectingFeat As IFeature
        Dim intersectingFeatCntr As Long
        Dim intersectingFeatCur As IFeatureCursor = Nothing
        Dim edgeCur As IFeatureCursor = Nothing
        ' isRptFlg becomes True when any endpoint matches more than one junction. In that case the
        ' log is opened in Notepad at the end.
        Dim isRptFlg As Boolean = False
        ' Tracks whether this method began the edit session, so that the Finally block only ends a
        ' session it started.
        Dim startedEditing As Boolean = False

        Try
            'process apLayer to get relevant layers and fields
            'process hydro junction layer
            junctionApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            pFeatureLayer = CType(junctionApLayer.pLayer, IFeatureLayer)
            junctionFC = pFeatureLayer.FeatureClass
            ' Binds the ApFields to the real column positions in the feature class. The .index
            ' values read later are only valid after this call.
            junctionApLayer.Fields.UpdateFieldsIndex2(junctionFC)
            '-------------------------------------------------------
            'process edge layer
            edgeApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            edgeFLay = CType(edgeApLayer.pLayer, IFeatureLayer)
            edgeFC = edgeFLay.FeatureClass
            edgeApLayer.Fields.UpdateFieldsIndex2(edgeFC)
            '-------------------------------------------------------
            'process junction connectivity table
            project = apLayers.GetApLayerByTagName("EdgeJnConn")
            ' The table's workspace is the one that gets edited, so the table is expected to share
            ' a workspace with whatever the editor must write.
            junctionConnectivityTabl = project.pTable
            pDataset = CType(junctionConnectivityTabl, IDataset)
            wKSP = pDataset.Workspace
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            ' Shows cursor 2 while the loop runs.
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Establishing Edge Junction Connectivity"

            ' All row creation happens inside an editor operation on the table's workspace.
            ApConfig.Editor.StartEditing(wKSP)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            'get all fields required for processing the junction table

            junctIDApField = junctionApLayer.Fields.GetApFieldByTagName("HYDROID")
            edgeIDApField = edgeApLayer.Fields.GetApFieldByTagName("HYDROID")
            edgeJunctConnApField = project.Fields.GetApFieldByTagName("FEATUREID")
            fromJnIDApField = project.Fields.GetApFieldByTagName("FROMJNID")
            toJnIDApField = project.Fields.GetApFieldByTagName("TOJNID")
            '--------------------------------------------

            edgeCur = edgeFC.Search(Nothing, False)
            edgeFeat = edgeCur.NextFeature

            ratingsPathName = Path.GetTempPath
            dtString = ApConfigG.getDateTimeAsString(Date.Now, True, 0, 0, 0, 0, 0, 0, 0)
            ' The log is a new file in the user's temp folder. The timestamp string from
            ' getDateTimeAsString is part of the name, so separate runs write separate logs.
            logFileName = ratingsPathName + "EdgeJnConnectivity" + dtString + ".log"
            logFileStream = New FileStream(logFileName, FileMode.Create, FileAccess.Write)
            streamWriter = New StreamWriter(logFileStream)
            streamWriter.WriteLine("Edge Junction Connectivity")
            streamWriter.WriteLine("File Creation Date: " & Date.Now.Date())
            streamWriter.WriteLine("File Creation Time: " & Date.Now.ToString("hh:mm:ss"))
            While Not edgeFeat Is Nothing
                ' ShapeCopy is cast to ICurve so the code can read the edge's start and end
                ' points. For a polyline these are the first and last vertices.
                edgeCurve = CType(edgeFeat.ShapeCopy, ICurve)
                fromPoint = edgeCurve.FromPoint
                toPoint = edgeCurve.ToPoint
                ' One row is created and stored for each edge, with FEATUREID set to the edge's
                ' HYDROID. An end point with no junction leaves FROMJNID or TOJNID unset by this
                ' code.
                junctConnectionRow = junctionConnectivityTabl.CreateRow()
                junctConnectionRow.Value(edgeJunctConnApField.index) = edgeFeat.Value(edgeIDApField.index)
                junctConnectionRow.Store()
                ' Finds junctions whose geometry contains the from point. oidJunct stays 0
                ' throughout and is passed through unchanged.
                intersectingFeatCur = m_apConfigLANVANEX.SpatialQuery(junctionFC, fromPoint, esriSpatialRelEnum.esriSpatialRelContains, oidJunct)
                intersectingFeat = intersectingFeatCur.NextFeature
                intersectingFeatCntr = 0
                While Not intersectingFeat Is Nothing
                    intersectingFeatCntr = intersectingFeatCntr + 1
                    ' Only the first junction returned is written to FROMJNID. Any further ones go
                    ' to the log, so with duplicates the value kept depends on cursor order.
                    If intersectingFeatCntr = 1 Then
                        'this is the one we are looking for
                        junctConnectionRow.Value(fromJnIDApField.index) = intersectingFeat.Value(junctIDApField.index)
                        junctConnectionRow.Store()
                        ' The counter goes up once per matched end point, not once per edge. For
                        ' example, three edges with both ends on junctions give 6.
                        junctConnectionFeatureID = junctConnectionFeatureID + 1
                    Else
                        'multiple intersects - need to write to log file.
                        streamWriter.WriteLine("More than one junction found at the from point of the edge with OID = " & edgeFeat.OID & ". OID of the Junction  = " & intersectingFeat.OID)
                        isRptFlg = True
                    End If
                    intersectingFeat = intersectingFeatCur.NextFeature
                End While
                ' The cursor is released before the second query so that each edge holds at most
                ' one junction cursor.
                If Not intersectingFeatCur Is Nothing Then
                    Marshal.ReleaseComObject(intersectingFeatCur)
                    intersectingFeatCur = Nothing
                End If
                ' Does the same lookup for the to point, and writes the first match to TOJNID.
                intersectingFeatCur = m_apConfigLANVANEX.SpatialQuery(junctionFC, toPoint, esriSpatialRelEnum.esriSpatialRelContains, oidJunct)
                intersectingFeat = intersectingFeatCur.NextFeature
                intersectingFeatCntr = 0
                While Not intersectingFeat Is Nothing
                    intersectingFeatCntr = intersectingFeatCntr + 1
                    If intersectingFeatCntr = 1 Then
                        'this is the one we are looking for
                        junctConnectionRow.Value(toJnIDApField.index) = intersectingFeat.Value(junctIDApField.index)
                        junctConnectionRow.Store()
                        junctConnectionFeatureID = junctConnectionFeatureID + 1
                    Else
                        'multiple intersects - need to write to log file.
                        streamWriter.WriteLine("More than one junction found at the to point of the edge with OID = " & edgeFeat.OID & ". OID of the Junction  = " & intersectingFeat.OID)
                        isRptFlg = True
                    End If
                    intersectingFeat = intersectingFeatCur.NextFeature
                End While
                If Not intersectingFeatCur Is Nothing Then
                    Marshal.ReleaseComObject(intersectingFeatCur)
                    intersectingFeatCur = Nothing
                End If
                modValue = modValue + 1
                ' After every 5000 edges the edits are saved and a new session is started. For
                ' example, with 12000 edges, saves happen after edges 5000 and 10000, and the last
                ' 2000 are saved after the loop.
                If modValue = 5000 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(wKSP)
                    ApConfig.Editor.StartOperation()
                    modValue = 0
                End If
                edgeFeat = edgeCur.NextFeature

            End While
            If Not edgeCur Is Nothing Then
                Marshal.ReleaseComObject(edgeCur)
                edgeCur = Nothing
            End If

            ' Saves the final partial batch. The returned message reports the count of matched end
            ' points.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            rtnMsg = junctConnectionFeatureID & " connectivity established between HydroEdges and HydroJunctions!"

        Catch ex As Exception
            ' On failure, the full exception text is returned as the message.
            rtnMsg = ex.ToString
        Finally
            ' The cursors are released here as well, because an exception can leave the edge
            ' cursor or a junction cursor open.
            If Not edgeCur Is Nothing Then
                Marshal.ReleaseComObject(edgeCur)
                edgeCur = Nothing
            End If
            If Not intersectingFeatCur Is Nothing Then
                Marshal.ReleaseComObject(intersectingFeatCur)
                intersectingFeatCur = Nothing
            End If
            ' This only runs if the session is still open, which means an exception happened after
            ' StartEditing. It discards the edits since the last save; batches saved every 5000
            ' edges are kept.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' Forces collection so that COM objects still held by .NET wrappers are freed before
            ' the method returns.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            ' The writer is flushed and closed before Notepad is launched, so the file it opens is
            ' complete.
            If Not streamWriter Is Nothing Then
                streamWriter.Flush()
                streamWriter.Close()
            End If
            If Not logFileStream Is Nothing Then
                logFileStream.Close()
            End If
            ' The log is opened only when a duplicate junction was recorded. Otherwise it holds
            ' just the header lines and stays in the temp folder.
            If isRptFlg = True Then
                Shell("notepad " & logFileName, AppWinStyle.NormalFocus)
            End If
        End Try
        Return rtnMsg
    End Function

End Class

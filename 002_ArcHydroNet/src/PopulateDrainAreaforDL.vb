' An ArcMap command that sets DRAINAREA on each drainage line to the area of its catchment, plus
' the area of the matching adjoint catchment where one exists. OnCreate fills in the captions and
' help topic when ArcMap hosts the command, and OnClick requires a saved document before calling
' the wrapper. The wrapper describes the three input layers and their fields, asks ApFramework9 to
' resolve them against the focus map, and passes the result to the worker. The worker runs
' geoprocessing tools in a fixed order: indexes, catchment area, join and sum with adjoint
' catchments, then a join that copies the catchment value onto drainage lines. Temporary layers
' and the AddOutputsToMap setting are restored in its Finally block.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ApFramework9
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile

<ComClass(PopulateDrainAreaforDL.ClassId, PopulateDrainAreaforDL.InterfaceId, PopulateDrainAreaforDL.EventsId)> _
Public Class PopulateDrainAreaforDL
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand


    ''' <summary>
    ''' COM identities for the class, its interface and its events, as used by the ComClass
    ''' attribute above.
    ''' </summary>
    Public Const ClassId As String = "4ea5b290-c639-474c-a1ca-9542e1fdb9d2"
    Public Const InterfaceId As String = "15907512-7712-4538-ab66-aed27dba243f"
    Public Const EventsId As String = "8cd6c13b-089f-4e40-8e1b-9b792a9c39a5"

    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application; OnClick and the worker use it
    ''' without checking, so they assume that hook.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String
    ''' <summary>
    ''' Registers the class in the ArcMap commands category so it can be added to ArcMap toolbars.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

    Public Sub New()
        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, _
                        MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Captions are set only inside the IMxApplication branch, so any other host leaves the command
    ''' without them.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                m_caption = "Populate DrainArea for Drainage Line"
                m_category = "ArcHydroNet"

                m_message = "Populate DrainArea for Drainage Line"
                m_toolTip = "Populate DrainArea for Drainage Line"
                m_name = "Populate DrainArea for Drainage Line"
                m_helpFile = ApConfig.helpFileName
                m_helpID = 209

                ' Help topic comes from the configuration entry for this function and falls back
                ' to the caption, so an empty entry gives
                ' "::/ARCHYDRO_rtf/Populate_DrainArea_for_Drainage_Line".
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "PopulateDrainAreaforDL", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")


            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, _
                        MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    Public Overrides Sub OnClick()
        Try
            ' Document and map are read again on every click, so the command works on whichever
            ' map has focus at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The map also implements IActiveView; the worker's Finally block refreshes through
            ' this reference.
            m_activeview = m_map
            ' Stops without processing if the user does not save the ArcMap document.
            If ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, _
                    "Please save the ArcMap document before continuing.", _
                    m_caption, False) = False Then Exit Sub


            m_mousecursor = New MouseCursor()
            m_mousecursor.SetCursor(2)
            PopulateDrainAreaForDLWp()

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, _
                        MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' A nonzero silent value suppresses the final message box, but errors caught below are still
    ''' shown.
    ''' </summary>
    Private Sub PopulateDrainAreaForDLWp(Optional ByVal silent As Integer = 0)
        Dim strMsgReturn As String

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim apLayers As New ApLayers 'this is a collection of input layers
            Dim apLayer As ApLayer 'input template layer
            Dim apFields As ApFields
            Dim apField As ApField
            Dim dclLayers As dCollection

            ' Describes the drainage line input as a polyline feature layer. HYDROID and DRAINID
            ' must already exist, while DRAINAREA is added if missing.
            apLayer = apLayers.Create("DrainageLine", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, _
                esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)

            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DRAINID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DRAINAREA", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            ' The catchment layer has the same shape of request: HYDROID and GRIDID are required,
            ' and DRAINAREA may be created.
            apLayer = apLayers.Create("Catchment", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, _
                esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)

            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("GRIDID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DRAINAREA", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            ' Only GRIDID is requested from the adjoint catchments, because the worker reads just
            ' their join key and Shape_Area.
            apLayer = apLayers.Create("AdjointCatchment", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, _
                esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)

            apFields = apLayer.Fields
            apField = apFields.Create("GRIDID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            ' Before the call, this collection carries request settings keyed by resource strings:
            ' title, help file, help topic, a verify flag of 1, map name and config node. After
            ' the call it holds the results.
            dclLayers = New dCollection
            dclLayers.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            dclLayers.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            dclLayers.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            dclLayers.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            dclLayers.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))

            dclLayers.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' Item 0 of the returned collection is the resolved ApLayers. When that is Nothing,
            ' item 1 holds the ApError that explains why.
            dclLayers = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dclLayers)
            If dclLayers Is Nothing Then
                Dim strMessage As String
                strMessage = "Problem with input themes.  Operation cancelled!"
                Dim exAppError As New ApplicationException(strMessage)
                Throw exAppError
            End If
            apLayers = CType(dclLayers.GetValue(0), ApLayers)
            If apLayers Is Nothing Then
                Dim eError As ApError
                Dim strMessage As String

                eError = dclLayers.GetValue(1)

                If Not eError Is Nothing Then
                    strMessage = "Problem with input themes.  Operation cancelled!"
                    ' A cancel by the user ends quietly with no message. Any other framework error
                    ' is prefixed to the message and thrown to the Catch below.
                    If eError.Number = ApErrorCode.ApCancel Then
                        Exit Sub
                    Else
                        strMessage = eError.toString & " " & strMessage
                        Dim exAppError As New ApplicationException(strMessage)
                        Throw exAppError
                    End If
                End If
            Else
                If apLayers.Count = 0 Then
                    Dim strMessage As String
                    strMessage = "Problem with input layers,Operation cancelled!"
                    Dim exAppError As New ApplicationException(strMessage)
                    Throw exAppError
                Else
                    Dim retValue As Long
                    ' Only the returned message is used here. It is shown when it is not empty,
                    ' which covers success, tool errors and caught exceptions.
                    retValue = PopulateDrainAreaforDLWk(apLayers, m_caption, strMsgReturn)

                    'report any returned message
                    If strMsgReturn <> "" AndAlso silent = 0 Then
                        MsgBox(strMsgReturn, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "PopulateDrainAreaforDLWp")
        End Try
    End Sub
    '
    '
    Public Function PopulateDrainAreaforDLWk(ByVal apLayers As ApLayers, _
        ByVal title As String, _
        ByRef msgReturn As String) As Long

        ' Created outside the Try so that the Finally block can delete temporary layers and
        ' restore the user's AddOutputsToMap setting.
        Dim gp As IGeoProcessor = New GeoProcessorClass()
        Dim tempLayer As String = ""
        Dim bAddOutputsToMap As Boolean = gp.AddOutputsToMap

        Try
            Dim trackCancel As ITrackCancel
            Dim responseArray As IVariantArray

            trackCancel = New CancelTracker()

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = ("Populating DrainArea...")

            Dim strMsgReturn As String

            Dim dLayer As ApLayer 'input template layer

            Dim cLayer, aLayer As ApLayer

            Dim iFeatCLayer, cFeatCLayer, aFeatCLayer As IFeatureLayer
            Dim iFeatClass, cFeatClass, aFeatClass As IFeatureClass

            dLayer = apLayers.GetApLayerByTagName("DrainageLine")
            iFeatCLayer = dLayer.pLayer
            iFeatClass = iFeatCLayer.FeatureClass
            dLayer.Fields.UpdateFieldsIndex(iFeatClass)
            ' Despite its name, this variable holds the DRAINID field, so drainage lines are
            ' matched to catchments by DRAINID = HYDROID.
            Dim hydroId As ApField = dLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim drainArea As ApField = dLayer.Fields.GetApFieldByTagName("DRAINAREA")

            cLayer = apLayers.GetApLayerByTagName("Catchment")
            cFeatCLayer = cLayer.pLayer
            cFeatClass = cFeatCLayer.FeatureClass
            Dim c_hydroId As ApField = cLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim c_catchId As ApField = cLayer.Fields.GetApFieldByTagName("GRIDID")
            Dim c_drainArea As ApField = cLayer.Fields.GetApFieldByTagName("DRAINAREA")

            aLayer = apLayers.GetApLayerByTagName("AdjointCatchment")
            aFeatCLayer = aLayer.pLayer
            aFeatClass = aFeatCLayer.FeatureClass
            Dim a_catchID As ApField = aLayer.Fields.GetApFieldByTagName("GRIDID")

            m_mousecursor.SetCursor(2)
            ' Looks up the geoprocessing command line command by ProgID and executes it when it is
            ' not in the checked state.
            Dim uid1 As UID = New UIDClass()

            uid1.Value = "esriGeoprocessingUI.GPCommandLineCmd"
            Dim icommandGP As ICommand = m_app.Document.CommandBars.Find(uid1, False, False)
            Dim ICmdItem As ICommandItem = m_app.Document.CommandBars.Find(uid1, False, False)
            If icommandGP.Checked = False Then
                ICmdItem.Execute()
            End If

            ' Turned off so the temporary "_ML1" layers made below are not added to the map's
            ' table of contents.
            gp.AddOutputsToMap = False
            m_app.StatusBar.Message(0) = ("Populating DrainArea...")
            ' Each AddIndex call passes the table path, the field, no index name, NON_UNIQUE and
            ' ASCENDING. Any failure is swallowed, so only a cancel stops processing at this
            ' stage. A path example is "C:\data\hydro.gdb" & "\" & "Catchment".
            Try
                responseArray = New VarArray()
                responseArray.Add(cLayer.TargetLocation & IO.Path.DirectorySeparatorChar & cLayer.Name)
                responseArray.Add(c_hydroId.Name)
                responseArray.Add("")
                responseArray.Add("NON_UNIQUE")
                responseArray.Add("ASCENDING")
                gp.Execute("AddIndex_management", responseArray, trackCancel)
            Catch ex As Exception

            End Try
            ' Cancelling between steps returns an empty message, so the wrapper shows nothing.
            If Not trackCancel.Continue() Then
                msgReturn = ""
                Exit Function
            End If

            Try
                responseArray = New VarArray()
                responseArray.Add(cLayer.TargetLocation & IO.Path.DirectorySeparatorChar & cLayer.Name)
                responseArray.Add(c_catchId.Name)
                responseArray.Add("")
                responseArray.Add("NON_UNIQUE")
                responseArray.Add("ASCENDING")
                gp.Execute("AddIndex_management", responseArray, trackCancel)
            Catch ex As Exception

            End Try
            If Not trackCancel.Continue() Then
                msgReturn = ""
                Exit Function
            End If


            Try
                responseArray = New VarArray()
                responseArray.Add(aLayer.TargetLocation & IO.Path.DirectorySeparatorChar & aLayer.Name)
                responseArray.Add(a_catchID.Name)
                responseArray.Add("")
                responseArray.Add("NON_UNIQUE")
                responseArray.Add("ASCENDING")

                gp.Execute("AddIndex_management", responseArray, trackCancel)
            Catch ex As Exception

            End Try
            If Not trackCancel.Continue() Then
                msgReturn = ""
                Exit Function
            End If

            Try
                responseArray = New VarArray()
                responseArray.Add(dLayer.TargetLocation & IO.Path.DirectorySeparatorChar & dLayer.Name)
                responseArray.Add(hydroId.Name)
                responseArray.Add("")
                responseArray.Add("NON_UNIQUE")
                responseArray.Add("ASCENDING")

                gp.Execute("AddIndex_management", responseArray, trackCancel)
            Catch ex As Exception

            End Try
            ' A temporary layer such as "Catchment_ML1" is needed because AddJoin works on layers,
            ' not on stored tables.
            responseArray = New VarArray()

            responseArray.Add(cLayer.TargetLocation & IO.Path.DirectorySeparatorChar & cLayer.Name)
            responseArray.Add(cLayer.Name & "_ML1")
            responseArray.Add("")

            gp.Execute("MakeFeatureLayer_management", responseArray, trackCancel)
            ' Recording the name lets the Finally block delete the layer if a later step throws.
            tempLayer = cLayer.Name & "_ML1"

            responseArray = New VarArray()
            responseArray.Add(cLayer.Name & "_ML1")
            responseArray.Add(c_drainArea.Name)

            ' VB-style field expression. It relies on the catchment class exposing a Shape_Area
            ' field and sets every catchment's DRAINAREA to its own area first.
            responseArray.Add("[Shape_Area]")
            gp.Execute("CalculateField_management", responseArray, trackCancel)

            responseArray = New VarArray()
            responseArray.Add(cLayer.Name & "_ML1")
            responseArray.Add(c_catchId.Name)
            responseArray.Add(aLayer.TargetLocation & IO.Path.DirectorySeparatorChar & aLayer.Name)
            responseArray.Add(a_catchID.Name)
            responseArray.Add("KEEP_COMMON")

            Dim gpResult As IGeoProcessorResult
            ' KEEP_COMMON limits the joined layer to catchments with a matching adjoint GRIDID.
            ' Catchments without a match are left out of the next calculation and keep their own
            ' area from the step above.
            gpResult = gp.Execute("AddJoin_management", responseArray, trackCancel)

            ' A geoprocessing severity of 2 means an error. In that case the tool messages are
            ' returned and the remaining steps are skipped, with the Finally block still deleting
            ' the temporary layer.
            If gpResult.MaxSeverity < 2 Then
                strMsgReturn = ""
            Else
                strMsgReturn = ESRI.APWR.ApHydro.GDBHelper.ReturnGPMessages(gpResult)
                msgReturn = strMsgReturn
                Exit Function
            End If


            'recalculate drain area
            responseArray = New VarArray()
            responseArray.Add(cLayer.Name & "_ML1")
            ' After a join, fields are qualified as table.field. For example, a catchment of 1500
            ' joined to an adjoint catchment of 500 gets DRAINAREA = 2000.
            responseArray.Add(cLayer.Name & "." & c_drainArea.Name)
            responseArray.Add("[" & cLayer.Name & ".Shape_Area] + [" & aLayer.Name & ".Shape_Area]")
            gp.Execute("CalculateField_management", responseArray, trackCancel)

            responseArray = New VarArray()
            responseArray.Add(cLayer.Name & "_ML1")
            ' Deleting the temporary layer also drops its join. Clearing tempLayer keeps the
            ' Finally block from deleting it again.
            gpResult = gp.Execute("Delete_management", responseArray, trackCancel)
            tempLayer = ""


            responseArray = New VarArray()
            responseArray.Add(dLayer.TargetLocation & IO.Path.DirectorySeparatorChar & dLayer.Name)
            responseArray.Add(dLayer.Name & "_ML1")
            responseArray.Add("")
            gp.Execute("MakeFeatureLayer_management", responseArray, trackCancel)
            tempLayer = dLayer.Name & "_ML1"

            responseArray = New VarArray()
            responseArray.Add(dLayer.Name & "_ML1")
            responseArray.Add(hydroId.Name)
            ' No join type is passed, so the tool default applies. Drainage lines are matched by
            ' their DRAINID to the catchment's HYDROID.
            responseArray.Add(cLayer.TargetLocation & IO.Path.DirectorySeparatorChar & cLayer.Name)
            responseArray.Add(c_hydroId.Name)
            gpResult = gp.Execute("AddJoin_management", responseArray, trackCancel)
            If gpResult.MaxSeverity < 2 Then
                strMsgReturn = ""
            Else
                strMsgReturn = ESRI.APWR.ApHydro.GDBHelper.ReturnGPMessages(gpResult)
                msgReturn = strMsgReturn
                Exit Function
            End If

            'now recalculate drain area
            responseArray = New VarArray()
            responseArray.Add(dLayer.Name & "_ML1")
            responseArray.Add(dLayer.Name & "." & drainArea.Name)
            ' Copies the catchment value computed above. A line with DRAINID 7 joined to the
            ' catchment with HYDROID 7 and DRAINAREA 2000 receives 2000.
            responseArray.Add("[" & cLayer.Name & "." & c_drainArea.Name & "]")
            gp.Execute("CalculateField_management", responseArray, trackCancel)

            responseArray = New VarArray()
            responseArray.Add(dLayer.Name & "_ML1")
            gpResult = gp.Execute("Delete_management", responseArray, trackCancel)
            tempLayer = ""


            msgReturn = "Populate DrainArea for Drainage Line successfully completed."
        Catch ex As Exception
            ' Any exception, including a failure inside a geoprocessing call, becomes the returned
            ' message instead of propagating to the wrapper.
            msgReturn = ex.Message
        Finally
            ' Removes whichever temporary layer was still open when an error or early exit
            ' happened. Errors during this cleanup are ignored so they cannot hide the original
            ' message.
            If tempLayer <> "" Then
                Try
                    Dim delArray As IVariantArray = New VarArray()
                    delArray.Add(tempLayer)
                    gp.Execute("Delete_management", delArray, Nothing)
                Catch ex As Exception
                End Try
            End If
            ' Restores the user's setting and redraws the map so the recalculated values are
            ' shown.
            gp.AddOutputsToMap = bAddOutputsToMap
            m_activeview.Refresh()
        End Try
    End Function
End Class

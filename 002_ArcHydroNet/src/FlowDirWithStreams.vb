' Adds an ArcMap command that runs the geoprocessing tool FlowDirectionWithStreams_archydro on
' layers resolved through the ApFramework9 program manager. OnCreate stores the application and
' document and builds the caption and help topic. OnClick checks that the document is saved and
' that Spatial Analyst is licensed, then calls FlowDirWithStreamsWp. That method declares seven
' tagged layers with their fields, has the program manager resolve them, and passes the resolved
' set to FlowDirWithStreamsWk. FlowDirWithStreamsWk turns each layer into a dataset path, runs the
' tool, and returns a status string, which the wrapper shows unless silent is nonzero.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Utility.CATIDs

Imports System.Windows.Forms
Imports ApFramework9

''' <summary>
''' The three constants below feed this attribute, which exposes the command to COM so that ArcMap
''' can create it by its class id.
''' </summary>
<ComClass(FlowDirWithStreams.ClassId, FlowDirWithStreams.InterfaceId, FlowDirWithStreams.EventsId)> _
Public Class FlowDirWithStreams
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "58472de3-f1dd-46bf-a2a3-32f8eb132b55"
    Public Const InterfaceId As String = "6bdd99ee-a7d3-478c-a6ec-55ae6c6ae269"
    Public Const EventsId As String = "538f8c53-e95b-4805-9dd7-fb13c4ada643"

#End Region

#Region "Component Category Registration"

    ''' <summary>
    ''' Called when the assembly is registered for COM; MxCommands.Register places the class in the
    ''' ArcMap commands component category, which makes it available to add to toolbars.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Reverses Reg at unregistration, so the command leaves the ArcMap commands category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application; if it stays Nothing,
    ''' OnClick fails at m_app.Document and shows the activation warning.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' Holds the focus map as its active view; OnClick sets it and the Finally block of
    ''' FlowDirWithStreamsWk refreshes it.
    ''' </summary>
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    ''' <summary>
    ''' Built once in OnCreate, then passed to the framework under the help-topic key when the
    ''' layers are resolved.
    ''' </summary>
    Private m_helpTopic As String

    Public Sub New()
        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, 48, "Warning")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Configures the command only for an IMxApplication hook; with any other hook every field and
    ''' caption stays unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf (hook) Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                m_caption = "Flow Direction with Streams"
                m_category = "ArcHydroNet" 'localizable text
                m_message = "Flow Direction with Streams"  'localizable text
                m_toolTip = "Flow Direction with Streams"  'localizable text
                m_name = "Flow Direction with Streams" 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

                m_helpFile = ApConfig.helpFileName
                m_helpID = 230

                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), _
                              "FlowDirWithStreams", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic), "")
                ' Falls back to the caption when no help topic is configured for
                ' FlowDirWithStreams.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Example: an empty configured topic gives the caption "Flow Direction with
                ' Streams", which becomes "::/ARCHYDRO_rtf/Flow_Direction_with_Streams" after
                ' trimming and replacing spaces with underscores.
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Reads the document and focus map again on every click, because the user may have
            ' switched maps since OnCreate ran.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' Stops before the license check and the run whenever the document has not been saved.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, _
                                   "Please save the ArcMap document before continuing.", m_caption, False) Then Exit Sub
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()

            'Change the cursor to hourglass.
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' The Boolean False converts to 0 for the Integer parameter, so the wrapper takes the
            ' silent = 0 branch and shows the result message.
            FlowDirWithStreamsWp(False)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' A nonzero silent suppresses only the final status message; exceptions caught at the end of
    ''' this method are still shown.
    ''' </summary>
    Private Sub FlowDirWithStreamsWp(ByVal silent As Integer)
        Dim apLayers As ApLayers = Nothing
        Dim apFields As ApFields = Nothing
        Dim apField As ApField = Nothing
        Dim apLayer As ApLayer = Nothing
        Dim dCollection As dCollection = Nothing
        Dim appException As ApplicationException
        Dim rsString As String
        Dim errReturned As ApError = Nothing
        Dim sApError As String
        Try
            ' Without the program manager, none of the layer resolution below can run, so the
            ' method stops here with a notice.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")

                Exit Sub
            End If

            apLayers = New ApLayers
            ' Each layer is registered under its TagName, and FlowDirWithStreamsWk later looks
            ' layers up by these same tag strings, so a tag must change in both places together.
            apLayer = apLayers.Create("FlowDirGrid", True, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)

            apLayer = apLayers.Create("Stream", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            ' HYDROID on Stream uses apfmeIgnore. Every field on the output layers must already
            ' exist.
            apField = apFields.Create("HYDROID", ApFieldMustExist.apfmeIgnore, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            ' FlowDirGrid and Stream use apNoOverwrite, and the five layers from here on use
            ' apMustOverwrite.
            apLayer = apLayers.Create("EditPoints", False, ApLayerType.apFeatureLayer, ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            apField = apFields.Create("FEATUREID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            apLayer = apLayers.Create("HydroRiverPoints", False, ApLayerType.apFeatureLayer, ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            apField = apFields.Create("LINKID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            apLayer = apLayers.Create("StrSlpFdr", False, ApLayerType.apRasterLayer, ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)

            apLayer = apLayers.Create("StreamLink", False, ApLayerType.apRasterLayer, ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)

            apLayer = apLayers.Create("DrainageLine", False, ApLayerType.apFeatureLayer, ApLayerCreation.apMustOverwrite, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            ' DrainageLine is the only layer given six fields, all integers: HYDROID, GRIDID,
            ' NEXTDOWNID, FROM_NODE, TO_NODE and FEATUREID.
            apField = apFields.Create("HYDROID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("GRIDID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("NEXTDOWNID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("FROM_NODE", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TO_NODE", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("FEATUREID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            ' Each entry is keyed by a resource string from the program manager, which reads them
            ' to title the layer-selection step, link its help, and find the map and config node.
            dCollection = New dCollection
            dCollection.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            dCollection.Add(ApConfigBasic.getAppPath + ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            dCollection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            ' The value 1 is stored under the apResVerify key.
            dCollection.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            dCollection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            dCollection.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))
            ' The returned collection replaces the request: index 0 holds the resolved ApLayers
            ' and index 1 an ApError, or the whole result is Nothing.
            dCollection = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dCollection)
            If dCollection Is Nothing Then
                sApError = "Problem with input themes.  Operation cancelled!"

                appException = New ApplicationException(sApError)
                Throw appException
            End If
            apLayers = dCollection.GetValue(0)
            If apLayers Is Nothing Then
                ' A resolved set that is Nothing with no ApError attached falls through both
                ' branches, and the method ends without a message.
                errReturned = dCollection.GetValue(1)
                If errReturned IsNot Nothing Then
                    sApError = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel returns ApCancel and exits quietly; any other error code is
                    ' prefixed to the message and thrown.
                    If errReturned.Number <> ApErrorCode.ApCancel Then
                        sApError = errReturned.toString & " " & sApError
                        appException = New ApplicationException(sApError)
                        Throw appException
                    End If
                    Exit Sub
                End If
            Else
                ' An empty resolved set is treated as an input failure rather than run with no
                ' layers.
                If apLayers.Count = 0 Then
                    sApError = "Problem with input layers,Operation cancelled!"

                    appException = New ApplicationException(sApError)
                    Throw appException
                End If

                ' FlowDirWithStreamsWk returns a string in every case, so the status message
                ' covers success, tool failure, and caught exceptions alike.
                rsString = FlowDirWithStreamsWk(apLayers, m_caption)
                If rsString <> "" Then
                    If silent = 0 Then
                        MsgBox(rsString, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Every failure in the wrapper ends here as an information box titled with the method
            ' name.
            MsgBox(ex.Message, MsgBoxStyle.Information, "FlowDirWithStreamsWp")
        End Try
    End Sub

    ''' <summary>
    ''' Needs OnClick to have set m_app and m_activeview, because the progress window, the toolbox
    ''' lookup and the Finally block all use them; every path returns a string instead of throwing.
    ''' </summary>
    Public Function FlowDirWithStreamsWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim rasterStrSlpFdr As ApLayer
        Dim featureEditPoints As ApLayer
        Dim featureStream As ApLayer
        Dim rasterFlowDir As ApLayer
        Dim rasterStreamLink As ApLayer
        Dim featureDrainageLine As ApLayer
        Dim featureHydroRiverPoints As ApLayer

        Dim inRasters As IVariantArray
        Dim tool As IGPTool = Nothing
        Dim gp As GeoProcessor

        Try
            rasterFlowDir = apLayers.GetApLayerByTagName("FlowDirGrid")
            featureStream = apLayers.GetApLayerByTagName("Stream")
            rasterStrSlpFdr = apLayers.GetApLayerByTagName("StrSlpFdr")
            rasterStreamLink = apLayers.GetApLayerByTagName("StreamLink")
            featureEditPoints = apLayers.GetApLayerByTagName("EditPoints")
            featureHydroRiverPoints = apLayers.GetApLayerByTagName("HydroRiverPoints")
            featureDrainageLine = apLayers.GetApLayerByTagName("DrainageLine")

            'Launch the geoprocessing progress window.
            Dim uid As UID = New UIDClass
            uid.Value = "esriGeoprocessingUI.GPCommandLineCmd"
            ' The same command is found twice, once as ICommand to read its Checked state and once
            ' as ICommandItem to run it.
            Dim command As ICommand = m_app.Document.CommandBars.Find(uid, False, False)
            Dim item As ICommandItem = m_app.Document.CommandBars.Find(uid, False, False)
            'if this is true, the window is currently hidden
            If command.Checked = False Then
                ' Running the command when it is unchecked opens the window, so the tool's
                ' messages are visible while it runs.
                item.Execute()
            End If

            inRasters = New VarArray
            ' Each path is TargetLocation, TargetDatasets and Name joined by backslashes. The
            ' GeoProcessor takes its parameters by position, so the order of these seven Add calls
            ' decides which parameter each path fills.
            inRasters.Add(rasterFlowDir.TargetLocation & "\" & rasterFlowDir.TargetDatasets & "\" & rasterFlowDir.Name)
            inRasters.Add(featureStream.TargetLocation & "\" & featureStream.TargetDatasets & "\" & featureStream.Name)
            inRasters.Add(rasterStrSlpFdr.TargetLocation & "\" & rasterStrSlpFdr.TargetDatasets & "\" & rasterStrSlpFdr.Name)
            inRasters.Add(rasterStreamLink.TargetLocation & "\" & rasterStreamLink.TargetDatasets & "\" & rasterStreamLink.Name)
            inRasters.Add(featureEditPoints.TargetLocation & "\" & featureEditPoints.TargetDatasets & "\" & featureEditPoints.Name)
            inRasters.Add(featureHydroRiverPoints.TargetLocation & "\" & featureHydroRiverPoints.TargetDatasets & "\" & featureHydroRiverPoints.Name)
            inRasters.Add(featureDrainageLine.TargetLocation & "\" & featureDrainageLine.TargetDatasets & "\" & featureDrainageLine.Name)

            gp = New GeoProcessor
            Dim toolboxuid As UID = New UIDClass
            toolboxuid.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim pTlbboxEx As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension = _
                 m_app.FindExtensionByCLSID(toolboxuid)

            Dim pTlbbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox = pTlbboxEx.ArcToolbox
            Try

                ' A failed lookup is swallowed and leaves tool as Nothing, which the check below
                ' turns into a message about adding the toolbox.
                tool = pTlbbox.GetToolbyNameString("FlowDirectionWithStreams_archydro")
            Catch ex As Exception

            End Try

            ' If the tool is not present, return an error.
            If tool Is Nothing Then
                Return "Please make sure the Arc Hydro Tools toolbox has been added to the ArcToolbox window."
            End If
            Dim gpResult As IGeoProcessorResult
            Try
                ' The tool runs by its name string; the tool object above serves only to confirm
                ' that the toolbox is loaded.
                gpResult = gp.Execute("FlowDirectionWithStreams_archydro", inRasters, Nothing)
            Catch ex As Exception
                ' An exception from Execute is reported as a plain failure, and its details are
                ' left in the command line window.
                Return "Flow Direction with Streams failed." + vbCrLf + "Check the Command Line Window for additional information."
            End Try

            Dim FlowDirWithStreams As String
            ' Geoprocessing severities are 0 for messages, 1 for warnings and 2 for errors, so a
            ' run with only warnings still counts as a success.
            If gpResult.MaxSeverity < 2 Then
                FlowDirWithStreams = ""
            Else
                FlowDirWithStreams = ApConfigHydro.ReturnGPMessages(gpResult)
            End If

            ' An empty string from ReturnGPMessages is also reported as success, even when the
            ' severity was 2 or more.
            If FlowDirWithStreams = "" Then
                Return "Flow Direction with Streams successfully completed"
            Else
                Return "Flow Direction with Streams failed." + vbCrLf + "Check the Command Line Window for additional information."
            End If

        Catch ex As Exception
            Return ex.ToString
        Finally
            ' This runs on every return path, including the early toolbox and Execute returns, so
            ' the map is always redrawn and the temp-file cleanup is always attempted.
            m_activeview.Refresh()
            ApConfig.apProgMgr.pUtils.try2RemoveTempFiles("", "")
        End Try
    End Function

End Class

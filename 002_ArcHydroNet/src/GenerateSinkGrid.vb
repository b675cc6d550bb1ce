' Converts sink polygons into a raster grid whose cells carry each polygon's HYDROID, as an ArcMap
' command. OnCreate binds the command to the ArcMap application and works out its help topic.
' OnClick checks that the document is saved and that the Spatial Analyst license is available,
' then calls GenerateSinkGridWp. That method declares the HydroDEM, DerangedPoly and SinkLink
' layers, has the framework resolve them, and passes them to GenerateSinkGridWk. The worker
' rasterizes the selected or all ISSINK = 1 polygons using the DEM's analysis environment, saves
' the grid and adds it to the map. The worker reads m_app, m_map, m_activeview and m_mousecursor,
' so OnCreate and OnClick must have run first.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB

Imports System
Imports System.IO
Imports System.Data
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.APWR.ApHydro
Imports ApFramework9

''' <summary>
''' ApCommand: Sink Segmentation command, converts the sink polygons into a sink link grid.

'''This code was generated using the ArcObjects wizard for VB.NET version 9.1 ArcObjects Wizard 1.0
''' </summary>
<ComClass(GenerateSinkGrid.ClassId, GenerateSinkGrid.InterfaceId, GenerateSinkGrid.EventsId)> _
Public Class GenerateSinkGrid
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class in the ArcMap commands component category when the assembly is
    ''' registered for COM, so the command can be placed on ArcMap toolbars.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Removes the category entry on COM unregistration; it mirrors Reg.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Define constants"


    ''' <summary>
    ''' These GUIDs are the command's COM identity used by ComClass; changing them makes ArcMap
    ''' treat it as a different command, so placed toolbar buttons stop resolving.
    ''' </summary>
    Public Const ClassId As String = "0d387b72-a32b-49eb-8bde-a73086470f37"
    Public Const InterfaceId As String = "228634b4-e55f-49ae-bff8-993ea8d7f279"
    Public Const EventsId As String = "5e7d7155-e364-45e4-ad3d-a79f1bfa45f7"
#End Region

#Region "Class member variables"
    ''' <summary>
    ''' m_app and m_doc are set in OnCreate; m_map, m_activeview and m_mousecursor are set in
    ''' OnClick and then used by the worker, including in its Finally block.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor

    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As ApFramework9.ApUtilsGen
    Private m_helpTopic As String

#End Region

#Region "Class constructor"


    ''' <summary>
    ''' Class constructor.
    ''' Standard command items are set here.
    ''' </summary>
    Public Sub New()

        m_utilsGen = New ApUtilsGen

        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

#End Region

#Region "Overridden Class Methods"


    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)


        Try
            ' Only an ArcMap hook is accepted; for any other hook m_app stays Nothing and OnClick
            ' fails on its first line, inside its own handler.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                m_caption = "Sink Segmentation"
                m_category = "ArcHydroNet"
                m_message = "Sink Segmentation"
                m_toolTip = "Sink Segmentation"
                m_name = "Sink Segmentation"


                m_helpFile = ApConfig.helpFileName
                ' The help topic is read from the framework configuration under the "BowlSinks"
                ' function. If it is empty, the caption is used, and spaces become underscores:
                ' "Sink Segmentation" gives "::/ARCHYDRO_rtf/Sink_Segmentation".
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "BowlSinks", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                'replace " " with "_"
                m_helpTopic = "::/" + "ARCHYDRO_rtf/" + Replace(Trim(m_helpTopic), " ", "_")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub


    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()


        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap

            m_activeview = m_map

            Dim bSaveFirst As Boolean


            ' The command stops if the user does not save the document when prompted.
            bSaveFirst = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False)
            If Not bSaveFirst Then Exit Sub

            ' The license is checked before any raster work so the conversion in the worker can
            ' run.
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()
            m_mousecursor = New MouseCursor
            ' This cursor object is created here and set again by the worker, which has no other
            ' source for it.
            m_mousecursor.SetCursor(2)

            GenerateSinkGridWp()
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub
#End Region

#Region "GenerateBowlSink implementation"


    ''' <summary>
    ''' main part to call
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GenerateSinkGridWp(Optional ByVal silent As Integer = 0)

        ' A nonzero silent suppresses only the final result message; failures are still shown by
        ' the Catch below.
        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            'Define Variables

            Dim apLayers As ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim apField As ApFramework9.ApField
            Dim apFields As ApFramework9.ApFields

            Dim dCollection As ApFramework9.dCollection
            Dim sMsg As String

            'Set Variables

            apLayers = New ApFramework9.ApLayers


            ' Layers are registered by tag name. The worker later finds them by the same tags, so
            ' "HydroDEM", "DerangedPoly" and "SinkLink" must match in both methods.
            apLayer = apLayers.Create("HydroDEM", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)


            apLayer = apLayers.Create("DerangedPoly", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)

            'add field if necessary this field is used to map the link to perform terrain vector operation

            apFields = apLayer.Fields
            ' apLayer still refers to DerangedPoly at this point, so both fields attach to the
            ' polygon layer; creating another layer before these lines would move them.
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("ISSINK", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeSmallInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            apLayer = apLayers.Create("SinkLink", False, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            apLayers.Add(apLayer, apLayer.TagName)


            ' The collection carries the layer-dialog settings: title, help file and topic, verify
            ' flag, map name and configuration node. Each is keyed by a framework resource string.
            dCollection = New ApFramework9.dCollection
            dCollection.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            dCollection.Add(ApConfigBasic.getAppPath + ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            dCollection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            dCollection.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            dCollection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            dCollection.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))

            ' The framework returns a collection. Item 0 holds the resolved ApLayers on success;
            ' otherwise item 1 may hold an ApError.
            dCollection = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dCollection)

            If Not TypeOf dCollection Is ApFramework9.dCollection Then


                sMsg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(sMsg)
            End If


            apLayers = dCollection.GetValue(0)
            If Not TypeOf apLayers Is ApFramework9.ApLayers Then
                Dim apError As ApFramework9.ApError
                apError = dCollection.GetValue(1)
                If TypeOf apError Is ApFramework9.ApError Then


                    sMsg = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel ends quietly through Exit Sub; any other error is raised with
                    ' the framework's text prepended.
                    If apError.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        sMsg = apError.toString & " " & sMsg
                        Throw New System.ApplicationException(sMsg)
                    End If
                End If
                Exit Sub
            End If


            If apLayers.Count = 0 Then
                sMsg = "Problem with input layers,Operation cancelled!"
                Throw New System.ApplicationException(sMsg)
            End If

            Dim sMsg2 As String

            'run main part
            sMsg2 = GenerateSinkGridWk(apLayers, m_caption)
            ' An empty result means the user declined to process all features, so there is nothing
            ' to report.
            If Not sMsg2 = "" Then
                If silent = 0 Then
                    MsgBox(sMsg2, MsgBoxStyle.Information, m_caption)
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "GenerateSinkGridWp")
        End Try

    End Sub


    ''' <summary>
    ''' Returns a status string instead of throwing: a success message, an empty string when the
    ''' user cancels, or the exception text on failure. apLayers must contain the three tagged
    ''' layers.
    ''' </summary>
    Public Function GenerateSinkGridWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String

        Try
            'Define the variables:
            Dim dEMLayer As ApFramework9.ApLayer
            Dim SinkLinkLayer As ApFramework9.ApLayer
            Dim AreaLayer As ApFramework9.ApLayer
            Dim isSinkFld As ApFramework9.ApField
            Dim hydroIDFld As ApFramework9.ApField
            Dim sErrMsg As String
            Dim sRasterMsg As String
            Dim nResponse As Long


            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass

            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureCur As IFeatureCursor

            Dim enviro As IRasterAnalysisEnvironment

            Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
            Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset

            dEMLayer = apLayers.GetApLayerByTagName("HydroDEM")
            pRasterLayer = CType(dEMLayer.pLayer, ESRI.ArcGIS.Carto.IRasterLayer)
            pGeoDataset = CType(pRasterLayer.Raster, ESRI.ArcGIS.Geodatabase.IGeoDataset)


            AreaLayer = apLayers.GetApLayerByTagName("DerangedPoly")
            pFeatureLayer = CType(AreaLayer.pLayer, IFeatureLayer)
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Field indexes are refreshed against the real feature class; an ISSINK index of -1 is
            ' later treated as the field being absent.
            AreaLayer.Fields.UpdateFieldsIndex(pFeatureClass) 'update the apfields
            isSinkFld = AreaLayer.Fields.GetApFieldByTagName("ISSINK")
            hydroIDFld = AreaLayer.Fields.GetApFieldByTagName("HYDROID")


            SinkLinkLayer = apLayers.GetApLayerByTagName("SinkLink")

            ' Get selection set of the sink polygons:
            Dim cFeaturesWithSelection As Long
            Dim sinkset As ISelectionSet
            Dim lookAtAll As Boolean
            ' The helper fills the cursor, count, selection set and lookAtAll by reference. A
            ' non-empty message aborts the run before anything is written.
            sErrMsg = m_apConfigHydro.GetSelectionFeatureLayer(pFeatureLayer, pFeatureCur, cFeaturesWithSelection, sinkset, lookAtAll)
            If Not sErrMsg = "" Then
                Return "Could not get the selection set for " & AreaLayer.Name & ",Operation cancelled!"
            End If

            ' lookAtAll marks an empty selection; the user must confirm processing every polygon,
            ' and Cancel returns an empty string.
            If lookAtAll Then
                nResponse = MsgBox("There are no selected features in the layer " & AreaLayer.Name _
                & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OKCancel, m_caption)
                If nResponse = MsgBoxResult.Cancel Then
                    GenerateSinkGridWk = ""
                    Exit Function
                End If
            End If

            Dim dCellSize As Double

            Dim rasterHlp As RasterHelper
            'set the environment settings
            rasterHlp = New RasterHelper
            ' The analysis environment is built from the DEM, so the output grid follows the DEM's
            ' settings rather than the polygons' extent.
            enviro = RasterHelper.SetNewDefaultEnvironment(pGeoDataset, sRasterMsg)
            dCellSize = RasterHelper.GetMeanCellSize(pGeoDataset, sRasterMsg)

            m_mousecursor.SetCursor(2)

            m_app.StatusBar.Message(0) = "Generating sink link grid..."


            Dim sinkLinkGrid As IGeoDataset

            Dim pFeatureClassDesc As IFeatureClassDescriptor
            Dim pQuery As IQueryFilter

            pQuery = New ESRI.ArcGIS.Geodatabase.QueryFilter

            ' Only polygons flagged as sinks are rasterized; with the field named ISSINK the
            ' clause is "ISSINK = 1". Without the field, the filter is dropped and every polygon
            ' in scope is converted.
            If isSinkFld.index <> -1 Then
                pQuery.WhereClause = isSinkFld.Name & " = 1"
            Else : pQuery = Nothing
            End If
            ' HYDROID is the value field, so each output cell holds the HYDROID of the sink
            ' polygon covering it. The source is the whole class or only the saved selection, as
            ' lookAtAll decides.
            pFeatureClassDesc = New FeatureClassDescriptor
            If lookAtAll Then
                pFeatureClassDesc.Create(pFeatureClass, pQuery, hydroIDFld.Name)
            Else
                pFeatureClassDesc.CreateFromSelectionSet(sinkset, pQuery, hydroIDFld.Name)
            End If
            Dim rasterConvHlp As IRasterConvertHelper
            rasterConvHlp = New RasterConvertHelper
            ' The conversion writes a GRID-format raster under the DEM environment;
            ' MakePermanentGrid below then stores it under the output name.
            sinkLinkGrid = rasterConvHlp.ToRaster1(pFeatureClassDesc, "GRID", enviro)

            Dim outGridDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim outputName As String

            ' The location and dataset name are joined with no separator, so the location string
            ' must end with its own path separator.
            outputName = SinkLinkLayer.TargetLocation & SinkLinkLayer.TargetDatasets
            outGridDataset = m_utilsGen.MakePermanentGrid(sinkLinkGrid, outputName, SinkLinkLayer.Name, Nothing, "", Nothing, Nothing)

            ' The grid is added to the map only when a dataset was actually saved.
            If Not outGridDataset Is Nothing Then
                Call m_apConfigHydro.AddRasterDatasetToMap(m_app, outGridDataset, SinkLinkLayer.Name, False, False)
            End If

            ' Only a run over a real selection puts the saved selection set back on the layer, so
            ' the user's selection is kept after the run.
            If Not lookAtAll Then
                ' reset original SelectionSet
                m_apConfigHydro.ReAssignSelectionSet(m_map, pFeatureLayer, sinkset)
            End If

            GenerateSinkGridWk = "Sink Segmentation successfully completed!"
        Catch ex As Exception
            GenerateSinkGridWk = ex.ToString
        Finally
            ' Runs on success, cancel and failure alike: the view is redrawn and the framework is
            ' asked to remove temporary files.
            m_activeview.Refresh()

            Call ApConfig.apProgMgr.pUtils.try2RemoveTempFiles("", "")
        End Try
    End Function


#End Region

End Class

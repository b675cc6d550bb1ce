' Adjusts flow direction inside lakes that touch streams and writes the result as a new raster
' layer in ArcMap. OnCreate sets the caption and help topic when the host is ArcMap. OnClick
' refreshes the document and map, requires a saved document and a Spatial Analyst license, then
' calls BowlingSinksWp. BowlingSinksWp lists the layers it needs, has the framework resolve them,
' and passes them to BowlingSinksWk. BowlingSinksWk turns the lakes into a raster, grows them by
' one cell, and asks ApFunctions for a bowled flow direction limited to that area. It then merges
' that result into the original grid and saves it. The shared default raster analysis mask is
' changed partway through and is restored in the Finally block, so later raster operations do not
' inherit it.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.COMSupport
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.BaseClasses

Imports ApFramework9
Imports ESRI.APWR.ApHydro

Imports ESRI.APWR.ApHydro.ApCollection
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute gives this command its COM identity from the three GUID constants below,
''' so changing them changes the identity under which it is registered.
''' </summary>
<ComClass(BowlingSinksWithLine.ClassId, BowlingSinksWithLine.InterfaceId, BowlingSinksWithLine.EventsId)> _
Public Class BowlingSinksWithLine
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "21F53C66-D3B4-4508-8B22-26CAB38050F8"
    Public Const InterfaceId As String = "B29CDD82-91AA-47A2-8185-D5B5C71ABC08"
    Public Const EventsId As String = "71E9D43B-3280-445A-94A2-4A41F2F36BF8"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and adds the class to the MxCommands category so ArcMap can
    ''' list it as a command; Unreg removes that entry.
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

#Region "Class Constructor"
    ''' <summary>
    ''' m_doc, m_map and m_activeview are reloaded on every click; BowlingSinksWk refreshes
    ''' m_activeview in its Finally block, so OnClick must set it before any work runs.
    ''' </summary>
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeview As IActiveView
    Dim m_mousecursor As IMouseCursor
    Dim m_apConfigHydro As ApConfigHydro
    Dim m_utilsGen As New ApUtilsGen
    Dim m_helpTopic As String

    Public Sub New()
        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub
#End Region

#Region "Class Implementations"

    ''' <summary>
    ''' Create
    ''' </summary>
    ''' <remarks>Overriding the Oncreate() Sub</remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            ' The fields are set only when the hook is an ArcMap application; otherwise m_app
            ' stays Nothing, and OnClick fails on m_app.Document and reports it through its own
            ' Catch.
            If TypeOf hook Is IMxApplication Then        ' If the component is in the com category of MxCommands (if it can run in ArcGIS)
                m_app = hook
                m_doc = m_app.Document
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                'set tool properties 
                m_caption = "Adjust Flow Direction in Lakes"
                m_category = "ArcHydroNet"
                m_message = "Adjust Flow Direction in Lakes"
                m_toolTip = "Adjust Flow Direction in Lakes"
                m_name = "Adjust Flow Direction in Lakes"
                m_helpFile = ApConfig.helpFileName
                m_helpID = 201
                ' The help topic is looked up under the "BowlLakes" parameter, falls back to the
                ' caption when empty, and has its spaces replaced, e.g. "Adjust Flow Direction in
                ' Lakes" becomes "::/ARCHYDRO_rtf/Adjust_Flow_Direction_in_Lakes".
                m_helpTopic = apProgMgr.GetFunctionParam(configNodeName(""), "BowlLakes", apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub
    ''' <summary>
    ''' OnClick
    ''' </summary>
    Public Overrides Sub OnClick()
        Try

            ' The document and focus map are read again on each click because the user can switch
            ' data frames between clicks.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            'make sure doc is saved
            If apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", _
                                          m_caption, False) = False Then Exit Sub

            ' The license check runs before any raster operation; if it throws, the Catch below
            ' reports it and nothing is processed.
            apProgMgr.pUtils.CheckSpatialAnalystLicense()

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' A silent value of 0 means the final result text is shown in a message box.
            BowlingSinksWp(0)

        Catch ex As Exception
            ShowMsg("ApCommand activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

#End Region

#Region "Workspace"
    ''' <summary>
    ''' A nonzero silent value suppresses only the final result message; exceptions are still shown
    ''' by the Catch at the end.
    ''' </summary>
    Private Sub BowlingSinksWp(ByVal silent As Integer)
        Try

            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim apLayers As ApLayers
            apLayers = New ApLayers
            Dim apFields As ApFields
            Dim apLayer As ApLayer

            ' These tag names must match the GetApLayerByTagName calls in BowlingSinksWk.
            ' FlowDirGrid and Lake use apNoOverwrite, BowlFlowDir uses apMustOverwrite as the
            ' output, and Stream uses apMustAppendToFC.
            apLayer = apLayers.Create("FlowDirGrid", True, ApLayerType.apRasterLayer, ApLayerCreation.apNoOverwrite)
            apLayers.Add(apLayer)
            apLayer = apLayers.Create("BowlFlowDir", False, ApLayerType.apRasterLayer, ApLayerCreation.apMustOverwrite)
            apLayers.Add(apLayer)

            apLayer = apLayers.Create("Lake", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
            apLayers.Add(apLayer)

            apLayer = apLayers.Create("Stream", True, ApLayerType.apFeatureLayer, ApLayerCreation.apMustAppendToFC, , esriGeometryType.esriGeometryPolyline)
            apLayers.Add(apLayer)
            apFields = apLayer.Fields

            Dim frmp As dCollection
            frmp = New dCollection

            ' frmp is a keyed parameter collection whose keys come from resource strings; the
            ' framework reads the title, help, map name and config node from it.
            frmp.Add(m_caption, apProgMgr.GetResString(ApKeyConstants.apResTitle))
            'locate help file
            frmp.Add(getAppPath() & helpFileName, apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            frmp.Add(m_helpTopic, apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))

            frmp.Add(1, apProgMgr.GetResString(ApKeyConstants.apResVerify)) ' set use selected maximumpages

            ' Use Current map as default dataFrame
            With m_map
                frmp.Add(.Name, apProgMgr.GetResString(ApKeyConstants.apResMapName))
            End With

            frmp.Add(configNodeName("ArcHydroTools.xml"), apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName)) ' set param value and key

            ' Judging by the reads below, the returned collection holds the resolved ApLayers at
            ' index 0 and an ApError at index 1.
            frmp = apProgMgr.GetApLayersByCollection(apLayers, frmp)

            If frmp Is Nothing Then
                Dim msg As String = "Problem with input themes.  Operation cancelled!"
                Dim myEx As New ApplicationException(msg)
                Throw myEx
            End If

            ' make sure we return something in the collection
            apLayers = frmp.GetValue(0)
            ' When no layers come back, a user cancel exits quietly, and any other error is thrown
            ' with its text in front of the message. If both values are Nothing, the method ends
            ' without any message.
            If apLayers Is Nothing Then
                Dim apError As ApError
                apError = frmp.GetValue(1)
                If apError IsNot Nothing Then
                    '' something went wrong
                    Dim msg As String = "Problem with input themes.  Operation cancelled!"
                    If apError.Number <> ApErrorCode.ApCancel Then
                        msg = apError.toString & " " & msg
                        Dim myEx As New ApplicationException(msg)
                        Throw myEx
                    Else
                        Exit Sub
                    End If
                End If
            Else

                If apLayers.Count = 0 Then
                    Dim msg As String = "Problem with input layers,Operation cancelled!"
                    Dim myEx As New ApplicationException(msg)
                    Throw myEx
                End If
                ' BowlingSinksWk reports Try-block failures through its return value, so the
                ' result is the success text, an empty string when the user cancels, or the
                ' exception text.
                Dim errStr As String = BowlingSinksWk(apLayers, m_caption)
                If errStr <> "" Then
                    If silent = 0 Then MsgBox(errStr, MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, m_caption)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "BowlingSinksWp")
        End Try
    End Sub
    ''' <summary>
    ''' Returns a status string instead of raising, so the caller decides whether to display it.
    ''' </summary>
    Public Function BowlingSinksWk(ByVal apLayers As ApLayers, ByVal title As String) As String

        Dim flwDirGrid As IGeoDataset
        Dim rasterEnvironSetting As IRasterAnalysisEnvironment
        Dim featureCursor As IFeatureCursor
        Try
            '' Get dem surface layer
            Dim apLayer As ApLayer
            Dim flwDirLayer As IRasterLayer
            ' pLayer is assigned to IRasterLayer and later to IFeatureLayer through late binding,
            ' so a layer of the wrong kind throws and comes back as exception text.
            apLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            flwDirLayer = apLayer.pLayer
            flwDirGrid = flwDirLayer.Raster
            '' Get the mask layer
            Dim bowlFlwDirLayer As ApLayer
            bowlFlwDirLayer = apLayers.GetApLayerByTagName("BowlFlowDir")

            Dim lakeLayer As ApLayer
            lakeLayer = apLayers.GetApLayerByTagName("Lake")
            Dim lakeFeatureLayer As IFeatureLayer
            lakeFeatureLayer = lakeLayer.pLayer
            Dim lakeFClass As IFeatureClass
            lakeFClass = lakeFeatureLayer.FeatureClass
            ' Field indexes are refreshed against the actual feature classes before the layers are
            ' used.
            lakeLayer.Fields.UpdateFieldsIndex(lakeFClass)

            Dim streamLayer As ApLayer
            streamLayer = apLayers.GetApLayerByTagName("Stream")
            Dim streamFeatureLayer As IFeatureLayer
            streamFeatureLayer = streamLayer.pLayer
            Dim streamFClass As IFeatureClass
            streamFClass = streamFeatureLayer.FeatureClass
            streamLayer.Fields.UpdateFieldsIndex(streamFClass)
            '' Get the workspace
            Dim ds As IDataset = CType(streamFClass, IDataset)
            Dim ws As IWorkspace = ds.Workspace

            Dim returnStr As String
            ' A select-by-location with INTERSECT is run by layer name (lakes against streams)
            ' before the lake selection is read on the next line.
            m_apConfigHydro.SelectFeaturesByLocationGP(m_app, lakeFeatureLayer.Name, streamFeatureLayer.Name, "INTERSECT", returnStr)
            Dim count As Long
            Dim lakeSelSet As ISelectionSet
            Dim IsSelectionSetEmpty As Boolean
            Dim selectionStr As String
            ' A non-empty return string means failure; the call also fills featureCursor, count,
            ' lakeSelSet and the empty flag, and the cursor is released in Finally.
            selectionStr = m_apConfigHydro.GetSelectionFeatureLayer(lakeFeatureLayer, featureCursor, count, lakeSelSet, IsSelectionSetEmpty)

            If selectionStr <> "" Then
                BowlingSinksWk = "Could not get the selection set for " & lakeLayer.Name & ",Operation cancelled!"
                Exit Function
            End If

            ' With no selection, OK processes every lake; Cancel makes MsgBox return 2, and the
            ' empty return string makes the caller show nothing.
            If IsSelectionSetEmpty = True Then
                Dim msgBoxReturn As Integer
                msgBoxReturn = MsgBox("There are no selected features in the layer " & lakeLayer.Name & "." _
                                        + vbCrLf + "Do you want to process all the features?", vbOKCancel, m_caption)

                '' if pressed cancel, returns 2
                If msgBoxReturn = 2 Then
                    '' need to exit sub
                    BowlingSinksWk = ""
                    Exit Function
                End If
            End If

            Dim apRasterHelper As RasterHelper
            apRasterHelper = New RasterHelper

            Dim rasterMsg As String
            ' The default analysis environment is built from the flow direction grid; ToRaster1
            ' and the later operations run under this environment.
            rasterEnvironSetting = RasterHelper.SetNewDefaultEnvironment(flwDirGrid, rasterMsg)

            Dim cellsize As Double
            cellsize = RasterHelper.GetMeanCellSize(flwDirGrid, rasterMsg)

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Bowling lakes with stream..."

            Dim lakeDescriptor As IFeatureClassDescriptor
            lakeDescriptor = New FeatureClassDescriptor
            ' With no selection the whole lake class is used, otherwise only the selection set;
            ' the OID field is the value field, so each lake gets its own cell value.
            If IsSelectionSetEmpty = True Then
                lakeDescriptor.Create(lakeFClass, Nothing, lakeFClass.OIDFieldName)
            Else
                lakeDescriptor.CreateFromSelectionSet(lakeSelSet, Nothing, lakeFClass.OIDFieldName)
            End If
            Dim rstSink As IGeoDataset
            Dim convertHelper As IRasterConvertHelper = New RasterConvertHelper
            rstSink = convertHelper.ToRaster1(lakeDescriptor, "GRID", rasterEnvironSetting)


            '' Expand some cells from the seed grids
            Dim reclassOp As IReclassOp
            reclassOp = New RasterReclassOp
            Dim sliceLayer As IGeoDataset
            ' Slicing into one equal-interval zone gives every lake cell the same value, e.g.
            ' lakes with OIDs 3, 17 and 42 all become zone 1, which is the value expanded next.
            sliceLayer = reclassOp.Slice(rstSink, esriGeoAnalysisSliceEnum.esriGeoAnalysisSliceEqualInterval, 1)

            Dim vObjArray() As Integer
            ReDim vObjArray(0)

            Dim generealOp As IGeneralizeOp
            generealOp = New RasterGeneralizeOp

            '' can also specify to expand more cells

            vObjArray(0) = 1

            Dim vObj
            vObj = vObjArray
            Dim expandGrid As IGeoDataset
            ' Expand grows zone 1 by one cell in every direction, putting a one-cell ring around
            ' each lake; the zone list is passed as an untyped array for the COM call.
            expandGrid = generealOp.Expand(sliceLayer, 1, vObj)

            ' Despite its name, this descriptor is built from the stream class with OID values; it
            ' feeds both the bowling call and the IsNull test below.
            Dim lakefcDescriptor As IFeatureClassDescriptor
            lakefcDescriptor = New FeatureClassDescriptor
            lakefcDescriptor.Create(streamFClass, Nothing, streamFClass.OIDFieldName)

            ' The mask is set to the expanded lakes and made the default, so the bowling
            ' calculation is limited to that area; it must be switched back before the merge, or
            ' the merge would be clipped too.
            rasterEnvironSetting.Mask = expandGrid
            rasterEnvironSetting.SetAsNewDefaultEnvironment()

            Dim bowledFDGrid As IGeoDataset

            bowledFDGrid = ApFunctions.ReturnFlowDirectionBowlWithLine(m_app, lakefcDescriptor, expandGrid, apProgMgr.iProgDebug)


            rasterEnvironSetting.Mask = flwDirGrid
            rasterEnvironSetting.SetAsNewDefaultEnvironment()
            '' replace the bowling sink with the subcatchment
            Dim logicalOp As ILogicalOp
            Dim rasterCondOp As IConditionalOp
            Dim condGeo As IGeoDataset
            Dim condGeo2 As IGeoDataset
            logicalOp = New RasterMathOps
            rasterCondOp = New RasterConditionalOp
            condGeo = logicalOp.IsNull(expandGrid)
            ' Outside the expanded lakes (NoData in expandGrid) the original direction is kept;
            ' inside them the bowled direction is used.
            condGeo2 = rasterCondOp.Con(condGeo, flwDirGrid, bowledFDGrid)

            Dim condGeo3 As IGeoDataset
            condGeo3 = logicalOp.IsNull(lakefcDescriptor)
            Dim condGeo4 As IGeoDataset
            ' Where there is no stream cell the merged grid is used; on stream cells the original
            ' flow direction is kept.
            condGeo4 = rasterCondOp.Con(condGeo3, condGeo2, flwDirGrid)

            Dim mathOp As IMathOp
            mathOp = New RasterMathOps
            ' Int truncates the result to integer cell values before it is saved.
            condGeo4 = mathOp.Int(condGeo4)

            ' In debug mode each intermediate raster is added to the map under a label, for
            ' inspection.
            If apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer(m_app, rstSink, "sinkGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, sliceLayer, "sinkSlice", True, True)
                m_utilsGen.AddRasterLayer(m_app, expandGrid, "sinkExpand", True, True)
                m_utilsGen.AddRasterLayer(m_app, bowledFDGrid, "flowDir128", True, True)
                m_utilsGen.AddRasterLayer(m_app, condGeo, "condGeo2", True, True)
                m_utilsGen.AddRasterLayer(m_app, condGeo2, "flowDirBowl", True, True)

                m_utilsGen.AddRasterLayer(m_app, condGeo3, "condGeo3", True, True)
                m_utilsGen.AddRasterLayer(m_app, condGeo4, "flowDirFinal", True, True)

            End If

            Dim destLoc As String
            ' The output path is the target location joined directly with the target dataset name.
            destLoc = bowlFlwDirLayer.TargetLocation & bowlFlwDirLayer.TargetDatasets

            Dim newDs As ESRI.ArcGIS.Geodatabase.IRasterDataset
            newDs = m_utilsGen.MakePermanentGrid(condGeo4, destLoc, bowlFlwDirLayer.Name)

            ' When MakePermanentGrid returns Nothing, no layer is added, but the success text
            ' below is still returned.
            If newDs IsNot Nothing Then
                m_apConfigHydro.AddRasterDatasetToMap(m_app, newDs, bowlFlwDirLayer.Name, False, False)
            End If

            ' The lake selection captured earlier is reapplied only when there was one.
            If IsSelectionSetEmpty = False Then
                m_apConfigHydro.ReAssignSelectionSet(m_map, lakeFeatureLayer, lakeSelSet)
            End If

            BowlingSinksWk = "Adjust Flow Direction in Lakes successfully completed!"


        Catch ex As Exception
            ' ToString returns the full exception text, stack trace included, and this is what the
            ' caller shows.
            BowlingSinksWk = ex.ToString
        Finally
            ' Cleanup runs on success, cancel and failure: the view is refreshed, the cursor is
            ' released, the mask is reset to the flow direction grid and made the default again,
            ' and temporary files are removed.
            m_activeview.Refresh()
            If featureCursor IsNot Nothing Then
                ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            If rasterEnvironSetting IsNot Nothing Then
                rasterEnvironSetting.Mask = flwDirGrid
                rasterEnvironSetting.SetAsNewDefaultEnvironment()
                ReleaseComObject(rasterEnvironSetting)
                rasterEnvironSetting = Nothing
            End If
            apProgMgr.pUtils.try2RemoveTempFiles()
        End Try
    End Function


#End Region

End Class

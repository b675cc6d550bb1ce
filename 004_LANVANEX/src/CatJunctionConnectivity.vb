' Adds an ArcMap command that records which hydro junctions lie inside each drainage area, writing
' one row per contained junction into a connectivity table. OnCreate binds the command to the
' ArcMap application, and OnClick captures the focus map and hands off to
' CatJunctionConnectivityWp. That method describes the required layers and fields and asks the
' ApFramework9 program manager to resolve them. CatJunctionConnectivityWk then does the spatial
' matching inside an edit session and returns summary or error text, which the caller shows unless
' silent. OnCreate must run before OnClick, because OnClick reads the application reference that
' OnCreate stores.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ApFramework9
Imports ESRI.ArcGIS.Framework

''' <summary>
''' The three GUIDs below give the command fixed COM identities, so ArcMap can create it by class
''' id.
''' </summary>
<ComClass(CatJunctionConnectivity.ClassId, CatJunctionConnectivity.InterfaceId, CatJunctionConnectivity.EventsId)> _
Public Class CatJunctionConnectivity : Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Changing these values makes ArcMap treat the command as a different component from the one
    ''' already registered.
    ''' </summary>
    Public Const ClassId As String = "FE0F1588-5E13-4ABF-8773-D0837EA1FC56"
    Public Const InterfaceId As String = "83C006D2-2634-40B2-AA33-002EAC95D963"
    Public Const EventsId As String = "19954E6B-A1A6-422F-A2B8-1B1C9508BA00"
#End Region

    ''' <summary>
    ''' These are set in OnCreate and OnClick; the map and mouse cursor are refreshed on every
    ''' click.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass()
    ''' <summary>
    ''' Holds the caption until OnCreate rewrites it into a help path.
    ''' </summary>
    Private m_helpTopic As String

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Registers the class under the ArcMap commands category so it can be added to toolbars.
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Sets the BaseCommand display fields; m_helpTopic copies the caption so OnCreate can derive
    ''' the topic path from it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Drainage Area Junction Connectivity"
            m_category = "LANVANEX"
            m_message = "Drainage Area Junction Connectivity"
            m_toolTip = "Drainage Area Junction Connectivity"
            m_name = "DAJunctionConnectivity"
            m_helpTopic = m_caption
            m_helpID = 205

        Catch ex As Exception

            MsgBox("CatJunctionConnectivity construction failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ' Only ArcMap hooks initialise the fields; with any other hook they stay Nothing, and
            ' OnClick then fails inside its own handler.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_doc = m_app.Document
                m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                ' Example: "Drainage Area Junction Connectivity" becomes
                ' "::/ARCHYDRO_rtf/Drainage_Area_Junction_Connectivity".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
        Catch ex As Exception

            ApConfigG.ShowMsg("DAJunctionConnectivity creation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The document is read again on each click because the open document can change after
            ' OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap

            m_activeView = m_map
            m_mouseCursor = New MouseCursor
            CatJunctionConnectivityWp()

        Catch ex As Exception
            ApConfigG.ShowMsg("DAJunctionConnectivity activation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            ' Always enabled; problems with missing layers surface only when the command runs.
            Return True

        End Get
    End Property


    ''' <summary>
    ''' A silent value of 0 shows the result text in a message box, and any other value suppresses
    ''' it.
    ''' </summary>
    Private Sub CatJunctionConnectivityWp(Optional ByVal silent As Integer = 0)
        Try
            ' Every layer lookup below goes through the program manager, so nothing can proceed
            ' without it.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim newHydroJunctionLayer As ApFramework9.ApLayer
            Dim newDrainageAreaLayer As ApFramework9.ApLayer
            Dim apLayers As ApFramework9.ApLayers
            Dim newApLayers As ApFramework9.ApLayers
            Dim resultDic As ApFramework9.dCollection

            ' Builds the request by tag name: two input feature layers, each needing a HYDROID
            ' field.
            apLayers = New ApFramework9.ApLayers
            newHydroJunctionLayer = apLayers.Create("HydroJunction", True)
            Dim apFields As ApFramework9.ApFields
            apFields = newHydroJunctionLayer.Fields
            Dim apField As ApFramework9.ApField
            apField = apFields.Create("HYDROID")
            apFields.Add(apField, apField.TagName)
            apLayers.Add(newHydroJunctionLayer, newHydroJunctionLayer.TagName)

            newDrainageAreaLayer = apLayers.Create("DrainageArea", True)
            apFields = newDrainageAreaLayer.Fields
            apField = apFields.Create("HYDROID")
            apFields.Add(apField, apField.TagName)
            apLayers.Add(newDrainageAreaLayer, newDrainageAreaLayer.TagName)

            ' The variable is reused for the output table spec, marked apMustOverwrite, whose two
            ' integer fields are added if they do not exist.
            newDrainageAreaLayer = apLayers.Create("DAJnConn", False, ApLayerType.apTableLayer, ApLayerCreation.apMustOverwrite, Nothing, _
            esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "")

            apFields = newDrainageAreaLayer.Fields
            apField = apFields.Create("FEATUREID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("JUNCTIONID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(newDrainageAreaLayer, newDrainageAreaLayer.TagName)
            Dim ApLayerDic As ApFramework9.dCollection
            ' Run parameters are keyed by resource strings from the program manager; 0 is the
            ' value stored under the verify key.
            ApLayerDic = New ApFramework9.dCollection
            ApLayerDic.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))

            ApLayerDic.Add(ApConfigG.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            ApLayerDic.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            ApLayerDic.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))

            ApLayerDic.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            ApLayerDic.Add(ApConfig.configNodeName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' The result holds the resolved layers at index 0 and an error object at index 1.
            resultDic = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, ApLayerDic)
            newApLayers = resultDic.GetValue(0)
            ' If both the layers and the error are Nothing, the method ends without any message.
            If newApLayers Is Nothing Then

                Dim apErr As ApFramework9.ApError
                apErr = resultDic.GetValue(1)
                If Not apErr Is Nothing Then
                    Dim errorString As String = "Problem with input themes.  Operation cancelled!"

                    ' A user cancel exits quietly, and other errors are prefixed to the message.
                    If apErr.Number <> ApErrorCode.ApCancel Then
                        errorString = apErr.toString & " " & errorString
                        ApConfigG.ShowMessage(errorString, "")
                    End If
                    Exit Sub
                End If
            Else
                If newApLayers.Count = 0 Then
                    Dim errorString As String = "Problem with input layers,Operation cancelled!"

                    ApConfigG.ShowMessage(errorString, "")
                    Exit Sub
                End If
                Dim ResultString As String
                ResultString = CatJunctionConnectivityWk(newApLayers, m_caption)
                If silent = 0 AndAlso ResultString <> "" Then
                    MsgBox(ResultString, MsgBoxStyle.Information, m_caption)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "DAJunctionConnectivity")
        End Try
    End Sub


    ''' <summary>
    ''' Expects layers tagged HydroJunction, DrainageArea and DAJnConn, and returns text rather than
    ''' throwing, including on failure.
    ''' </summary>
    Public Function CatJunctionConnectivityWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        Dim hydroJunctionLayer As ApFramework9.ApLayer
        Dim drainageAreaLayer As ApFramework9.ApLayer
        Dim drainageAreaConnectLayer As ApFramework9.ApLayer
        Dim drainageAreaConnectTable As ITable
        Dim hydroJunctionFC As IFeatureClass
        Dim drainageAreaFC As IFeatureClass
        Dim hydroJunctionFeature As IFeature
        Dim hydroJunctionCursor As IFeatureCursor = Nothing
        Dim spatialJnCursor As IFeatureCursor = Nothing
        Dim spatialFeature As IFeature
        Dim hydroidField As ApFramework9.ApField
        Dim featureIDField As ApFramework9.ApField
        Dim connectFeatureIdField As ApFramework9.ApField
        Dim junctionIdField As ApFramework9.ApField

        ' spatialCount totals the rows written, numberOfRecords counts rows since the last save,
        ' and startedEditing tells the Finally block whether an edit session may need closing.
        Dim spatialCount As Long
        Dim countSpatialFeatures As Long
        Dim numberOfRecords As Long
        Dim startedEditing As Boolean = False

        Try

            hydroJunctionLayer = apLayers.GetApLayerByTagName("HydroJunction")
            hydroJunctionFC = DirectCast(hydroJunctionLayer.pLayer, IFeatureLayer).FeatureClass
            ' Refreshes the field indexes against the real feature class; the index values read in
            ' the loop depend on this.
            hydroJunctionLayer.Fields.UpdateFieldsIndex2(hydroJunctionFC)
            drainageAreaLayer = apLayers.GetApLayerByTagName("DrainageArea")
            drainageAreaFC = DirectCast(drainageAreaLayer.pLayer, IFeatureLayer).FeatureClass
            drainageAreaLayer.Fields.UpdateFieldsIndex2(drainageAreaFC)

            drainageAreaConnectLayer = apLayers.GetApLayerByTagName("DAJnConn")
            drainageAreaConnectTable = drainageAreaConnectLayer.pTable
            Dim aplayetDS As IDataset = CType(drainageAreaConnectTable, IDataset)
            Dim aplayetWs As IWorkspace = aplayetDS.Workspace
            ' The output table is registered as versioned before the edit session on its workspace
            ' starts.
            m_utilsGen.Try2RegisterAsVersioned(aplayetDS, True)

            hydroidField = hydroJunctionLayer.Fields.GetApFieldByTagName("HYDROID")

            featureIDField = drainageAreaLayer.Fields.GetApFieldByTagName("HYDROID")

            connectFeatureIdField = drainageAreaConnectLayer.Fields.GetApFieldByTagName("FEATUREID")
            junctionIdField = drainageAreaConnectLayer.Fields.GetApFieldByTagName("JUNCTIONID")

            ' This cursor walks drainage area features, so hydroJunctionFeature holds a drainage
            ' area throughout the loop.
            hydroJunctionCursor = drainageAreaFC.Search(Nothing, False)
            hydroJunctionFeature = hydroJunctionCursor.NextFeature
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Establishing Drainage Area Junction Connectivity"
            ApConfig.Editor.StartEditing(aplayetWs)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            While Not hydroJunctionFeature Is Nothing
                ' Finds the junctions whose geometry the current drainage area contains, using a
                ' copy of the area's shape.
                spatialJnCursor = m_apConfigLANVANEX.SpatialQuery(hydroJunctionFC, hydroJunctionFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, countSpatialFeatures)
                spatialFeature = spatialJnCursor.NextFeature
                While Not spatialFeature Is Nothing
                    Dim row As IRow = drainageAreaConnectTable.CreateRow
                    ' Example: a drainage area with HYDROID 12 that contains junctions 40 and 41
                    ' yields two rows, (12, 40) and (12, 41).
                    row.Value(connectFeatureIdField.index) = hydroJunctionFeature.Value(featureIDField.index)
                    row.Value(junctionIdField.index) = spatialFeature.Value(hydroidField.index)
                    row.Store()
                    spatialCount = spatialCount + 1
                    numberOfRecords = numberOfRecords + 1
                    spatialFeature = spatialJnCursor.NextFeature()
                End While
                If Not spatialJnCursor Is Nothing Then
                    ' Each per-area cursor is released right away so COM cursors do not pile up
                    ' across thousands of areas.
                    Runtime.InteropServices.Marshal.ReleaseComObject(spatialJnCursor)
                    spatialJnCursor = Nothing
                End If

                ' Edits are saved in batches. The check runs only after a whole area is processed,
                ' so a batch can pass 5000: for example, 4998 rows plus an area with 3 junctions
                ' saves 5001.
                If numberOfRecords >= 5000 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(aplayetWs)
                    ApConfig.Editor.StartOperation()
                    numberOfRecords = 0
                End If
                hydroJunctionFeature = hydroJunctionCursor.NextFeature
            End While
            If Not hydroJunctionCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(hydroJunctionCursor)
                hydroJunctionCursor = Nothing
            End If
            ' Closes the last operation and saves whatever remains of the final batch.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            ' The count covers every row written across all batches.
            CatJunctionConnectivityWk = CType(spatialCount, String) & " connectivity established between Drainage Areas and HydroJunctions!"

        Catch ex As Exception

            ' Returns the full exception text; batches already saved stay in the table.
            CatJunctionConnectivityWk = ex.ToString


        Finally

            If Not hydroJunctionCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(hydroJunctionCursor)
                hydroJunctionCursor = Nothing
            End If
            If Not spatialJnCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(spatialJnCursor)
                spatialJnCursor = Nothing
            End If
            ' Runs only if editing is still active after a failure, and discards just the unsaved
            ' batch.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' Forces collection so COM objects that were not released explicitly are freed
            ' promptly.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        End Try
    End Function

End Class

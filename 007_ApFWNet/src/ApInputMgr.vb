' Checks and prepares the output dataset for one framework layer before processing, based on the
' layer's creation mode. VerifyOutput first looks the dataset up by name. If it exists, it is
' attached to the active map, emptied for the overwrite modes and its fields are checked. If it is
' missing and the mode requires it, a shapefile, feature class or table is created in the layer's
' target workspace. Every path ends at one exit label that returns True when the output can be
' used.
Imports ESRI.ArcGIS.Geodatabase

Public Class ApInputMgr


#Region "Class Data"
  Public Const K_USEDESC As String = "USEDESC"
  ''' <summary>
  ''' Inside VerifyOutput this shared field is hidden by a local variable of the same name, which
  ''' collects the helper messages.
  ''' </summary>
  Public Shared s As String
#End Region '"Class Data"

#Region "Verification Methods"
  Public Shared Function VerifyOutput(ByVal oApLayer As ApFramework9.ApLayer, _
                                      ByVal pProcessor As ApInputProcessor, _
                                      ByVal sConfig As String, _
                                      ByVal pUtils As ApFramework9.ApUtilsGen, _
                                      Optional ByVal MapName As String = "", _
                                      Optional ByVal pSchemaWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing) As Boolean

    Dim pProgWorkMgr As ApFramework9.ApProgWorkMgr = ApConfig.apProgMgr
    Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
    Dim s As String
    Dim bIsOutputOK As Boolean
    Dim iStandAloneError As Integer, bRetVal As Boolean
    Dim pApp As ESRI.ArcGIS.Framework.IApplication = ApConfig.pApp
    Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IDataset
    Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
    Dim pLayer As ESRI.ArcGIS.Carto.ILayer
    Dim pMap As ESRI.ArcGIS.Carto.IMap = ApConfig.pMap()
    ' When no map name is given, the active map's name is used, and it also selects the configured
    ' vector location later.
    If MapName = "" Then MapName = pMap.Name
    Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
    Dim pTableColl As ESRI.ArcGIS.Carto.ITableCollection
    Dim sLocation As String

    Dim sMap As String = ApConfig.GetXMLMapName(MapName)

    Try
      bRetVal = True

      ' Raster layers are searched as raster datasets. Every other layer type, table layers
      ' included, is searched as a feature class.
      If oApLayer.LayerType = ApFramework9.ApLayerType.apRasterLayer Then
        pGeoDataset = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, oApLayer.TargetDatasets, oApLayer.Name, esriDatasetType.esriDTRasterDataset, pWorkspace)
      Else
        pGeoDataset = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, oApLayer.TargetDatasets, oApLayer.Name, esriDatasetType.esriDTFeatureClass, pWorkspace)
      End If

      ' In prompt mode an existing dataset stops verification with a message, so the user can pick
      ' another name.
      If (Not (pGeoDataset Is Nothing)) AndAlso (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apCanPrompt) Then
        MsgBox(pGeoDataset.Name + " already exists for Layer " + oApLayer.TagName + "(" + oApLayer.Alias + "). Select a different name before continuing.", 0, "ApFramework9: Verify Output")
        bRetVal = False
        GoTo VerifyOutputExit
      End If
      ' In no-overwrite mode nothing is created or attached. The result is True only when no
      ' dataset of that name exists yet.
      If (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apNoOverwrite) Or (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apNoOverwrite) Then
        If Not (pGeoDataset Is Nothing) Then      ' If the user has selected to create it, then you need to delete this
          bRetVal = False
        Else
          bRetVal = True
        End If
        GoTo VerifyOutputExit
      End If
      ' An existing dataset is accepted only in the overwrite, append and remove-records modes.
      ' Any other mode falls through to False.
      If Not (pGeoDataset Is Nothing) Then        ' An existing table
        If (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apMustOverwrite) _
              Or (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apMustAppendToTable) _
              Or (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apMustRemoveRecordsFromFC) _
              Or (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apCanAppendToFC) Then    ' Outputs already existing, possibly

          ' A layer already on the map, matched by dataset name, is reused. Otherwise the dataset
          ' is wrapped in a new feature layer named by its alias (or its name if the alias is
          ' empty), or added as a standalone table. Other layer types, such as raster, return
          ' False.
          pLayer = pUtils.GetpLayerByDatasetName(pMap, pGeoDataset.Name, "")
          If pLayer Is Nothing Then
            If oApLayer.LayerType = ApFramework9.ApLayerType.apFeatureLayer Then
              pFeatureLayer = New ESRI.ArcGIS.Carto.FeatureLayer          ' New add method: If it is not servering a map, then add it to the map
              pFeatureLayer.FeatureClass = pGeoDataset
              pLayer = pFeatureLayer
              pLayer.Name = IIf(oApLayer.Alias <> "", oApLayer.Alias, oApLayer.Name)
              pMap.AddLayer(pLayer)
              oApLayer.pLayer = pLayer
              bRetVal = True
            ElseIf oApLayer.LayerType = ApFramework9.ApLayerType.apTableLayer Then
              pTableColl = pMap
              pTable = pGeoDataset
              pTableColl.AddTable(pTable)
              oApLayer.pTable = pTable
              bRetVal = True
            Else
              bRetVal = False
            End If
          Else  ' Already on the Map
            oApLayer.pLayer = pLayer
            bRetVal = True
          End If


          If bRetVal Then             ' Find the table
            If oApLayer.LayerType = ApFramework9.ApLayerType.apFeatureLayer Or oApLayer.LayerType = ApFramework9.ApLayerType.apTableLayer Or oApLayer.LayerType = ApFramework9.ApLayerType.apTinLayer Then
              ' The layer on the map is preferred as the table source. The standalone table is
              ' used only when no layer was attached.
              If Not oApLayer.pLayer Is Nothing Then pTable = oApLayer.pLayer Else pTable = oApLayer.pTable
              If Not pTable Is Nothing Then
                ' Only the dataset-change modes empty the existing table. apMustAppendToTable and
                ' apCanAppendToFC keep existing rows.
                If (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apMustOverwrite) Or (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apMustRemoveRecordsFromFC) Then
                  pUtils.RemoveAllRecords(pApp, pTable, pWorkspace)
                End If
              End If
            End If
          End If
        Else
          bRetVal = False
        End If

        If bRetVal Then
          If (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apNoOverwrite) Or (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apCanPrompt) Or (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apNoOverwrite) Then
            bRetVal = False
          Else
            ' A nonzero result from AllFieldsOk means the existing fields do not match the layer
            ' definition. The message is shown only when bit 1 of iProgDebug is set: a value of 3
            ' gives 3 And 1 = 1 and shows it, while 2 gives 0 and stays silent.
            iStandAloneError = pUtils.AllFieldsOk(pApp, oApLayer, oApLayer.Fields, Nothing, s)    '' may need special handling here.
            If iStandAloneError <> 0 Then
              If (pProgWorkMgr.iProgDebug And 1) = 1 Then
                ApConfigBasic.ShowMsg(s, MsgBoxStyle.OkOnly, oApLayer.Name, False, -1)
              End If
              bRetVal = False
            End If
          End If
        End If

      ElseIf (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apMustAppendToTable) Or (oApLayer.CanCreate = ApFramework9.ApLayerCreation.apMustOverwrite) Then    ' New table, using existing workspaces is required
        sLocation = pProgWorkMgr.GetVectorLocation(sConfig, MapName)

        If oApLayer.LayerType = ApFramework9.ApLayerType.apFeatureLayer Or oApLayer.LayerType = ApFramework9.ApLayerType.apTableLayer Then
          ' The layer's own target location is tried first. The configured vector location for
          ' this config and map is the fallback.
          pWorkspace = pUtils.OpenVectorWorkSpace(oApLayer.TargetLocation, pApp.hWnd)
          If pWorkspace Is Nothing Then pWorkspace = pUtils.OpenVectorWorkSpace(sLocation, pApp.hWnd)
          If pWorkspace Is Nothing Then
            bRetVal = False
          Else
            If oApLayer.LayerType = ApFramework9.ApLayerType.apFeatureLayer Then
              ' The workspace type picks the creator. File system workspaces get a shapefile,
              ' while local and remote databases use the feature class manager with the optional
              ' schema workspace. Other types skip creation and go straight to the layer key step.
              Select Case pWorkspace.Type
                Case esriWorkspaceType.esriFileSystemWorkspace
                  iStandAloneError = pProcessor.OutputShapefileMgr(pWorkspace, oApLayer, s)
                  bIsOutputOK = iStandAloneError = 0
                  If Not bIsOutputOK Then bRetVal = False : GoTo VerifyOutputExit
                Case esriWorkspaceType.esriLocalDatabaseWorkspace
                  iStandAloneError = pProcessor.OutputFeatureLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, s)
                  bIsOutputOK = iStandAloneError = 0
                  If Not bIsOutputOK Then bRetVal = False : GoTo VerifyOutputExit
                Case esriWorkspaceType.esriRemoteDatabaseWorkspace
                  iStandAloneError = pProcessor.OutputFeatureLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, s)
                  bIsOutputOK = iStandAloneError = 0
                  If Not bIsOutputOK Then bRetVal = False : GoTo VerifyOutputExit
                Case Else
                  GoTo VerifyOutputLayerKey
              End Select
            Else
              iStandAloneError = pProcessor.OutputTableLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, s)
              bIsOutputOK = iStandAloneError = 0
              If Not bIsOutputOK Then bRetVal = False : GoTo VerifyOutputExit
            End If

' Layer keys are registered only in database workspaces and only when the layer defines a
' non-empty key.
VerifyOutputLayerKey:
            ' Here, if the layerkey is not "".
            If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
              If Not oApLayer.LayerKey = "" Then
                pProgWorkMgr.UpdateLayerKey(pWorkspace, oApLayer, ApConfig.configNodeName(""), "HYDROIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME")
              End If
            End If
          End If
          bRetVal = True
        Else
          bRetVal = False
        End If
      Else
        bRetVal = False
      End If

    Catch ex As Exception
      ' Any exception makes verification fail without reporting its details to the caller.
      bRetVal = False
    End Try

' Every early GoTo lands here, skipping any checks still pending, so the result is whatever
' bRetVal held at the jump.
VerifyOutputExit:
    VerifyOutput = bRetVal
  End Function
#End Region '"VerifyOutput Method"

End Class

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ApFramework9

''' <summary>
''' The work half of the command: the digitized streams become drainage lines.
''' </summary>
Partial Public Class HydroRiverFromDigitizedRiver

    ''' <summary>
    ''' Copies each Stream line into DrainageLine, gives the drainage lines their HydroIDs (and
    ''' GridIDs) from the unique ID manager, then numbers their from and to nodes. Returns the
    ''' result message, or the error text of the step that failed.
    ''' </summary>
    Public Function HydroRiverDigitizedRiverWk(ByVal oApLayers As ApLayers, ByVal title As String) As String
        Dim oStream As ApLayer = oApLayers.GetApLayerByTagName("Stream")
        Dim oDrainLine As ApLayer = oApLayers.GetApLayerByTagName("DrainageLine")
        Dim pInCursor, pOutCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pBuffer As IFeatureBuffer
        Dim pLineClass As IFeatureClass
        Dim sMsg As String
        Dim lCount As Long
        Dim startedEditing As Boolean = False
        Try
            pLineClass = CType(oDrainLine.pLayer, IFeatureLayer).FeatureClass
            ApConfig.Editor.StartEditing(CType(pLineClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            pInCursor = CType(oStream.pLayer, IFeatureLayer).FeatureClass.Search(Nothing, False)
            pOutCursor = pLineClass.Insert(True)
            pFeature = pInCursor.NextFeature
            While pFeature IsNot Nothing
                pBuffer = pLineClass.CreateFeatureBuffer
                pBuffer.Shape = pFeature.ShapeCopy
                pOutCursor.InsertFeature(pBuffer)
                lCount = lCount + 1
                pFeature = pInCursor.NextFeature
            End While
            pOutCursor.Flush()
            ApConfig.Editor.StopOperation(title)
            ApConfig.Editor.StopEditing(True)

            sMsg = ApFunctions.PopulateHydroIDGridID(m_app, oDrainLine, CreateObject("ApUniqueIDMgr.ApUIDGen"))
            If sMsg = "" Then sMsg = GenerateFNodeTNodeWk(oDrainLine)
            If sMsg <> "" Then Return sMsg
            Return title & ": " & lCount & " drainage line(s) created in " & oDrainLine.Name & "."
        Catch ex As Exception
            If startedEditing AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            Return ex.ToString
        End Try
    End Function

End Class

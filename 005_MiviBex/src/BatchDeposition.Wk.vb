Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ApFramework9

''' <summary>
''' The work half of Batch Deposition, which is in no file: written from its caller (PlotDepositionWp), the
''' layers it hands on (StudyArea, ModelGrid, ExtentLayer, BatchGraphValues), frmBatchDeposition and the
''' intersect table that Intersect Study Area makes. For every study-area feature, the deposition of each
''' source within it (each cell's deposition times the cell's area fraction in the feature) is written to
''' BatchGraphValues as AREA_ID, SOURCE_NAME, CELL_VALUE, largest first. The map and pie chart exports the
''' form offers are not made here.
''' </summary>
Partial Public Class BatchDeposition
    Public Function PlotDepositionWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim frm As New frmBatchDeposition
        frm.ShowDialog()
        If frm.m_cancel Then Return 0

        Dim studyArea As IFeatureLayer = apLayers.GetApLayerByTagName("StudyArea").pLayer
        Dim apResult As ApLayer = apLayers.GetApLayerByTagName("BatchGraphValues")
        Dim resultTable As ITable = apResult.pTable
        apResult.Fields.UpdateFieldsIndex2(resultTable)
        Dim iArea As Integer = apResult.Fields.GetApFieldByTagName("AREA_ID").index
        Dim iName As Integer = apResult.Fields.GetApFieldByTagName("SOURCE_NAME").index
        Dim iValue As Integer = apResult.Fields.GetApFieldByTagName("CELL_VALUE").index
        Dim intersectTable As String = CType(studyArea.FeatureClass, IDataset).Name & "_INT"

        Dim cmd As DbCommand = ApConfigIXDEZO.NewCommand("SELECT SourceCrossRef.SOURCE_NAME, SUM(ModelResult.CELL_VALUE * i.AREAFRACTION) AS DEPOSITION" & _
            " FROM " & intersectTable & " i INNER JOIN ModelResult ON ModelResult.CELL_ID = i.CELL_ID" & _
            " INNER JOIN SourceCrossRef ON SourceCrossRef.SOURCE_ID = ModelResult.SOURCE_ID" & _
            " WHERE i.AREA_ID = @AreaID GROUP BY SourceCrossRef.SOURCE_NAME ORDER BY DEPOSITION DESC, SourceCrossRef.SOURCE_NAME", m_connection)
        Dim pArea As DbParameter = cmd.CreateParameter()
        pArea.ParameterName = "AreaID"
        cmd.Parameters.Add(pArea)

        Dim areas As Integer = 0, rows As Integer = 0
        Dim cursor As IFeatureCursor = studyArea.FeatureClass.Search(Nothing, False)
        Dim feature As IFeature = cursor.NextFeature
        Do While feature IsNot Nothing
            pArea.Value = feature.OID
            Try
                Using reader As DbDataReader = cmd.ExecuteReader()
                    Do While reader.Read
                        Dim row As IRow = resultTable.CreateRow
                        row.Value(iArea) = feature.OID
                        row.Value(iName) = reader.GetValue(0)
                        row.Value(iValue) = reader.GetValue(1)
                        row.Store()
                        rows += 1
                    Loop
                End Using
            Catch ex As Exception
                msgReturn = "You need to run the function Intersect Study Area first." & vbCrLf & ex.Message
                Return -1
            End Try
            areas += 1
            feature = cursor.NextFeature
        Loop
        msgReturn = "Batch Deposition wrote " & rows & " rows for " & areas & " study area features into " & apResult.Name & "."
        Return rows
    End Function
End Class

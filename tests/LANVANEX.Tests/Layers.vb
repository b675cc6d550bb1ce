Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>Layers and features the connectivity tests build: typed fields ("NAME:int", "NAME:double", "NAME").</summary>
Friend Module Layers
    Friend Function Layer(ByVal s As ArcMapSession, ByVal name As String, ByVal shape As esriGeometryType, ParamArray specs As String()) As IFeatureClass
        Dim fc As IFeatureClass = s.AddFeatureLayer(name, shape).FeatureClass
        ArcMapSession.AddFields(fc, specs)
        Return fc
    End Function

    ''' <summary>Each row of the table as "v1/v2/..." of the named fields.</summary>
    Friend Function Rows(ByVal t As ITable, ParamArray fields As String()) As List(Of String)
        Dim result As New List(Of String)
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow()
        While r IsNot Nothing
            result.Add(String.Join("/", fields.Where(Function(f) t.FindField(f) >= 0).Select(Function(f) Convert.ToString(r.Value(t.FindField(f)), Globalization.CultureInfo.InvariantCulture))))
            r = c.NextRow()
        End While
        Return result
    End Function
End Module

Friend Module Outputs
    ''' <summary>The map's standalone table of that name (an output the layer dialog created).</summary>
    Friend Function MapTable(ByVal s As ArcMapSession, ByVal name As String) As ITable
        Dim tc As ITableCollection = CType(s.Map, ITableCollection)
        For i As Integer = 0 To tc.TableCount - 1
            If CType(tc.Table(i), IDataset).Name = name Then Return tc.Table(i)
        Next
        Throw New InvalidOperationException("No table " & name & " in the map.")
    End Function
End Module

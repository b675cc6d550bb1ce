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

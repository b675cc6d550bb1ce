Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>Layers and features the connectivity tests build: typed fields ("NAME:int", "NAME:double", "NAME").</summary>
Friend Module Layers
    Friend Function Layer(ByVal s As ArcMapSession, ByVal name As String, ByVal shape As esriGeometryType, ParamArray specs As String()) As IFeatureClass
        Dim fc As IFeatureClass = s.AddFeatureLayer(name, shape).FeatureClass
        For Each spec As String In specs
            Dim p As String() = spec.Split(":"c)
            Dim f As IFieldEdit = New Field
            f.Name_2 = p(0)
            If p.Length > 1 Then f.Type_2 = If(p(1) = "int", esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
            fc.AddField(f)
        Next
        Return fc
    End Function

    Friend Function Pt(ByVal x As Double, ByVal y As Double) As IPoint
        Return New ESRI.ArcGIS.Geometry.Point With {.X = x, .Y = y}
    End Function

    Friend Function Square(ByVal x0 As Double, ByVal y0 As Double, ByVal size As Double) As IGeometry
        Dim pg As New Polygon
        For Each xy As Double() In {New Double() {x0, y0}, New Double() {x0, y0 + size}, New Double() {x0 + size, y0 + size}, New Double() {x0 + size, y0}}
            pg.AddPoint(Pt(xy(0), xy(1)))
        Next
        pg.Close()
        Return pg
    End Function

    Friend Function Line(ParamArray xy As Double()) As IGeometry
        Dim pl As New Polyline
        For i As Integer = 0 To xy.Length - 1 Step 2
            pl.AddPoint(Pt(xy(i), xy(i + 1)))
        Next
        Return pl
    End Function

    ''' <summary>Adds a feature with the shape and the values by field name.</summary>
    Friend Function Add(ByVal fc As IFeatureClass, ByVal shape As IGeometry, ParamArray nameValues As Object()) As IFeature
        Dim f As IFeature = fc.CreateFeature()
        f.Shape = shape
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            f.Value(fc.FindField(CStr(nameValues(i)))) = nameValues(i + 1)
        Next
        f.Store()
        Return f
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

Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class ArcMapSession
    ''' <summary>A raster layer over (0,0)-(n*cell, n*cell); value(row, col) gives each cell, row 0 at the top.</summary>
    Public Function AddRasterLayer(ByVal name As String, ByVal n As Integer, ByVal cell As Double, ByVal value As Func(Of Integer, Integer, Double)) As IRasterLayer
        Dim env As New Envelope
        env.PutCoords(0, 0, n * cell, n * cell)
        Dim r As New MemRaster(env, cell, name)
        For row As Integer = 0 To n - 1
            For col As Integer = 0 To n - 1
                r.Values(row, col) = value(row, col)
            Next
        Next
        Dim layer As New RasterLayer With {.Name = name}
        layer.CreateFromRaster(r)
        Map.AddLayer(layer)
        Return layer
    End Function

    ''' <summary>A step for the layer dialog: every input combo keeps its choice or takes its first layer, then OK.</summary>
    Public Shared Sub AcceptLayers(ByVal frm As Form)
        For Each cbo As ComboBox In DialogDriver.AllControls(frm).OfType(Of ComboBox)()
            If cbo.SelectedIndex < 0 AndAlso cbo.Items.Count > 0 Then cbo.SelectedIndex = 0
        Next
        DialogDriver.Click("OK")(frm)
    End Sub
End Class

Partial Public Class ArcMapSession
    ''' <summary>A standalone table in the map; each field is "NAME" (text) or "NAME:type" with type
    ''' int, double or date.</summary>
    Public Function AddTable(ByVal name As String, ParamArray fieldSpecs As String()) As ITable
        Dim t As ITable = Workspace.CreateTable(name, FieldsOf(fieldSpecs), Nothing, Nothing, "")
        CType(Map, ITableCollection).AddTable(t)
        Return t
    End Function

    ''' <summary>Adds the fields "NAME" (text) or "NAME:type" to a table or feature class, after the fields it has.</summary>
    Public Shared Sub AddFields(ByVal t As IClass, ParamArray fieldSpecs As String())
        Dim flds As IFields = FieldsOf(fieldSpecs)
        For i As Integer = 0 To flds.FieldCount - 1
            t.AddField(flds.Field(i))
        Next
    End Sub

    ''' <summary>The fields "NAME" (text) or "NAME:type" with type int, double or date.</summary>
    Private Shared Function FieldsOf(ByVal fieldSpecs As String()) As IFieldsEdit
        Dim flds As IFieldsEdit = New Fields
        For Each spec As String In fieldSpecs
            Dim parts As String() = spec.Split(":"c)
            Dim f As IFieldEdit = New Field
            f.Name_2 = parts(0)
            If parts.Length > 1 Then
                f.Type_2 = If(parts(1) = "int", esriFieldType.esriFieldTypeInteger, If(parts(1) = "date", esriFieldType.esriFieldTypeDate, esriFieldType.esriFieldTypeDouble))
            End If
            flds.AddField(f)
        Next
        Return flds
    End Function

    ''' <summary>Adds a row with the values by field name.</summary>
    Public Shared Sub AddRow(ByVal t As ITable, ParamArray nameValues As Object())
        Dim r As IRow = t.CreateRow()
        Features.SetValues(r, nameValues)
        r.Store()
    End Sub
End Class

''' <summary>Features and shapes the tests build.</summary>
Public Module Features
    ''' <summary>Each row of the table as "v1/v2/..." of the named fields.</summary>
    Public Function Rows(ByVal t As ITable, ParamArray fields As String()) As List(Of String)
        Dim result As New List(Of String)
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow()
        While r IsNot Nothing
            result.Add(String.Join("/", fields.Where(Function(f) t.FindField(f) >= 0).Select(Function(f) Convert.ToString(r.Value(t.FindField(f)), Globalization.CultureInfo.InvariantCulture))))
            r = c.NextRow()
        End While
        Return result
    End Function

    ''' <summary>Adds a feature with the shape and the values by field name.</summary>
    Public Function AddFeature(ByVal fc As IFeatureClass, ByVal shape As IGeometry, ParamArray nameValues As Object()) As IFeature
        Dim f As IFeature = fc.CreateFeature()
        f.Shape = shape
        SetValues(f, nameValues)
        f.Store()
        Return f
    End Function

    Friend Sub SetValues(ByVal r As IRow, ByVal nameValues As Object())
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            r.Value(r.Fields.FindField(CStr(nameValues(i)))) = nameValues(i + 1)
        Next
    End Sub

    Public Function Pt(ByVal x As Double, ByVal y As Double) As IPoint
        Return New ESRI.ArcGIS.Geometry.Point With {.X = x, .Y = y}
    End Function

    ''' <summary>The square with lower left corner (x, y).</summary>
    Public Function Square(ByVal x As Double, ByVal y As Double, ByVal size As Double) As IPolygon
        Dim pg As New Polygon
        For Each xy As Double() In {New Double() {x, y}, New Double() {x, y + size}, New Double() {x + size, y + size}, New Double() {x + size, y}}
            pg.AddPoint(Pt(xy(0), xy(1)))
        Next
        pg.Close()
        Return pg
    End Function

    ''' <summary>The line through the points x1, y1, x2, y2, ...</summary>
    Public Function LineThrough(ParamArray xy As Double()) As IPolyline
        Dim pl As New Polyline
        For i As Integer = 0 To xy.Length - 1 Step 2
            pl.AddPoint(Pt(xy(i), xy(i + 1)))
        Next
        Return pl
    End Function
End Module

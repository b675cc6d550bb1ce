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
        Dim t As ITable = Workspace.CreateTable(name, flds, Nothing, Nothing, "")
        CType(Map, ITableCollection).AddTable(t)
        Return t
    End Function

    ''' <summary>Adds a row with the values by field name.</summary>
    Public Shared Sub AddRow(ByVal t As ITable, ParamArray nameValues As Object())
        Dim r As IRow = t.CreateRow()
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            r.Value(t.FindField(CStr(nameValues(i)))) = nameValues(i + 1)
        Next
        r.Store()
    End Sub
End Class

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>The layers the tests build: typed fields, shapes, selections.</summary>
Friend Module Layers
    ''' <summary>A feature layer; each field is "NAME" (text) or "NAME:int|double".</summary>
    Function AddLayer(ByVal s As ArcMapSession, ByVal name As String, ByVal shape As esriGeometryType, ParamArray specs As String()) As IFeatureLayer
        Dim layer As IFeatureLayer = s.AddFeatureLayer(name, shape)
        For Each spec As String In specs
            Dim p As String() = spec.Split(":"c)
            Dim fe As IFieldEdit = New Field
            fe.Name_2 = p(0)
            If p.Length > 1 Then fe.Type_2 = If(p(1) = "int", esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
            layer.FeatureClass.AddField(fe)
        Next
        Return layer
    End Function

    Function Square(ByVal x As Double, ByVal y As Double, ByVal size As Double) As IPolygon
        Dim pg As New Polygon
        For Each xy As Double() In {New Double() {x, y}, New Double() {x, y + size}, New Double() {x + size, y + size}, New Double() {x + size, y}}
            pg.AddPoint(New Point With {.X = xy(0), .Y = xy(1)})
        Next
        pg.Close()
        Return pg
    End Function

    Function Pt(ByVal x As Double, ByVal y As Double) As IPoint
        Return New Point With {.X = x, .Y = y}
    End Function

    ''' <summary>Adds a feature with the shape and the values by field name.</summary>
    Function AddFeature(ByVal layer As IFeatureLayer, ByVal shape As IGeometry, ParamArray nameValues As Object()) As IFeature
        Dim fc As IFeatureClass = layer.FeatureClass
        Dim f As IFeature = fc.CreateFeature()
        f.Shape = shape
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            f.Value(fc.FindField(CStr(nameValues(i)))) = nameValues(i + 1)
        Next
        f.Store()
        Return f
    End Function

    ''' <summary>A step for the layer dialog: ImpactWatershed and ImpactPoint as inputs 1 and 2, then OK.</summary>
    Sub BindWatershedAndPoints(ByVal frm As System.Windows.Forms.Form)
        ArcMapSession.Control(Of System.Windows.Forms.ComboBox)(frm, "cboApInput1").SelectedItem = "ImpactWatershed"
        ArcMapSession.Control(Of System.Windows.Forms.ComboBox)(frm, "cboApInput2").SelectedItem = "ImpactPoint"
        DialogDriver.Click("OK")(frm)
    End Sub

    Sub SelectWhere(ByVal layer As IFeatureLayer, ByVal where As String)
        Dim qf As New QueryFilter With {.WhereClause = where}
        CType(layer, IFeatureSelection).SelectFeatures(qf, esriSelectionResultEnum.esriSelectionResultNew, False)
    End Sub

    ''' <summary>The values of one field, row by row.</summary>
    Function Values(ByVal t As ITable, ByVal field As String) As List(Of Object)
        Dim l As New List(Of Object)
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow
        While r IsNot Nothing
            l.Add(r.Value(t.FindField(field)))
            r = c.NextRow
        End While
        Return l
    End Function
End Module

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>The layers the tests build: typed fields, shapes, selections.</summary>
Friend Module Layers
    ''' <summary>A feature layer; each field is "NAME" (text) or "NAME:int|double".</summary>
    Function AddLayer(ByVal s As ArcMapSession, ByVal name As String, ByVal shape As esriGeometryType, ParamArray specs As String()) As IFeatureLayer
        Dim layer As IFeatureLayer = s.AddFeatureLayer(name, shape)
        ArcMapSession.AddFields(layer.FeatureClass, specs)
        Return layer
    End Function

    ''' <summary>Adds a feature with the shape and the values by field name.</summary>
    Function AddFeature(ByVal layer As IFeatureLayer, ByVal shape As IGeometry, ParamArray nameValues As Object()) As IFeature
        Return Features.AddFeature(layer.FeatureClass, shape, nameValues)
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

' Part of the ArcObjects stand-in (README: stubs): the system toolbox tools that the code runs by
' name (GeoProcessor.Execute, or an ArcToolbox tool's Execute), done on the stand-in's data: AddIndex,
' MakeFeatureLayer, AddJoin, CalculateField, Delete, SelectLayerByLocation, PointToRaster. The
' Spatial Analyst tools (*_sa) refuse for the licence; the system tools no job reaches are not
' rebuilt.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geoprocessing
    ''' <summary>Runs tools with their parameter values in the order of the tool's parameters. A layer
    ''' name is one of the layers the runner made, else a layer of the focus map; other inputs are
    ''' catalog paths.</summary>
    Friend Class GPToolRunner
        Private ReadOnly mLayers As New Dictionary(Of String, FeatureLayer)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly Rebuilt As String() = {"AddIndex_management", "MakeFeatureLayer_management", "AddJoin_management", "CalculateField_management",
                                                       "Delete_management", "SelectLayerByLocation_management", "PointToRaster_conversion"}

        ''' <summary>Whether the system toolboxes (data management, conversion, Spatial Analyst) hold the tool.</summary>
        Friend Shared Function IsSystemTool(ByVal sName As String) As Boolean
            Return {"_management", "_conversion", "_sa"}.Any(Function(s) sName.EndsWith(s, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Why the tool can't run here, or Nothing when it can.</summary>
        Friend Shared Function Refusal(ByVal sName As String) As String
            If sName.EndsWith("_sa", StringComparison.OrdinalIgnoreCase) Then Return ESRI.ArcGIS.GeoAnalyst.RasterAnalysis.NoLicence().Message
            If Rebuilt.Contains(sName, StringComparer.OrdinalIgnoreCase) Then Return Nothing
            Return "The geoprocessing tool " & sName & " is not available here."
        End Function

        ''' <summary>The run's messages: the call, then the error (severity 2) when the tool fails.</summary>
        Friend Function Run(ByVal sName As String, ByVal values As IEnumerable(Of Object)) As GeoProcessorResult
            Dim r As New GeoProcessorResult
            Dim args As String() = values.Select(Function(v) If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))).ToArray()
            r.AddMessage(0, "Executing: " & sName & " " & String.Join(" ", args.Select(Function(v) If(v = "", "#", v))))
            Dim sRefusal As String = Refusal(sName)
            If sRefusal IsNot Nothing Then
                r.AddMessage(2, sRefusal)
                Return r
            End If
            Dim Arg As Func(Of Integer, String) = Function(i) If(i < args.Length, args(i), "")
            Try
                Select Case sName.ToLowerInvariant()
                    Case "addindex_management"
                        Dim t As ITable = TableOf(Arg(0))
                        For Each sField As String In Arg(1).Split(";"c)
                            If t.FindField(sField) < 0 Then Throw New COMException("The field " & sField & " does not exist in " & Arg(0) & ".")
                        Next
                    Case "makefeaturelayer_management"
                        mLayers(Arg(1)) = New FeatureLayer With {.Name = Arg(1), .FeatureClass = CType(TableOf(Arg(0)), IFeatureClass)}
                    Case "addjoin_management"
                        AddJoin(LayerOf(Arg(0)), Arg(1), TableOf(Arg(2)), Arg(3), Arg(4))
                    Case "calculatefield_management"
                        CalculateField(LayerOf(Arg(0)), Arg(1), Arg(2))
                    Case "delete_management"
                        If Not mLayers.Remove(Arg(0)) Then CType(TableOf(Arg(0)), IDataset).Delete()
                    Case "selectlayerbylocation_management"
                        SelectByLocation(LayerOf(Arg(0)), Arg(1), CType(TableOf(Arg(2)), IFeatureClass))
                    Case "pointtoraster_conversion"
                        PointToRaster(CType(TableOf(Arg(0)), IFeatureClass), Arg(1), Arg(2), Arg(3), Double.Parse(Arg(5), Globalization.CultureInfo.InvariantCulture))
                End Select
            Catch ex As Exception
                r.AddMessage(2, "Failed to execute (" & sName & "): " & ex.Message)
            End Try
            Return r
        End Function

        ''' <summary>The layer of that name, made by the runner or in the focus map; Nothing when none.</summary>
        Private Function FindLayer(ByVal sName As String) As FeatureLayer
            Dim l As FeatureLayer = Nothing
            If mLayers.TryGetValue(sName, l) Then Return l
            Dim app As ESRI.ArcGIS.Framework.Application = ESRI.ArcGIS.Framework.Application.Current
            If app Is Nothing Then Return Nothing
            Dim m As IMap = CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
            For i As Integer = 0 To m.LayerCount - 1
                If TypeOf m.Layer(i) Is FeatureLayer AndAlso String.Equals(m.Layer(i).Name, sName, StringComparison.OrdinalIgnoreCase) Then Return CType(m.Layer(i), FeatureLayer)
            Next
            Return Nothing
        End Function
        Private Function LayerOf(ByVal sName As String) As FeatureLayer
            Dim l As FeatureLayer = FindLayer(sName)
            If l Is Nothing Then Throw New COMException("The layer " & sName & " does not exist.")
            Return l
        End Function
        ''' <summary>A layer's feature class, or the table or feature class at the catalog path.</summary>
        Private Function TableOf(ByVal sName As String) As ITable
            Dim l As FeatureLayer = FindLayer(sName)
            If l IsNot Nothing Then Return CType(l.FeatureClass, ITable)
            Return CType(DataSource.Open(sName, True), ITable)
        End Function

        ''' <summary>Joins the table to the layer on the two key fields; KEEP_COMMON keeps only the
        ''' layer's rows that find a match (the default KEEP_ALL keeps every row).</summary>
        Private Shared Sub AddJoin(ByVal layer As FeatureLayer, ByVal sField As String, ByVal joinTable As ITable, ByVal sJoinField As String, ByVal sType As String)
            If CType(layer.FeatureClass, ITable).FindField(sField) < 0 Then Throw New COMException("The field " & sField & " does not exist in " & layer.Name & ".")
            If joinTable.FindField(sJoinField) < 0 Then Throw New COMException("The field " & sJoinField & " does not exist in " & CType(joinTable, IDataset).Name & ".")
            Dim rc As New MemRelationshipClass(CType(layer.FeatureClass, IObjectClass), sField, CType(joinTable, IObjectClass), sJoinField, esriRelCardinality.esriRelCardinalityOneToOne)
            layer.DisplayRelationshipClass(rc, If(String.Equals(sType, "KEEP_COMMON", StringComparison.OrdinalIgnoreCase), esriJoinType.esriLeftInnerJoin, esriJoinType.esriLeftOuterJoin))
        End Sub

        ''' <summary>Writes the VB expression's value, computed on each row the layer shows, to the field
        ''' of the layer's own feature class. With a join every field is named table.field.</summary>
        Private Shared Sub CalculateField(ByVal layer As FeatureLayer, ByVal sField As String, ByVal sExpression As String)
            Dim fc As IFeatureClass = layer.FeatureClass
            Dim rc As IRelationshipClass = layer.RelationshipClass
            Dim shown As ITable = CType(layer, ITable)
            Dim nOwn As Integer = fc.Fields.FieldCount
            Dim dt As New DataTable With {.CaseSensitive = False}
            For i As Integer = 0 To shown.Fields.FieldCount - 1
                Dim f As IField = shown.Fields.Field(i)
                Dim sName As String = f.Name
                If rc IsNot Nothing Then
                    Dim sTable As String = CType(If(i < nOwn, rc.OriginClass, rc.DestinationClass), IDataset).Name
                    If Not sName.StartsWith(sTable & ".", StringComparison.OrdinalIgnoreCase) Then sName = sTable & "." & sName
                End If
                dt.Columns.Add(sName, If(TypeOf f Is Field AndAlso f.Type <> esriFieldType.esriFieldTypeGeometry, CType(f, Field).DataType(), GetType(Object)))
            Next
            Dim iTarget As Integer = dt.Columns.IndexOf(sField)
            If iTarget < 0 OrElse iTarget >= nOwn Then Throw New COMException("The field " & sField & " is not a field of " & CType(fc, IDataset).Name & ".")
            Dim oids As New List(Of Integer)
            Dim cur As ICursor = shown.Search(Nothing, False)
            Dim r As IRow = cur.NextRow()
            While r IsNot Nothing
                dt.Rows.Add(Enumerable.Range(0, dt.Columns.Count).Select(Function(i) If(r.Value(i), DBNull.Value)).ToArray())
                oids.Add(r.OID)
                r = cur.NextRow()
            End While
            Dim result As DataColumn = dt.Columns.Add("", GetType(Object), sExpression)
            For k As Integer = 0 To oids.Count - 1
                Dim feature As IFeature = fc.GetFeature(oids(k))
                feature.Value(iTarget) = dt.Rows(k)(result)
                feature.Store()
            Next
        End Sub

        ''' <summary>A new selection in the layer: its features that intersect a feature of the class.</summary>
        Private Shared Sub SelectByLocation(ByVal layer As FeatureLayer, ByVal sOverlap As String, ByVal selectFeatures As IFeatureClass)
            If Not String.Equals(sOverlap, "INTERSECT", StringComparison.OrdinalIgnoreCase) Then Throw New COMException("The overlap type " & sOverlap & " is not rebuilt here.")
            layer.Clear()
            Dim cur As IFeatureCursor = selectFeatures.Search(Nothing, False)
            Dim f As IFeature = cur.NextFeature()
            While f IsNot Nothing
                Dim sf As New SpatialFilter With {.Geometry = f.Shape, .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects}
                layer.SelectFeatures(sf, esriSelectionResultEnum.esriSelectionResultAdd, False)
                f = cur.NextFeature()
            End While
        End Sub

        ''' <summary>The points' field values to a raster of the cell size over the points' extent,
        ''' saved at the output path (a folder and a name); a cell with several points keeps the lowest
        ''' value (MINIMUM).</summary>
        Private Shared Sub PointToRaster(ByVal points As IFeatureClass, ByVal sField As String, ByVal sOut As String, ByVal sAssignment As String, ByVal dCellSize As Double)
            Dim iField As Integer = points.FindField(sField)
            If iField < 0 Then Throw New COMException("The field " & sField & " does not exist in " & CType(points, IDataset).Name & ".")
            If Not String.Equals(sAssignment, "MINIMUM", StringComparison.OrdinalIgnoreCase) Then Throw New COMException("The cell assignment " & sAssignment & " is not rebuilt here.")
            sOut = sOut.Replace("\"c, "/"c)
            Dim gds As IGeoDataset = CType(points, IGeoDataset)
            Dim raster As New MemRaster(gds.Extent, dCellSize, sOut.Substring(sOut.LastIndexOf("/"c) + 1), gds.SpatialReference)
            Dim cur As IFeatureCursor = points.Search(Nothing, False)
            Dim f As IFeature = cur.NextFeature()
            While f IsNot Nothing
                Dim p As IPoint = TryCast(f.Shape, IPoint)
                Dim row, col As Integer
                If p IsNot Nothing AndAlso Not IsDBNull(f.Value(iField)) AndAlso raster.CellOf(p.X, p.Y, row, col) Then
                    Dim v As Double = CDbl(f.Value(iField))
                    If Double.IsNaN(raster.Values(row, col)) OrElse v < raster.Values(row, col) Then raster.Values(row, col) = v
                End If
                f = cur.NextFeature()
            End While
            Dim ws As IWorkspace = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory().OpenFromFile(sOut.Substring(0, Math.Max(1, sOut.LastIndexOf("/"c))), 0)
            CType(ws, MemWorkspace).AddRaster(raster)
        End Sub
    End Class
End Namespace

' Test helpers of part 005: the deposition database reset from the shipped schema script, queries on it,
' and the layers the jobs read (a 2 x 2 model grid of 10 x 10 cells, CELL_ID 1-4, and study areas).
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

Public Module Deposition
    Public Const ConnectionString As String = "Host=localhost;Port=5432;Database=mivibex;Username=mivibex;Password=mivibex;Persist Security Info=true"

    ''' <summary>Runs the shipped schema scripts: the database holds their rows only.</summary>
    Public Sub ResetDatabase()
        For Each f As String In {"MiviBex.sql", "ApUniqueID.sql"}
            Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f)))
        Next
    End Sub

    Public Sub Execute(ByVal sql As String)
        Using c As New Npgsql.NpgsqlConnection(ConnectionString)
            c.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The rows of a query, each as its values joined by "|" (doubles rounded to 3 places).</summary>
    Public Function Rows(ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using c As New Npgsql.NpgsqlConnection(ConnectionString)
            c.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, c), r As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                While r.Read()
                    Dim v As New List(Of String)
                    For i As Integer = 0 To r.FieldCount - 1
                        v.Add(If(TypeOf r.GetValue(i) Is Double, Math.Round(r.GetDouble(i), 3).ToString(Globalization.CultureInfo.InvariantCulture), CStr(r.GetValue(i))))
                    Next
                    result.Add(String.Join("|", v))
                End While
            End Using
        End Using
        Return result
    End Function

    Public Function Square(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As IPolygon
        Dim pg As New Polygon
        For Each xy As Double() In {New Double() {x0, y0}, New Double() {x0, y1}, New Double() {x1, y1}, New Double() {x1, y0}}
            pg.AddPoint(New ESRI.ArcGIS.Geometry.Point With {.X = xy(0), .Y = xy(1)})
        Next
        pg.Close()
        Return pg
    End Function

    ''' <summary>Layer ModelGrid: cells 1 (0-10, 0-10), 2 (10-20, 0-10), 3 (0-10, 10-20), 4 (10-20, 10-20).</summary>
    Public Function AddModelGrid(ByVal s As ArcMapSession) As IFeatureLayer
        Dim layer As IFeatureLayer = s.AddFeatureLayer("ModelGrid", esriGeometryType.esriGeometryPolygon)
        ArcMapSession.AddFields(layer.FeatureClass, "CELL_ID:int")
        Dim id As Integer = 1
        For Each y As Integer In {0, 10}
            For Each x As Integer In {0, 10}
                AddFeature(layer.FeatureClass, Square(x, y, x + 10, y + 10), "CELL_ID", id)
                id += 1
            Next
        Next
        Return layer
    End Function

    ''' <summary>Layer StudyArea with one polygon per rectangle (x0, y0, x1, y1); object ids from 1.</summary>
    Public Function AddStudyArea(ByVal s As ArcMapSession, ParamArray rects As Double()()) As IFeatureLayer
        Dim layer As IFeatureLayer = s.AddFeatureLayer("StudyArea", esriGeometryType.esriGeometryPolygon, "NAME")
        For Each r As Double() In rects
            AddFeature(layer.FeatureClass, Square(r(0), r(1), r(2), r(3)))
        Next
        Return layer
    End Function

    ''' <summary>Selects the features of a layer with these object ids.</summary>
    Public Sub SelectFeatures(ByVal layer As IFeatureLayer, ParamArray oids As Integer())
        Dim qf As New QueryFilter With {.WhereClause = layer.FeatureClass.OIDFieldName & " IN (" & String.Join(",", oids) & ")"}
        CType(layer, IFeatureSelection).SelectFeatures(qf, esriSelectionResultEnum.esriSelectionResultNew, False)
    End Sub
End Module

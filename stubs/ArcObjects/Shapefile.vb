' Part of the ArcObjects stand-in (README: stubs): stands in for the shapefile and dBASE formats of
' the host's folder workspaces (ESRI.ArcGIS.DataSourcesFile). A folder that exists on disk loads its
' *.shp files as feature classes, its *.dbf files without a .shp as tables and its *.asc files as
' rasters; each change to one of its tables or feature classes rewrites that dataset's files. The
' files are read and written by NetTopologySuite.IO.Esri.Shapefile.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Readers
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers
Imports NTS = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Class MemWorkspace
        ''' <summary>The folder on disk whose files this workspace reads and writes; Nothing when it
        ''' is held in memory only.</summary>
        Friend Folder As String

        ''' <summary>The workspace of a folder. When the folder is on disk (the path resolved without
        ''' case, "\" as a separator), the datasets of its files not held yet are loaded.</summary>
        Friend Shared Function OpenFolder(ByVal sPath As String, ByVal wsType As esriWorkspaceType, ByVal factory As IWorkspaceFactory) As MemWorkspace
            Dim sFolder As String = ShapefileFiles.RealPath(sPath)
            If sFolder Is Nothing OrElse Not Directory.Exists(sFolder) Then Return Open(sPath, wsType, factory)
            Dim ws As MemWorkspace = Open(sFolder, wsType, factory)
            SyncLock ws
                If ws.Folder Is Nothing Then
                    ws.Folder = sFolder
                    ' What was held in memory before the folder was made goes to disk now.
                    For Each t As MemTable In ws.Datasets.ToList()
                        ws.DatasetChanged(t)
                    Next
                End If
                ws.LoadFolder()
            End SyncLock
            Return ws
        End Function

        ''' <summary>Loads each shapefile, standalone dBASE table and ASCII grid of the folder whose
        ''' name no dataset has yet; a file that can't be read is left out, as the host lists it not.</summary>
        Private Sub LoadFolder()
            For Each sFile As String In Directory.GetFiles(Folder).OrderBy(Function(s) s, StringComparer.Ordinal)
                Dim sName As String = IO.Path.GetFileNameWithoutExtension(sFile)
                If sName = "" OrElse FindAny(sName) IsNot Nothing Then Continue For
                Try
                    Select Case IO.Path.GetExtension(sFile).ToLowerInvariant()
                        Case ".shp"
                            Datasets.Add(ShapefileFiles.ReadFeatureClass(Me, sFile, sName))
                        Case ".dbf"
                            If ShapefileFiles.FileIn(Folder, sName & ".shp") Is Nothing Then Datasets.Add(ShapefileFiles.ReadTable(Me, sFile, sName))
                        Case ".asc"
                            AddRaster(AsciiGrid.Read(sFile, sName))
                    End Select
                Catch ex As Exception
                    Trace.WriteLine("Not read: " & sFile & " (" & ex.Message & ")")
                End Try
            Next
        End Sub

        ''' <summary>A table or feature class of a folder or geodatabase on disk is written to its files
        ''' again; one that an open edit session holds is written when the session saves.</summary>
        Friend Sub DatasetChanged(ByVal t As MemTable)
            If (Folder Is Nothing AndAlso DbFolder Is Nothing) OrElse mLoading OrElse Not Datasets.Contains(t) OrElse Deferred(t) Then Return
            If Folder IsNot Nothing Then ShapefileFiles.Write(t)
            If DbFolder IsNot Nothing Then WriteDatabaseTable(t) : WriteDatabaseMeta()
        End Sub
        ''' <summary>A deleted table or feature class of a folder or geodatabase on disk loses its files.</summary>
        Friend Sub DatasetDeleted(ByVal t As MemTable)
            If Folder IsNot Nothing Then ShapefileFiles.DeleteFiles(Folder, t.Name, False)
            If DbFolder IsNot Nothing Then DeleteDatabaseTable(t)
        End Sub

        ''' <summary>The object id field's name: FID in a shapefile, OID in a dBASE table, else OBJECTID.</summary>
        Friend Function OIDNameFor(ByVal t As MemTable) As String
            If Folder Is Nothing Then Return "OBJECTID"
            Return If(TypeOf t Is MemFeatureClass, "FID", "OID")
        End Function

        ''' <summary>The field a table of this workspace gets for the one asked: in a folder on disk the
        ''' object id field takes the shapefile's name and other names are cut to the 10 characters
        ''' of a dBASE field, as the host does.</summary>
        Friend Function FieldFor(ByVal t As MemTable, ByVal f As IField) As IField
            If Folder Is Nothing OrElse f.Type = esriFieldType.esriFieldTypeGeometry Then Return f
            Dim sName As String = If(f.Type = esriFieldType.esriFieldTypeOID, OIDNameFor(t), ShapefileFiles.DbfName(f.Name))
            If sName = f.Name OrElse Not TypeOf f Is IClone Then Return f
            Dim c As IFieldEdit = CType(CType(f, IClone).Clone(), IFieldEdit)
            c.Name_2 = sName
            Return c
        End Function
    End Class

    ''' <summary>A dBASE logical field, held as the text "T" or "F" (the host has no yes/no field type).</summary>
    Friend Class LogicalField
        Inherits Field
    End Class

    ''' <summary>Reading and writing the files of shapefiles and dBASE tables.</summary>
    Friend Module ShapefileFiles
        Private ReadOnly SideFiles As String() = {".shp", ".shx", ".dbf", ".cpg", ".prj", ".sbn", ".sbx"}

        ''' <summary>The path as it is on disk: "\" is a separator and each part is matched without
        ''' case when it is not there as written. Nothing when a part is not found.</summary>
        Friend Function RealPath(ByVal sPath As String) As String
            If String.IsNullOrEmpty(sPath) Then Return Nothing
            Dim s As String = sPath.Replace("\"c, "/"c)
            If s.Length > 1 Then s = s.TrimEnd("/"c)
            If Directory.Exists(s) OrElse File.Exists(s) Then Return s
            Dim sCur As String = If(s.StartsWith("/"), "/", Directory.GetCurrentDirectory())
            For Each sPart As String In s.Split("/"c).Where(Function(p) p <> "")
                Dim sNext As String = IO.Path.Combine(sCur, sPart)
                If Not Directory.Exists(sNext) AndAlso Not File.Exists(sNext) Then
                    If Not Directory.Exists(sCur) Then Return Nothing
                    sNext = Directory.GetFileSystemEntries(sCur).FirstOrDefault(Function(e) String.Equals(IO.Path.GetFileName(e), sPart, StringComparison.OrdinalIgnoreCase))
                    If sNext Is Nothing Then Return Nothing
                End If
                sCur = sNext
            Next
            Return sCur
        End Function

        ''' <summary>The file of that name in the folder, matched without case; Nothing when there is none.</summary>
        Friend Function FileIn(ByVal sFolder As String, ByVal sFileName As String) As String
            Dim s As String = IO.Path.Combine(sFolder, sFileName)
            If File.Exists(s) Then Return s
            Return Directory.GetFiles(sFolder).FirstOrDefault(Function(f) String.Equals(IO.Path.GetFileName(f), sFileName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>True when the folder on disk holds a file for the dataset (the name with or without
        ''' its .shp, .dbf or .asc extension).</summary>
        Friend Function HasDataset(ByVal sFolder As String, ByVal sName As String) As Boolean
            Dim sReal As String = RealPath(sFolder)
            If sReal Is Nothing OrElse Not Directory.Exists(sReal) Then Return False
            Dim sExt As String = IO.Path.GetExtension(sName).ToLowerInvariant()
            If sExt = ".shp" OrElse sExt = ".dbf" OrElse sExt = ".asc" Then Return FileIn(sReal, sName) IsNot Nothing
            Return {".shp", ".dbf", ".asc"}.Any(Function(e) FileIn(sReal, sName & e) IsNot Nothing)
        End Function

        ''' <summary>A dBASE field name: at most 10 characters.</summary>
        Friend Function DbfName(ByVal sName As String) As String
            Return If(sName.Length > 10, sName.Substring(0, 10), sName)
        End Function

        ''' <summary>The encoding the .cpg file beside the .dbf names; Nothing (the .dbf's own) without one.</summary>
        Private Function EncodingOf(ByVal sFolder As String, ByVal sName As String) As Text.Encoding
            Dim sCpg As String = FileIn(sFolder, sName & ".cpg")
            If sCpg Is Nothing Then Return Nothing
            Dim s As String = File.ReadAllText(sCpg).Trim()
            Try
                Dim iCode As Integer
                If Integer.TryParse(s, iCode) Then Return Text.Encoding.GetEncoding(iCode)
                Return Text.Encoding.GetEncoding(s)
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>A feature class from a shapefile: FID, Shape, then the fields of its .dbf.</summary>
        Friend Function ReadFeatureClass(ByVal ws As MemWorkspace, ByVal sShp As String, ByVal sName As String) As MemFeatureClass
            Dim sFolder As String = IO.Path.GetDirectoryName(sShp)
            Dim sDbf As String = FileIn(sFolder, sName & ".dbf")
            If sDbf Is Nothing Then Throw New FileNotFoundException("The shapefile has no .dbf file: " & sShp)
            Using shp As Stream = File.OpenRead(sShp), dbf As Stream = File.OpenRead(sDbf)
                Using r As ShapefileReader = Shapefile.OpenRead(shp, dbf, New ShapefileReaderOptions With {.Encoding = EncodingOf(sFolder, sName)})
                    Dim gd As New GeometryDef
                    gd.GeometryType_2 = GeometryTypeOf(r.ShapeType)
                    Dim flds As New Fields
                    flds.AddField(NewField("FID", esriFieldType.esriFieldTypeOID, 4))
                    Dim fShape As Field = NewField("Shape", esriFieldType.esriFieldTypeGeometry, 0)
                    fShape.GeometryDef_2 = gd
                    flds.AddField(fShape)
                    For Each df As DbfField In r.Fields
                        flds.AddField(FieldOf(df))
                    Next
                    Dim fc As New MemFeatureClass(ws, sName, flds, "Shape", esriFeatureType.esriFTSimple)
                    Dim iDim As Integer = DimensionOf(gd.GeometryType)
                    Dim deleted As Boolean
                    While r.Read(deleted)
                        If deleted Then Continue While
                        Dim row As MemRow = fc.NewRow()
                        Dim g As NTS.Geometry = r.Geometry
                        If g IsNot Nothing AndAlso Not g.IsEmpty Then row.Values(fc.ShapeIndex) = NtsConvert.FromNts(g, iDim, Nothing)
                        ReadValues(fc, r.Fields, row)
                        AddLoadedRow(fc, row)
                    End While
                    Return fc
                End Using
            End Using
        End Function

        ''' <summary>A table from a dBASE file: OID, then its fields.</summary>
        Friend Function ReadTable(ByVal ws As MemWorkspace, ByVal sDbf As String, ByVal sName As String) As MemTable
            Using dbf As Stream = File.OpenRead(sDbf)
                Using r As New DbfReader(dbf, EncodingOf(IO.Path.GetDirectoryName(sDbf), sName))
                    Dim flds As New Fields
                    flds.AddField(NewField("OID", esriFieldType.esriFieldTypeOID, 4))
                    For Each df As DbfField In r.Fields
                        flds.AddField(FieldOf(df))
                    Next
                    Dim t As New MemTable(ws, sName, flds)
                    Dim deleted As Boolean
                    While r.Read(deleted)
                        If deleted Then Continue While
                        Dim row As MemRow = t.NewRow()
                        ReadValues(t, r.Fields, row)
                        AddLoadedRow(t, row)
                    End While
                    Return t
                End Using
            End Using
        End Function

        ''' <summary>Adds a row read from a file with the next object id, counted from 0 as in a shapefile.</summary>
        Private Sub AddLoadedRow(ByVal t As MemTable, ByVal row As MemRow)
            row.mOID = t.mNextOID
            t.mNextOID += 1
            t.StoreRow(row)
        End Sub

        Private Function NewField(ByVal sName As String, ByVal type As esriFieldType, ByVal iLength As Integer) As Field
            Dim f As New Field
            f.Name_2 = sName : f.Type_2 = type : f.Length_2 = iLength
            Return f
        End Function

        ''' <summary>The field for a dBASE field: character text, numeric without decimals a long integer
        ''' (wider ones a double), numeric with decimals or float a double, date, logical.</summary>
        Private Function FieldOf(ByVal df As DbfField) As Field
            Select Case True
                Case TypeOf df Is DbfCharacterField : Return NewField(df.Name, esriFieldType.esriFieldTypeString, df.Length)
                Case TypeOf df Is DbfNumericInt32Field : Return NewField(df.Name, esriFieldType.esriFieldTypeInteger, 4)
                Case TypeOf df Is DbfDateField : Return NewField(df.Name, esriFieldType.esriFieldTypeDate, 8)
                Case TypeOf df Is DbfLogicalField
                    Dim f As New LogicalField
                    f.Name_2 = df.Name : f.Type_2 = esriFieldType.esriFieldTypeString : f.Length_2 = 1
                    Return f
                Case df.FieldType = DbfType.Numeric OrElse df.FieldType = DbfType.Float : Return NewField(df.Name, esriFieldType.esriFieldTypeDouble, 8)
                Case Else : Return NewField(df.Name, esriFieldType.esriFieldTypeString, df.Length)
            End Select
        End Function

        Private Sub ReadValues(ByVal t As MemTable, ByVal fields As DbfFieldCollection, ByVal row As MemRow)
            For k As Integer = 0 To fields.Count - 1
                Dim i As Integer = t.FindField(fields(k).Name)
                Dim v As Object = fields(k).Value
                If i < 0 OrElse v Is Nothing Then Continue For
                If TypeOf v Is Boolean Then
                    v = If(CBool(v), "T", "F")
                ElseIf TypeOf v Is Long OrElse TypeOf v Is Decimal Then
                    v = Convert.ToDouble(v)
                ElseIf TypeOf v Is String AndAlso t.mFields.Field(i).Type <> esriFieldType.esriFieldTypeString Then
                    Continue For
                End If
                row.Values(i) = v
            Next
        End Sub

        ''' <summary>Writes the table or feature class to its files in its workspace's folder (.shp, .shx,
        ''' .dbf and .cpg, or .dbf and .cpg for a table), rows in object id order; a .prj stays.</summary>
        Friend Sub Write(ByVal t As MemTable)
            Dim sFolder As String = t.mWorkspace.Folder
            Dim dbfFields As New List(Of DbfField), cols As New List(Of Integer)
            For i As Integer = 0 To t.mFields.FieldCount - 1
                Dim df As DbfField = DbfFieldOf(t.mFields.Field(i))
                If df Is Nothing OrElse dbfFields.Any(Function(x) String.Equals(x.Name, df.Name, StringComparison.OrdinalIgnoreCase)) Then Continue For
                dbfFields.Add(df)
                cols.Add(i)
            Next
            Dim rows As DataRow() = t.Data.Select("", t.OIDFieldName)
            Dim files As New Dictionary(Of String, Byte())
            Dim fc As MemFeatureClass = TryCast(t, MemFeatureClass)
            Dim dbf As New MemoryStream
            If fc Is Nothing Then
                Using w As New DbfWriter(dbf, dbfFields, Text.Encoding.UTF8)
                    For Each dr As DataRow In rows
                        SetValues(w.Fields, dr, cols)
                        w.Write()
                    Next
                End Using
            Else
                Dim shp As New MemoryStream, shx As New MemoryStream
                Dim opts As New ShapefileWriterOptions(ShapeTypeOf(fc, sFolder), dbfFields.ToArray()) With {.Encoding = Text.Encoding.UTF8}
                Using w As ShapefileWriter = Shapefile.OpenWrite(shp, shx, dbf, Nothing, opts)
                    For Each dr As DataRow In rows
                        w.Geometry = NtsShape(TryCast(dr(fc.ShapeIndex), IGeometry), opts.ShapeType)
                        SetValues(w.Fields, dr, cols)
                        w.Write()
                    Next
                End Using
                files(".shp") = shp.ToArray()
                files(".shx") = shx.ToArray()
            End If
            files(".dbf") = dbf.ToArray()
            files(".cpg") = Text.Encoding.ASCII.GetBytes("UTF-8")
            DeleteFiles(sFolder, t.Name, True)
            For Each kv As KeyValuePair(Of String, Byte()) In files
                File.WriteAllBytes(IO.Path.Combine(sFolder, t.Name & kv.Key), kv.Value)
            Next
        End Sub

        ''' <summary>Deletes the files of a dataset (matched without case); the .prj too unless bKeepPrj.</summary>
        Friend Sub DeleteFiles(ByVal sFolder As String, ByVal sName As String, ByVal bKeepPrj As Boolean)
            If Not Directory.Exists(sFolder) Then Return
            For Each sFile As String In Directory.GetFiles(sFolder)
                Dim sExt As String = IO.Path.GetExtension(sFile).ToLowerInvariant()
                If Not String.Equals(IO.Path.GetFileNameWithoutExtension(sFile), sName, StringComparison.OrdinalIgnoreCase) Then Continue For
                If SideFiles.Contains(sExt) AndAlso Not (bKeepPrj AndAlso sExt = ".prj") Then File.Delete(sFile)
            Next
        End Sub

        ''' <summary>The dBASE field for a field; Nothing for the object id, shape and other fields a
        ''' .dbf can't hold.</summary>
        Private Function DbfFieldOf(ByVal f As IField) As DbfField
            Dim sName As String = DbfName(f.Name)
            If TypeOf f Is LogicalField Then Return New DbfLogicalField(sName, 1)
            Select Case f.Type
                Case esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeGUID, esriFieldType.esriFieldTypeGlobalID
                    Return New DbfCharacterField(sName, Math.Min(254, Math.Max(1, f.Length)))
                Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger
                    Return New DbfNumericInt32Field(sName)
                Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                    Return New DbfNumericDoubleField(sName)
                Case esriFieldType.esriFieldTypeDate
                    Return New DbfDateField(sName, 8)
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Sub SetValues(ByVal fields As DbfFieldCollection, ByVal dr As DataRow, ByVal cols As List(Of Integer))
            For k As Integer = 0 To cols.Count - 1
                Dim df As DbfField = fields(k)
                Dim v As Object = dr(cols(k))
                If v Is Nothing OrElse TypeOf v Is DBNull Then
                    df.Value = Nothing
                ElseIf TypeOf df Is DbfCharacterField Then
                    Dim s As String = CStr(v)
                    df.Value = If(s.Length > df.Length, s.Substring(0, df.Length), s)
                ElseIf TypeOf df Is DbfNumericInt32Field Then
                    df.Value = Convert.ToInt32(v)
                ElseIf TypeOf df Is DbfNumericDoubleField Then
                    df.Value = Convert.ToDouble(v)
                ElseIf TypeOf df Is DbfDateField Then
                    df.Value = Convert.ToDateTime(v)
                ElseIf TypeOf df Is DbfLogicalField Then
                    df.Value = "TtYy1".Contains(CStr(v).Trim().PadRight(1).Substring(0, 1))
                End If
            Next
        End Sub

        ''' <summary>The shape type to write: the file's own when it is of the class's kind (so Z and M
        ''' files stay so), else the plain one.</summary>
        Private Function ShapeTypeOf(ByVal fc As MemFeatureClass, ByVal sFolder As String) As ShapeType
            Dim st As ShapeType
            Select Case fc.ShapeType
                Case esriGeometryType.esriGeometryPoint : st = ShapeType.Point
                Case esriGeometryType.esriGeometryMultipoint : st = ShapeType.MultiPoint
                Case esriGeometryType.esriGeometryPolyline : st = ShapeType.PolyLine
                Case esriGeometryType.esriGeometryPolygon : st = ShapeType.Polygon
                Case Else : Throw New COMException("A shapefile holds points, multipoints, lines or polygons: " & fc.Name, &H80040356)
            End Select
            Dim sShp As String = FileIn(sFolder, fc.Name & ".shp")
            If sShp IsNot Nothing Then
                Try
                    Dim old As ShapeType = Shapefile.GetShapeType(sShp)
                    If GeometryTypeOf(old) = fc.ShapeType Then st = old
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ShapefileException
                End Try
            End If
            Return st
        End Function

        Private Function GeometryTypeOf(ByVal st As ShapeType) As esriGeometryType
            If st.IsPoint() Then Return esriGeometryType.esriGeometryPoint
            If st.IsMultiPoint() Then Return esriGeometryType.esriGeometryMultipoint
            If st.IsPolyLine() Then Return esriGeometryType.esriGeometryPolyline
            If st.IsPolygon() Then Return esriGeometryType.esriGeometryPolygon
            Return esriGeometryType.esriGeometryNull
        End Function

        Friend Function DimensionOf(ByVal gt As esriGeometryType) As Integer
            Select Case gt
                Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint : Return 0
                Case esriGeometryType.esriGeometryPolyline : Return 1
                Case Else : Return 2
            End Select
        End Function

        ''' <summary>A shape as NetTopologySuite's geometry; an empty one of the file's kind for none.</summary>
        Private Function NtsShape(ByVal g As IGeometry, ByVal st As ShapeType) As NTS.Geometry
            If g IsNot Nothing AndAlso Not g.IsEmpty Then Return NtsConvert.ToNts(g)
            If st.IsPoint() Then Return NTS.Point.Empty
            If st.IsMultiPoint() Then Return NTS.MultiPoint.Empty
            If st.IsPolyLine() Then Return NTS.MultiLineString.Empty
            Return NTS.MultiPolygon.Empty
        End Function
    End Module
End Namespace

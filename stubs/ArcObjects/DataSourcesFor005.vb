' Part of the ArcObjects stand-in (README: stubs), added for part 005: the OLE DB workspace factory (a
' database reached through ADO.NET, its tables read into memory when the workspace is opened); file and
' personal geodatabases kept as DataSet XML files (<table>.xml, shapes as WKT, with GDB_Domains,
' GDB_Subtypes and GDB_Networks) in the folder the database path names, read and written back; layer
' files (GxLayer; their layers are not read here), the renderer property page id of a feature layer, the
' class breaks' low breaks, IQueryFilter2 and ISpatialReference2.
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Geodatabase
    Public Interface IQueryFilter2
        Inherits IQueryFilter
    End Interface

    Partial Public Class MemWorkspace
        ''' <summary>The folder on disk of a file or personal geodatabase whose tables this workspace reads
        ''' and writes as DataSet XML files; Nothing when it is held in memory only.</summary>
        Friend DbFolder As String
        Private mLoading As Boolean
        Private Shared ReadOnly MetaTables As String() = {"GDB_Domains", "GDB_Subtypes", "GDB_Networks"}

        ''' <summary>The geodatabase at the path: a folder on disk is read; a path whose parent folder is on
        ''' disk is made as a new folder; any other path is held in memory only.</summary>
        Friend Shared Function OpenDatabase(ByVal sPath As String, ByVal wsType As esriWorkspaceType, ByVal factory As IWorkspaceFactory) As MemWorkspace
            Dim sFolder As String = ShapefileFiles.RealPath(sPath)
            If sFolder Is Nothing Then
                Dim sKey As String = Key(sPath)
                Dim iSep As Integer = sKey.LastIndexOf("/"c)
                Dim sParent As String = If(iSep > 0, ShapefileFiles.RealPath(sKey.Substring(0, iSep)), Nothing)
                If sParent Is Nothing OrElse Not IO.Directory.Exists(sParent) OrElse Find(sPath) IsNot Nothing Then Return Open(sPath, wsType, factory)
                sFolder = IO.Path.Combine(sParent, sKey.Substring(iSep + 1))
                IO.Directory.CreateDirectory(sFolder)
            End If
            If Not IO.Directory.Exists(sFolder) Then Return Open(sPath, wsType, factory)
            Dim ws As MemWorkspace = Open(sFolder, wsType, factory)
            SyncLock ws
                If ws.DbFolder Is Nothing Then
                    ws.DbFolder = sFolder
                    For Each t As MemTable In ws.Datasets.ToList()
                        ws.DatasetChanged(t)
                    Next
                End If
                ws.LoadDatabase()
            End SyncLock
            Return ws
        End Function

        ''' <summary>Reads the DataSet XML files of the folder (EPASQLString.xml holding table EPASQLString...)
        ''' as the tables and feature classes it does not hold yet; then GDB_Domains, GDB_Subtypes and
        ''' GDB_Networks give the domains, the subtypes and the geometric networks.</summary>
        Private Sub LoadDatabase()
            Dim meta As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
            Dim tables As New List(Of DataTable)
            For Each f As String In IO.Directory.GetFiles(DbFolder, "*.xml").OrderBy(Function(s) s, StringComparer.Ordinal)
                Dim sName As String = IO.Path.GetFileNameWithoutExtension(f)
                If FindDataset(sName) IsNot Nothing Then Continue For
                Dim ds As New DataSet
                Try
                    ds.ReadXml(f, XmlReadMode.ReadSchema)
                Catch ex As Exception
                    Continue For
                End Try
                Dim t As DataTable = ds.Tables(sName)
                If t Is Nothing OrElse ds.Tables.Count <> 1 Then Continue For
                If MetaTables.Contains(sName, StringComparer.OrdinalIgnoreCase) Then meta(sName) = t Else tables.Add(t)
            Next
            mLoading = True
            Try
                Dim dt As DataTable = Nothing
                If meta.TryGetValue("GDB_Domains", dt) Then
                    For Each g In dt.Rows.Cast(Of DataRow).GroupBy(Function(r) CStr(r("DomainName")))
                        If DomainByName(g.Key) Is Nothing Then Domains.Add(New CodedValueDomain(g.Key, g.Select(Function(r) Tuple.Create(CodeOf(g, r("Code")), CStr(r("Name")))).ToList()))
                    Next
                End If
                For Each t As DataTable In tables.ToList()
                    Try
                        LoadTable(t)
                    Catch ex As Exception
                        Trace.WriteLine("Not read: " & t.TableName & ".xml (" & ex.Message & ")")
                        Datasets.RemoveAll(Function(x) String.Equals(x.Name, t.TableName, StringComparison.OrdinalIgnoreCase))
                        tables.Remove(t)
                    End Try
                Next
                If meta.TryGetValue("GDB_Subtypes", dt) Then
                    For Each r As DataRow In dt.Rows
                        Dim t As MemTable = tables.Select(Function(x) FindDataset(x.TableName)).FirstOrDefault(Function(x) x IsNot Nothing AndAlso SameName(x.Name, CStr(r("ClassName"))))
                        If t Is Nothing Then Continue For
                        t.SubtypeFieldName = CStr(r("SubtypeField"))
                        Dim iCode As Integer = CInt(r("SubtypeCode"))
                        If NotNull(r, "SubtypeName") Then t.AddSubtype(iCode, CStr(r("SubtypeName")))
                        If NotNull(r, "IsDefault") AndAlso CBool(r("IsDefault")) Then t.DefaultSubtypeCode = iCode
                        If NotNull(r, "FieldName") AndAlso NotNull(r, "DomainName") Then t.Domain(iCode, CStr(r("FieldName"))) = DomainByName(CStr(r("DomainName")))
                    Next
                End If
                If meta.TryGetValue("GDB_Networks", dt) Then
                    For Each g In dt.Rows.Cast(Of DataRow).GroupBy(Function(r) CStr(r("NetworkName")))
                        If Networks.Exists(Function(n) SameName(n.Name, g.Key)) Then Continue For
                        CreateGeometricNetwork(g.Key, g.Select(Function(r) TryCast(FindDataset(CStr(r("ClassName"))), IFeatureClass)).Where(Function(c) c IsNot Nothing).ToArray())
                    Next
                End If
            Finally
                mLoading = False
            End Try
        End Sub
        Private Shared Function NotNull(ByVal r As DataRow, ByVal sColumn As String) As Boolean
            Return r.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(r(sColumn))
        End Function
        ''' <summary>A domain's codes are integers when all of them are written as integers, else text.</summary>
        Private Shared Function CodeOf(ByVal rows As IEnumerable(Of DataRow), ByVal v As Object) As Object
            Dim i As Integer
            If rows.All(Function(r) Integer.TryParse(CStr(r("Code")), i)) Then Return CInt(v)
            Return CStr(v)
        End Function

        ''' <summary>Puts a copy of a DataTable (its columns and rows) into the workspace as a table, in place of
        ''' any dataset of that name. A column's extended properties may give its field type (FieldType, e.g.
        ''' esriFieldTypeOID), its shapes' kind (GeometryType: the column holds shapes as WKT and the table is
        ''' a feature class) and its domain (Domain); an integer column OBJECTID is the object id. The table's
        ''' extended property FeatureDataset names the feature dataset a feature class is in.</summary>
        Friend Sub LoadTable(ByVal dt As DataTable)
            Datasets.RemoveAll(Function(t) String.Equals(t.Name, dt.TableName, StringComparison.OrdinalIgnoreCase))
            Dim fields As New Fields
            Dim sShape As String = Nothing, sOID As String = Nothing
            For Each c As DataColumn In dt.Columns
                Dim f As New Field
                f.Name_2 = c.ColumnName
                Dim sType As String = CStr(c.ExtendedProperties("FieldType"))
                Dim sGeometry As String = CStr(c.ExtendedProperties("GeometryType"))
                If sGeometry <> "" Then
                    Dim gd As New GeometryDef
                    gd.GeometryType_2 = CType([Enum].Parse(GetType(Geometry.esriGeometryType), sGeometry, True), Geometry.esriGeometryType)
                    f.Type_2 = esriFieldType.esriFieldTypeGeometry : f.GeometryDef_2 = gd
                    sShape = c.ColumnName
                ElseIf sType <> "" Then
                    f.Type_2 = CType([Enum].Parse(GetType(esriFieldType), sType, True), esriFieldType)
                    f.Length_2 = If(c.MaxLength > 0, c.MaxLength, If(f.Type = esriFieldType.esriFieldTypeString, 255, 0))
                Else
                    Select Case System.Type.GetTypeCode(c.DataType)
                        Case TypeCode.Int16 : f.Type_2 = esriFieldType.esriFieldTypeSmallInteger
                        Case TypeCode.Int32, TypeCode.Int64, TypeCode.Byte : f.Type_2 = esriFieldType.esriFieldTypeInteger
                        Case TypeCode.Single : f.Type_2 = esriFieldType.esriFieldTypeSingle
                        Case TypeCode.Double, TypeCode.Decimal : f.Type_2 = esriFieldType.esriFieldTypeDouble
                        Case TypeCode.DateTime : f.Type_2 = esriFieldType.esriFieldTypeDate
                        Case Else : f.Type_2 = esriFieldType.esriFieldTypeString : f.Length_2 = Math.Max(c.MaxLength, 255)
                    End Select
                    If f.Type = esriFieldType.esriFieldTypeInteger AndAlso String.Equals(c.ColumnName, "OBJECTID", StringComparison.OrdinalIgnoreCase) Then f.Type_2 = esriFieldType.esriFieldTypeOID
                End If
                If f.Type = esriFieldType.esriFieldTypeOID Then sOID = c.ColumnName
                If CStr(c.ExtendedProperties("Domain")) <> "" Then f.Domain_2 = DomainByName(CStr(c.ExtendedProperties("Domain")))
                fields.AddField(f)
            Next
            Dim wasLoading As Boolean = mLoading
            mLoading = True
            Dim table As MemTable
            Try
                table = CType(If(sShape Is Nothing, CreateTable(dt.TableName, fields, Nothing, Nothing, ""),
                    CreateFeatureClass(dt.TableName, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, sShape, "")), MemTable)
                Dim iDim As Integer = If(sShape Is Nothing, 0, ShapefileFiles.DimensionOf(CType(table, MemFeatureClass).ShapeType))
                For Each dr As DataRow In dt.Rows
                    Dim r As MemRow = table.NewRow()
                    For Each c As DataColumn In dt.Columns
                        Dim v As Object = dr(c)
                        If c.ColumnName = sShape AndAlso Not IsDBNull(v) AndAlso CStr(v).Trim() <> "" Then v = Geometry.NtsConvert.FromNts(New NetTopologySuite.IO.WKTReader().Read(CStr(v)), iDim, Nothing)
                        r.Values(table.FindField(c.ColumnName)) = v
                    Next
                    ' SHAPE_Length and SHAPE_Area follow the shape, as when a feature is stored.
                    If sShape IsNot Nothing Then CType(r, MemFeature).Shape = TryCast(r.Values(table.FindField(sShape)), Geometry.IGeometry)
                    If sOID IsNot Nothing AndAlso Not IsDBNull(dr(sOID)) Then r.mOID = CInt(dr(sOID))
                    table.StoreRow(r)
                    table.mNextOID = Math.Max(table.mNextOID, r.mOID + 1)
                Next
                Dim sFeatureDataset As String = CStr(dt.ExtendedProperties("FeatureDataset"))
                If sFeatureDataset <> "" AndAlso TypeOf table Is MemFeatureClass Then
                    If Not FeatureDatasets.Exists(Function(d) SameName(d.Name, sFeatureDataset)) Then CreateFeatureDataset(sFeatureDataset, Nothing)
                    CType(table, MemFeatureClass).mFeatureDataset = CType(OpenFeatureDataset(sFeatureDataset), MemFeatureDataset)
                End If
            Finally
                mLoading = wasLoading
            End Try
            DatasetChanged(table)
        End Sub

        ''' <summary>Writes a table or feature class of a geodatabase folder as its DataSet XML file.</summary>
        Private Sub WriteDatabaseTable(ByVal t As MemTable)
            Dim dt As New DataTable(t.Name)
            Dim fc As MemFeatureClass = TryCast(t, MemFeatureClass)
            If fc IsNot Nothing AndAlso fc.FeatureDatasetOf IsNot Nothing Then dt.ExtendedProperties("FeatureDataset") = fc.FeatureDatasetOf.Name
            For i As Integer = 0 To t.mFields.FieldCount - 1
                Dim f As IField = t.mFields.Field(i)
                Dim dataType As System.Type = If(TypeOf f Is Field, CType(f, Field).DataType(), GetType(String))
                Dim c As DataColumn = dt.Columns.Add(f.Name, If(dataType Is GetType(Object), GetType(String), dataType))
                c.ExtendedProperties("FieldType") = f.Type.ToString()
                If f.Type = esriFieldType.esriFieldTypeString AndAlso f.Length > 0 Then c.MaxLength = f.Length
                If fc IsNot Nothing AndAlso i = fc.ShapeIndex Then c.ExtendedProperties("GeometryType") = fc.ShapeType.ToString()
                If f.Domain IsNot Nothing Then c.ExtendedProperties("Domain") = f.Domain.Name
            Next
            For Each src As DataRow In t.Data.Select("", t.OIDFieldName)
                Dim dr As DataRow = dt.NewRow()
                For i As Integer = 0 To dt.Columns.Count - 1
                    Dim v As Object = src(i)
                    If TypeOf v Is Geometry.IGeometry Then
                        v = If(CType(v, Geometry.IGeometry).IsEmpty, DBNull.Value, CObj(New NetTopologySuite.IO.WKTWriter(2).Write(Geometry.NtsConvert.ToNts(CType(v, Geometry.IGeometry)))))
                    ElseIf Not IsDBNull(v) AndAlso dt.Columns(i).DataType Is GetType(String) AndAlso Not TypeOf v Is String Then
                        v = DBNull.Value
                    End If
                    If TypeOf v Is String AndAlso dt.Columns(i).MaxLength > 0 AndAlso CStr(v).Length > dt.Columns(i).MaxLength Then v = CStr(v).Substring(0, dt.Columns(i).MaxLength)
                    dr(i) = v
                Next
                dt.Rows.Add(dr)
            Next
            WriteXmlTable(dt)
        End Sub

        ''' <summary>Writes the domains (GDB_Domains: one row per coded value), the subtypes (GDB_Subtypes: one
        ''' row per subtype, and per subtype field domain) and the networks (GDB_Networks: one row per edge
        ''' class) of a geodatabase folder; a file is written once there is something to write in it.</summary>
        Friend Sub WriteDatabaseMeta()
            If DbFolder Is Nothing OrElse mLoading Then Return
            Dim dom As DataTable = MetaTable("GDB_Domains", "DomainName", "Code", "Name")
            For Each d As ICodedValueDomain In Domains.OfType(Of ICodedValueDomain)()
                For i As Integer = 0 To d.CodeCount - 1
                    dom.Rows.Add(CType(d, IDomain).Name, CStr(d.Value(i)), d.Name(i))
                Next
            Next
            Dim st As DataTable = MetaTable("GDB_Subtypes", "ClassName", "SubtypeField", "SubtypeCode", "SubtypeName", "IsDefault", "FieldName", "DomainName")
            For Each t As MemTable In Datasets.Where(Function(x) x.HasSubtype)
                For Each kv As KeyValuePair(Of Integer, String) In t.mSubtypes
                    st.Rows.Add(t.Name, t.SubtypeFieldName, kv.Key, kv.Value, kv.Key = t.DefaultSubtypeCode, DBNull.Value, DBNull.Value)
                Next
                For Each kv As KeyValuePair(Of String, IDomain) In t.mSubtypeDomains.Where(Function(x) x.Value IsNot Nothing)
                    Dim parts As String() = kv.Key.Split("|"c)
                    st.Rows.Add(t.Name, t.SubtypeFieldName, CInt(parts(0)), DBNull.Value, DBNull.Value, parts(1), kv.Value.Name)
                Next
            Next
            Dim nets As DataTable = MetaTable("GDB_Networks", "NetworkName", "ClassName")
            For Each n As MemGeometricNetwork In Networks
                Dim e As IEnumFeatureClass = n.ClassesByType(esriFeatureType.esriFTSimpleEdge)
                Dim fc As IFeatureClass = e.Next()
                While fc IsNot Nothing
                    nets.Rows.Add(n.Name, CType(fc, IDataset).Name)
                    fc = e.Next()
                End While
            Next
            For Each dt As DataTable In {dom, st, nets}
                If dt.Rows.Count > 0 OrElse IO.File.Exists(IO.Path.Combine(DbFolder, dt.TableName & ".xml")) Then WriteXmlTable(dt)
            Next
        End Sub
        Private Shared Function MetaTable(ByVal sName As String, ParamArray columns As String()) As DataTable
            Dim dt As New DataTable(sName)
            For Each c As String In columns
                dt.Columns.Add(c, If(c = "SubtypeCode", GetType(Integer), If(c = "IsDefault", GetType(Boolean), GetType(String))))
            Next
            Return dt
        End Function
        Private Sub WriteXmlTable(ByVal dt As DataTable)
            Dim ds As New DataSet
            ds.Tables.Add(dt)
            Dim sFile As String = IO.Path.Combine(DbFolder, dt.TableName & ".xml")
            Try
                ds.WriteXml(sFile & ".tmp", XmlWriteMode.WriteSchema)
                If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
                IO.File.Move(sFile & ".tmp", sFile)
            Catch ex As IO.IOException
                Trace.WriteLine("Not written: " & sFile & " (" & ex.Message & ")")
            End Try
        End Sub
        ''' <summary>A deleted table or feature class of a geodatabase folder loses its file.</summary>
        Private Sub DeleteDatabaseTable(ByVal t As MemTable)
            Dim sFile As String = ShapefileFiles.FileIn(DbFolder, t.Name & ".xml")
            If sFile IsNot Nothing Then IO.File.Delete(sFile)
            WriteDatabaseMeta()
        End Sub
    End Class

    ''' <summary>A coded value domain: its codes and their names.</summary>
    Public Class CodedValueDomain
        Implements ICodedValueDomain
        Private ReadOnly mValues As List(Of Tuple(Of Object, String))
        Friend Sub New(ByVal sName As String, ByVal values As List(Of Tuple(Of Object, String)))
            Name = sName : mValues = values
        End Sub
        Public Property Name As String Implements IDomain.Name
        Public ReadOnly Property Type As esriDomainType Implements IDomain.Type
            Get
                Return esriDomainType.esriDTCodedValue
            End Get
        End Property
        Public ReadOnly Property CodeCount As Integer Implements ICodedValueDomain.CodeCount
            Get
                Return mValues.Count
            End Get
        End Property
        Public ReadOnly Property Value(ByVal Index As Integer) As Object Implements ICodedValueDomain.Value
            Get
                Return mValues(Index).Item1
            End Get
        End Property
        Public ReadOnly Property CodeName(ByVal Index As Integer) As String Implements ICodedValueDomain.Name
            Get
                Return mValues(Index).Item2
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    ''' <summary>A file or personal geodatabase: a folder on disk of DataSet XML files (MemWorkspace.OpenDatabase).</summary>
    Public MustInherit Class GeodatabaseFolderFactory
        Inherits MemWorkspaceFactory
        Public Overrides Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
            Return MemWorkspace.OpenDatabase(fileName, WorkspaceType, Me)
        End Function
        Public Overrides Function IsWorkspace(ByVal fileName As String) As Boolean
            Return MyBase.IsWorkspace(fileName) OrElse IO.Directory.Exists(If(ShapefileFiles.RealPath(fileName), ""))
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesOleDB
    ''' <summary>A database reached by the connection string of the property CONNECTSTRING, through the ADO.NET
    ''' provider the string chooses: OleDb when it names a Provider, else Npgsql (PostgreSQL), when that
    ''' provider is loaded beside the program. Opening reads every table of the database into the
    ''' workspace held in memory for that string.</summary>
    Public Class OLEDBWorkspaceFactory
        Implements IWorkspaceFactory
        Public ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
            Get
                Return esriWorkspaceType.esriRemoteDatabaseWorkspace
            End Get
        End Property
        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw New COMException("An OLE DB workspace is opened from its connection properties.")
        End Function
        Public Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Return False
        End Function
        Public Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Dim cs As String = CStr(ConnectionProperties.GetProperty("CONNECTSTRING"))
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = cs}
            Dim factory As DbProviderFactory
            If b.ContainsKey("Provider") Then
                factory = System.Data.OleDb.OleDbFactory.Instance
            Else
                Dim t As Type = Type.GetType("Npgsql.NpgsqlFactory, Npgsql")
                If t Is Nothing Then Throw New COMException("No database provider for the connection string is loaded.")
                factory = CType(t.GetField("Instance").GetValue(Nothing), DbProviderFactory)
            End If
            Dim ws As MemWorkspace = MemWorkspace.Open("oledb/" & cs.GetHashCode().ToString("x8"), WorkspaceType, Me)
            Using c As DbConnection = factory.CreateConnection()
                c.ConnectionString = cs
                c.Open()
                For Each tr As DataRow In c.GetSchema("Tables").Rows
                    Dim name As String = CStr(tr("table_name"))
                    Dim dt As New DataTable(name)
                    Dim cmd As DbCommand = c.CreateCommand()
                    cmd.CommandText = "SELECT * FROM " & name
                    Using r As DbDataReader = cmd.ExecuteReader()
                        dt.Load(r)
                    End Using
                    ws.LoadTable(dt)
                Next
            End Using
            Return ws
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Catalog
    Public Interface IGxFile
        Property Path As String
    End Interface
    ''' <summary>A layer file (.lyr): the file's layer is not read here, and asking for it says so.</summary>
    Public Class GxLayer
        Implements IGxLayer, IGxFile
        Public Property Path As String Implements IGxFile.Path
        Public Property Layer As ILayer Implements IGxLayer.Layer
            Get
                Throw New COMException("Layer files are not read here: " & Path)
            End Get
            Set(ByVal value As ILayer)
                Throw New COMException("Layer files are not written here: " & Path)
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Partial Public Interface IGeoFeatureLayer
        Property RendererPropertyPageClassID As UID
    End Interface
    Partial Public Class FeatureLayer
        Public Property RendererPropertyPageClassID As UID Implements IGeoFeatureLayer.RendererPropertyPageClassID
    End Class
    Partial Public Interface IClassBreaksUIProperties
        Property LowBreak(ByVal index As Integer) As Double
    End Interface
    Partial Public Class ClassBreaksRenderer
        Private ReadOnly mLowBreaks As New Dictionary(Of Integer, Double)
        Public Property LowBreak(ByVal index As Integer) As Double Implements IClassBreaksUIProperties.LowBreak
            Get
                Return If(mLowBreaks.ContainsKey(index), mLowBreaks(index), If(index = 0, MinimumBreak, Break(index - 1)))
            End Get
            Set(ByVal value As Double)
                mLowBreaks(index) = value
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Interface ISpatialReference2
        Inherits ISpatialReference
    End Interface
End Namespace

' Part of the ArcObjects stand-in (README: stubs), added for part 005: the OLE DB workspace factory (a
' database reached through ADO.NET, its tables read into memory when the workspace is opened), tables of
' an Access database kept as DataSet XML files (<table>.xml) in the folder the database path names, layer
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
        ''' <summary>Puts a copy of a DataTable (its columns and rows) into the workspace as a table, in place of
        ''' any dataset of that name.</summary>
        Friend Sub LoadTable(ByVal dt As DataTable)
            Datasets.RemoveAll(Function(t) String.Equals(t.Name, dt.TableName, StringComparison.OrdinalIgnoreCase))
            Dim fields As New Fields
            For Each c As DataColumn In dt.Columns
                Dim f As New Field
                f.Name_2 = c.ColumnName
                Select Case System.Type.GetTypeCode(c.DataType)
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Byte : f.Type_2 = esriFieldType.esriFieldTypeInteger
                    Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal : f.Type_2 = esriFieldType.esriFieldTypeDouble
                    Case TypeCode.DateTime : f.Type_2 = esriFieldType.esriFieldTypeDate
                    Case Else : f.Type_2 = esriFieldType.esriFieldTypeString : f.Length_2 = Math.Max(c.MaxLength, 255)
                End Select
                fields.AddField(f)
            Next
            Dim table As ITable = CreateTable(dt.TableName, fields, Nothing, Nothing, "")
            For Each dr As DataRow In dt.Rows
                Dim r As IRow = table.CreateRow()
                For Each c As DataColumn In dt.Columns
                    r.Value(table.FindField(c.ColumnName)) = dr(c)
                Next
                r.Store()
            Next
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    Partial Public Class AccessWorkspaceFactory
        ''' <summary>The in-memory database at the path; when the path is a folder on disk, its DataSet XML files
        ''' (EPASQLString.xml holding table EPASQLString...) are read in as the tables it does not hold yet.</summary>
        Public Overrides Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
            Dim ws As MemWorkspace = MemWorkspace.Open(fileName, WorkspaceType, Me)
            Dim sFolder As String = MemWorkspace.Key(fileName)
            If IO.Directory.Exists(sFolder) Then
                For Each f As String In IO.Directory.GetFiles(sFolder, "*.xml")
                    If ws.FindDataset(IO.Path.GetFileNameWithoutExtension(f)) IsNot Nothing Then Continue For
                    Dim ds As New DataSet
                    Try
                        ds.ReadXml(f, XmlReadMode.ReadSchema)
                    Catch ex As Exception
                        Continue For
                    End Try
                    Dim t As DataTable = ds.Tables(IO.Path.GetFileNameWithoutExtension(f))
                    If t IsNot Nothing AndAlso ds.Tables.Count = 1 Then ws.LoadTable(t)
                Next
            End If
            Return ws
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

' Part of the ArcObjects stand-in (README: stubs): the workspace factories
' (ESRI.ArcGIS.DataSourcesGDB, DataSourcesFile, DataSourcesRaster) and the resolution of a dataset path such as
' C:\data\hydro.gdb\Catchment to the dataset held by the in-memory workspace at C:\data\hydro.gdb. A folder
' on disk is read and written by its files (Shapefile.vb, AsciiGrid.vb).
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase
    Friend Module DataSource
        ''' <summary>The full path of a dataset: its workspace's path and its name.</summary>
        Friend Function PathOf(ByVal ds As IDataset) As String
            Return ds.Workspace.PathName.TrimEnd("\"c, "/"c) & "/" & ds.Name
        End Function

        ''' <summary>The dataset at a path, looked for in the workspace of each parent folder in turn (a
        ''' feature dataset sits between a geodatabase and its feature classes). Paths compare
        ''' case-insensitively, as on the host. A folder on disk holding a file of the dataset
        ''' (rivers.shp, dem.asc...), or a geodatabase folder (.gdb, .mdb), is opened as a workspace;
        ''' the name may carry the file's extension.</summary>
        Friend Function Open(ByVal sPath As String, ByVal bThrow As Boolean) As IDataset
            Dim sName As String = MemWorkspace.Key(sPath)
            Dim sWs As String = sName
            Dim iSep As Integer = sWs.LastIndexOf("/"c)
            Dim sDataset As String = sName.Substring(iSep + 1)
            While iSep > 0
                sWs = sWs.Substring(0, iSep)
                Dim t As IDataset = FindIn(MemWorkspace.Find(sWs), sDataset)
                If t Is Nothing AndAlso ShapefileFiles.HasDataset(sWs, sDataset) Then
                    t = FindIn(MemWorkspace.OpenFolder(sWs, esriWorkspaceType.esriFileSystemWorkspace, New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory), sDataset)
                End If
                Dim sExt As String = IO.Path.GetExtension(sWs).ToLowerInvariant()
                If t Is Nothing AndAlso (sExt = ".gdb" OrElse sExt = ".mdb") AndAlso IO.Directory.Exists(If(ShapefileFiles.RealPath(sWs), "")) Then
                    t = FindIn(CType(If(sExt = ".gdb", New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(sWs, 0), New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory().OpenFromFile(sWs, 0)), MemWorkspace), sDataset)
                End If
                If t IsNot Nothing Then Return t
                iSep = sWs.LastIndexOf("/"c)
            End While
            If bThrow Then Throw New COMException("The dataset was not found: " & sPath, &H80040351)
            Return Nothing
        End Function

        ''' <summary>The dataset of that name in the workspace, or of that name less a .shp, .dbf or .asc extension.</summary>
        Private Function FindIn(ByVal ws As MemWorkspace, ByVal sDataset As String) As IDataset
            If ws Is Nothing Then Return Nothing
            Dim t As IDataset = ws.FindAny(sDataset)
            Dim sExt As String = IO.Path.GetExtension(sDataset).ToLowerInvariant()
            If t Is Nothing AndAlso (sExt = ".shp" OrElse sExt = ".dbf" OrElse sExt = ".asc") Then t = ws.FindAny(IO.Path.GetFileNameWithoutExtension(sDataset))
            Return t
        End Function
    End Module
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    ''' <summary>Opens the in-memory workspace kept under a path; the path needs no file on disk
    ''' (file and personal geodatabases are folders on disk: DataSourcesFor005.vb).</summary>
    Public MustInherit Class MemWorkspaceFactory
        Implements IWorkspaceFactory
        Public MustOverride ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
        Public Overridable Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return MemWorkspace.Open(fileName, WorkspaceType, Me)
        End Function
        ''' <summary>Opens the workspace the connection properties name: DATABASE (or a path in
        ''' DATABASE, SERVER and INSTANCE together, for a server connection).</summary>
        Public Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Dim parts As New List(Of String)
            For Each sKey As String In {"SERVER", "INSTANCE", "DATABASE"}
                Dim v As Object = Nothing
                Try
                    v = ConnectionProperties.GetProperty(sKey)
                Catch ex As KeyNotFoundException
                End Try
                If v IsNot Nothing AndAlso CStr(v) <> "" Then parts.Add(CStr(v))
            Next
            If parts.Count = 0 Then Throw New COMException("The connection properties name no database.")
            Return OpenFromFile(String.Join("/", parts), hWnd)
        End Function
        Public Overridable Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Return MemWorkspace.Find(fileName) IsNot Nothing
        End Function
    End Class

    Public Class AccessWorkspaceFactory
        Inherits GeodatabaseFolderFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
    End Class
    Public Class AccessWorkspaceFactoryClass : Inherits AccessWorkspaceFactory
    End Class

    Public Class FileGDBWorkspaceFactory
        Inherits GeodatabaseFolderFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
    End Class
    Public Class FileGDBWorkspaceFactoryClass : Inherits FileGDBWorkspaceFactory
    End Class

    ''' <summary>A server (ArcSDE) database, held in memory like the others.</summary>
    Public Class SdeWorkspaceFactory
        Inherits MemWorkspaceFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriRemoteDatabaseWorkspace
            End Get
        End Property
    End Class
    Public Class SdeWorkspaceFactoryClass : Inherits SdeWorkspaceFactory
    End Class

    ''' <summary>Scratch workspaces: the default one is the in-memory database scratch.gdb in the
    ''' temporary folder; each new one gets a new name there.</summary>
    Public Class ScratchWorkspaceFactory
        Inherits MemWorkspaceFactory
        Implements IScratchWorkspaceFactory
        Private Shared mCount As Integer
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
        Public ReadOnly Property DefaultScratchWorkspace As IWorkspace Implements IScratchWorkspaceFactory.DefaultScratchWorkspace
            Get
                Return OpenFromFile(IO.Path.Combine(IO.Path.GetTempPath(), "scratch.gdb"), 0)
            End Get
        End Property
        Public Function CreateNewScratchWorkspace() As IWorkspace Implements IScratchWorkspaceFactory.CreateNewScratchWorkspace
            Dim i As Integer = Threading.Interlocked.Increment(mCount)
            Return OpenFromFile(IO.Path.Combine(IO.Path.GetTempPath(), "scratch" & i & ".gdb"), 0)
        End Function
    End Class
    Public Class ScratchWorkspaceFactoryClass : Inherits ScratchWorkspaceFactory
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile
    ''' <summary>A folder of shapefiles. A folder on disk gives its .shp files as feature classes and
    ''' its .dbf files without a .shp as tables, and each change is written back to the files
    ''' (Shapefile.vb); a path with no folder on disk gives a workspace held in memory.</summary>
    Public Class ShapefileWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesGDB.MemWorkspaceFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
        Public Overrides Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
            Return MemWorkspace.OpenFolder(fileName, WorkspaceType, Me)
        End Function
        ''' <summary>A folder on disk, or a workspace held in memory at the path.</summary>
        Public Overrides Function IsWorkspace(ByVal fileName As String) As Boolean
            Dim sFolder As String = ShapefileFiles.RealPath(fileName)
            Return MyBase.IsWorkspace(fileName) OrElse (sFolder IsNot Nothing AndAlso IO.Directory.Exists(sFolder))
        End Function
    End Class
    Public Class ShapefileWorkspaceFactoryClass : Inherits ShapefileWorkspaceFactory
    End Class

    ''' <summary>A folder of ArcInfo coverages, held in memory like a shapefile folder.</summary>
    Public Class ArcInfoWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesGDB.MemWorkspaceFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
    End Class
    Public Class ArcInfoWorkspaceFactoryClass : Inherits ArcInfoWorkspaceFactory
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster
    ''' <summary>A folder of rasters (grids, images), held in memory under the folder's path. A folder
    ''' on disk also gives its ESRI ASCII grids (.asc) as rasters (AsciiGrid.vb); rasters saved in it
    ''' stay in memory.</summary>
    Public Class RasterWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesGDB.MemWorkspaceFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
        Public Overrides Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
            Return MemWorkspace.OpenFolder(fileName, WorkspaceType, Me)
        End Function
    End Class
    Public Class RasterWorkspaceFactoryClass : Inherits RasterWorkspaceFactory
    End Class
End Namespace

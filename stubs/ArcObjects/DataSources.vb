' Part of the ArcObjects stand-in (README: stubs): the workspace factories
' (ESRI.ArcGIS.DataSourcesGDB, DataSourcesFile, DataSourcesRaster) and the resolution of a dataset path such as
' C:\data\hydro.gdb\Catchment to the dataset held by the in-memory workspace at C:\data\hydro.gdb.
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
        ''' case-insensitively, as on the host.</summary>
        Friend Function Open(ByVal sPath As String, ByVal bThrow As Boolean) As IDataset
            Dim sName As String = MemWorkspace.Key(sPath)
            Dim sWs As String = sName
            Dim iSep As Integer = sWs.LastIndexOf("/"c)
            Dim sDataset As String = sName.Substring(iSep + 1)
            While iSep > 0
                sWs = sWs.Substring(0, iSep)
                Dim ws As MemWorkspace = MemWorkspace.Find(sWs)
                If ws IsNot Nothing Then
                    Dim t As IDataset = ws.FindAny(sDataset)
                    If t IsNot Nothing Then Return t
                End If
                iSep = sWs.LastIndexOf("/"c)
            End While
            If bThrow Then Throw New COMException("The dataset was not found: " & sPath, &H80040351)
            Return Nothing
        End Function
    End Module
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    ''' <summary>Opens the in-memory workspace kept under a path; the path needs no file on disk.</summary>
    Public MustInherit Class MemWorkspaceFactory
        Implements IWorkspaceFactory
        Public MustOverride ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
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
        Public Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Return MemWorkspace.Find(fileName) IsNot Nothing
        End Function
    End Class

    Public Class AccessWorkspaceFactory
        Inherits MemWorkspaceFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
    End Class
    Public Class AccessWorkspaceFactoryClass : Inherits AccessWorkspaceFactory
    End Class

    Public Class FileGDBWorkspaceFactory
        Inherits MemWorkspaceFactory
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
    ''' <summary>A folder of shapefiles. The stand-in keeps its feature classes in memory under the
    ''' folder's path; they are not read from or written to .shp files.</summary>
    Public Class ShapefileWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesGDB.MemWorkspaceFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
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
    ''' <summary>A folder of rasters (grids, images), held in memory under the folder's path.</summary>
    Public Class RasterWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesGDB.MemWorkspaceFactory
        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
    End Class
    Public Class RasterWorkspaceFactoryClass : Inherits RasterWorkspaceFactory
    End Class
End Namespace

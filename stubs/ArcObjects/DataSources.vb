' Part of the ArcObjects stand-in (README: stubs): the workspace factories
' (ESRI.ArcGIS.DataSourcesGDB) and the resolution of a dataset path such as
' C:\data\hydro.gdb\Catchment to the dataset held by the in-memory workspace at C:\data\hydro.gdb.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase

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
                    Dim t As MemTable = ws.FindDataset(sDataset)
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
        Protected MustOverride ReadOnly Property WorkspaceType As esriWorkspaceType
        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return MemWorkspace.Open(fileName, WorkspaceType, Me)
        End Function
        Public Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Return MemWorkspace.Find(fileName) IsNot Nothing
        End Function
    End Class

    Public Class AccessWorkspaceFactory
        Inherits MemWorkspaceFactory
        Protected Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
    End Class
    Public Class AccessWorkspaceFactoryClass : Inherits AccessWorkspaceFactory
    End Class

    Public Class FileGDBWorkspaceFactory
        Inherits MemWorkspaceFactory
        Protected Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
    End Class
    Public Class FileGDBWorkspaceFactoryClass : Inherits FileGDBWorkspaceFactory
    End Class
End Namespace

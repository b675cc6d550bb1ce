' The host's part of ArcMap, which can't be had here: the stand-in application with its document,
' the extensions loaded into it, the part assemblies registered as registration would, and their
' commands created by ProgID.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.CATIDs

Public Class Host
    Public ReadOnly Doc As New MxDocument
    Public ReadOnly App As ESRI.ArcGIS.Framework.Application
    ''' <summary>The classes of the loaded part assemblies, by CLSID.</summary>
    Private ReadOnly mTypes As New Dictionary(Of Guid, Type)
    Private ReadOnly mAssemblies As New List(Of Assembly)

    ''' <summary>A new application with one document and map, and the framework and the editor loaded as its extensions.</summary>
    Public Sub New()
        App = New ESRI.ArcGIS.Framework.Application(Doc)
        App.AddExtension(New ApFramework9.ApProgWorkMgr)
        App.AddExtension(New ESRI.ArcGIS.Editor.Editor)
        App.AddExtension(New ESRI.ArcGIS.GeoprocessingUI.ArcToolboxExtension)
    End Sub

    ''' <summary>Adds a dataset to the map: a shapefile or a geodatabase's feature class as a feature
    ''' layer, a dBASE table or a geodatabase's table as a standalone table, an ASCII grid as a raster layer.</summary>
    Public Sub AddData(ByVal sPath As String)
        sPath = Path.GetFullPath(sPath)
        Dim sFolder As String = Path.GetDirectoryName(sPath), sName As String = Path.GetFileNameWithoutExtension(sPath)
        If IsGeodatabase(sFolder) Then
            Dim ws As IFeatureWorkspace = CType(New ApFramework9.ApUtilsGen().OpenVectorWorkSpace(sFolder), IFeatureWorkspace)
            Dim t As ITable = ws.OpenTable(Path.GetFileName(sPath))
            If TypeOf t Is IFeatureClass Then
                Doc.FocusMap.AddLayer(New FeatureLayer With {.Name = Path.GetFileName(sPath), .FeatureClass = CType(t, IFeatureClass)})
            Else
                CType(Doc.FocusMap, ITableCollection).AddTable(t)
            End If
            Return
        End If
        Select Case Path.GetExtension(sPath).ToLowerInvariant()
            Case ".shp"
                Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactory().OpenFromFile(sFolder, 0), IFeatureWorkspace)
                Doc.FocusMap.AddLayer(New FeatureLayer With {.Name = sName, .FeatureClass = ws.OpenFeatureClass(sName)})
            Case ".dbf"
                Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactory().OpenFromFile(sFolder, 0), IFeatureWorkspace)
                CType(Doc.FocusMap, ITableCollection).AddTable(ws.OpenTable(sName))
            Case ".asc"
                Dim ws As IRasterWorkspace = CType(New RasterWorkspaceFactory().OpenFromFile(sFolder, 0), IRasterWorkspace)
                Dim layer As New RasterLayer With {.Name = sName}
                layer.CreateFromRaster(ws.OpenRasterDataset(sName).CreateDefaultRaster())
                Doc.FocusMap.AddLayer(layer)
            Case Else
                Throw New ArgumentException("Not a shapefile, dBASE table or ASCII grid: " & sPath)
        End Select
    End Sub

    ''' <summary>True for the path of a file (.gdb) or personal (.mdb) geodatabase.</summary>
    Public Shared Function IsGeodatabase(ByVal sPath As String) As Boolean
        Dim sExt As String = Path.GetExtension(If(sPath, "")).ToLowerInvariant()
        Return sExt = ".gdb" OrElse sExt = ".mdb"
    End Function

    ''' <summary>Loads the part assemblies in the folder and runs each class's ComRegisterFunction
    ''' with its registry key, as registration does.</summary>
    Public Sub RegisterParts(ByVal sFolder As String)
        For Each sFile As String In Directory.GetFiles(sFolder, "*.dll")
            Dim asm As Assembly
            Try
                asm = Assembly.LoadFrom(sFile)
            Catch ex As BadImageFormatException
                Continue For
            End Try
            If mAssemblies.Contains(asm) Then Continue For
            mAssemblies.Add(asm)
            Dim types As Type()
            Try
                types = asm.GetExportedTypes()
            Catch ex As Exception
                Continue For
            End Try
            For Each t As Type In types
                Dim reg As MethodInfo = t.GetMethods(BindingFlags.Public Or BindingFlags.Static).FirstOrDefault(Function(m) m.GetCustomAttributes(GetType(ComRegisterFunctionAttribute), False).Length > 0)
                If reg Is Nothing OrElse t.IsAbstract Then Continue For
                mTypes(t.GUID) = t
                reg.Invoke(Nothing, {"HKEY_CLASSES_ROOT\CLSID\{" & t.GUID.ToString().ToUpperInvariant() & "}"})
            Next
        Next
    End Sub

    ''' <summary>The registered toolbars and menus (IToolBarDef, IMenuDef), in the order registered.</summary>
    Public Function Bars() As List(Of Object)
        Return MxCommandBars.Registered("MxCommandBars").Where(Function(id) mTypes.ContainsKey(id)).Select(Function(id) Activator.CreateInstance(mTypes(id))).ToList()
    End Function

    ''' <summary>The ProgIDs a toolbar or menu lists.</summary>
    Public Shared Function ItemIds(ByVal bar As Object) As List(Of ItemDef)
        Dim items As New List(Of ItemDef)
        Dim n As Integer = If(TypeOf bar Is IToolBarDef, CType(bar, IToolBarDef).ItemCount, CType(bar, IMenuDef).ItemCount)
        For i As Integer = 0 To n - 1
            Dim d As New ItemDef
            If TypeOf bar Is IToolBarDef Then CType(bar, IToolBarDef).GetItemInfo(i, d) Else CType(bar, IMenuDef).GetItemInfo(i, d)
            items.Add(d)
        Next
        Return items
    End Function

    ''' <summary>The commands registered in MxCommands, created, by the category they give in OnCreate.</summary>
    Public Function CommandsByCategory() As SortedDictionary(Of String, List(Of ICommand))
        Dim result As New SortedDictionary(Of String, List(Of ICommand))
        For Each id As Guid In MxCommands.Registered("MxCommands")
            If Not mTypes.ContainsKey(id) Then Continue For
            Dim cmd As ICommand = CreateItem(mTypes(id))
            If cmd Is Nothing Then Continue For
            If Not result.ContainsKey(cmd.Category) Then result(cmd.Category) = New List(Of ICommand)
            result(cmd.Category).Add(cmd)
        Next
        Return result
    End Function

    ''' <summary>The loaded class with this ProgID (its ProgId attribute, else its full name).</summary>
    Public Function Resolve(ByVal sProgId As String) As Type
        For Each asm As Assembly In mAssemblies
            For Each t As Type In asm.GetExportedTypes()
                If ESRI.ArcGIS.Framework.ProgIds.Names(t, sProgId) Then Return t
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Creates an item by its ProgID and hands it the application (OnCreate); Nothing when no class has that ProgID.</summary>
    Public Function CreateItem(ByVal sProgId As String) As Object
        Dim t As Type = Resolve(sProgId)
        If t Is Nothing Then Return Nothing
        Return If(GetType(ICommand).IsAssignableFrom(t), CreateItem(t), Activator.CreateInstance(t))
    End Function

    Private Function CreateItem(ByVal t As Type) As ICommand
        Return If(GetType(ICommand).IsAssignableFrom(t), App.Command(t), Nothing)
    End Function
End Class

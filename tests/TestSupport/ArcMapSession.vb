' Test helper shared by the tests of the parts that run inside ArcMap: a stand-in application with
' a saved document, the framework and editor extensions loaded, the part configuration read, and
' in-memory layers; and a driver that answers a modal dialog by working its controls.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class ArcMapSession
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "arcmap_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Doc As New MxDocument
    Public ReadOnly App As ESRI.ArcGIS.Framework.Application
    Public ReadOnly Workspace As IFeatureWorkspace

    ''' <summary>A new application whose document is saved in a new folder, holding a geodatabase data.gdb.</summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
        App = New ESRI.ArcGIS.Framework.Application(Doc)
        App.AddExtension(New ApFramework9.ApProgWorkMgr)
        App.AddExtension(New ESRI.ArcGIS.Editor.Editor)
        App.AddExtension(New ESRI.ArcGIS.GeoprocessingUI.ArcToolboxExtension)
        App.SaveDocument(Path.Combine(Folder, "test.mxd"))
        Workspace = CType(New FileGDBWorkspaceFactory().OpenFromFile(Path.Combine(Folder, "data.gdb"), 0), IFeatureWorkspace)
        ArcHydroNet.ApConfig.pApp = App
        ArcHydroNet.ApConfig.Editor = Nothing
        If ArcHydroNet.ApConfig.apProgMgr Is Nothing Then
            ArcHydroNet.ApConfig.initConfig("ArcHydroTools.xml")
        Else
            ArcHydroNet.ApConfig.apProgMgr.pApp = App
            ' Each session starts from the configuration as shipped.
            ArcHydroNet.ApConfig.apProgMgr.LoadXml(ArcHydroNet.ApConfig.appPath & "ArcHydroTools.xml")
        End If
    End Sub

    Public ReadOnly Property Map As IMap
        Get
            Return Doc.FocusMap
        End Get
    End Property

    ''' <summary>A feature class, added to the map as a layer of the same name; each field is "NAME"
    ''' (text) or "NAME:type" with type int, double or date.</summary>
    Public Function AddFeatureLayer(ByVal name As String, ByVal shape As esriGeometryType, ParamArray fieldSpecs As String()) As IFeatureLayer
        Dim flds As IFieldsEdit = FieldsOf(fieldSpecs)
        Dim g As IFieldEdit = New Field
        Dim gd As IGeometryDefEdit = New GeometryDef
        gd.GeometryType_2 = shape
        g.Name_2 = "SHAPE" : g.Type_2 = esriFieldType.esriFieldTypeGeometry : g.GeometryDef_2 = gd
        flds.AddField(g)
        Dim fc As IFeatureClass = Workspace.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "SHAPE", "")
        Dim layer As New FeatureLayer With {.Name = name, .FeatureClass = fc}
        Map.AddLayer(layer)
        Return layer
    End Function

    ''' <summary>Runs answer on the first open form of type T once it shows (a modal dialog), then runs call.</summary>
    Public Shared Function Answering(Of T As Form, R)(ByVal answer As Action(Of T), ByVal [call] As Func(Of R)) As R
        Return New DialogDriver(Sub(f) answer(CType(f, T))).Run([call])
    End Function

    Public Shared Function Control(Of C As Control)(ByVal frm As Form, ByVal name As String) As C
        Return CType(frm.Controls.Find(name, True)(0), C)
    End Function
End Class

Partial Public Class ArcMapSession
    ''' <summary>A geodatabase as it is on disk: its folder copied to sCopy beside it and opened from there.</summary>
    Public Shared Function ReadBack(ByVal sGdb As String, ByVal sCopy As String) As IFeatureWorkspace
        Dim sTo As String = Path.Combine(Path.GetDirectoryName(sGdb), sCopy)
        Directory.CreateDirectory(sTo)
        For Each f As String In Directory.GetFiles(sGdb)
            File.Copy(f, Path.Combine(sTo, Path.GetFileName(f)))
        Next
        Dim f2 As IWorkspaceFactory = If(Path.GetExtension(sTo) = ".mdb", CType(New AccessWorkspaceFactory, IWorkspaceFactory), New FileGDBWorkspaceFactory)
        Return CType(f2.OpenFromFile(sTo, 0), IFeatureWorkspace)
    End Function

    ''' <summary>The map's layers and tables take their data from data.gdb as written on disk (read back as disk.gdb).</summary>
    Public Sub UseDataFromDisk()
        Dim ws As IFeatureWorkspace = ReadBack(Path.Combine(Folder, "data.gdb"), "disk.gdb")
        For i As Integer = 0 To Map.LayerCount - 1
            Dim fl As FeatureLayer = TryCast(Map.Layer(i), FeatureLayer)
            If fl IsNot Nothing Then fl.FeatureClass = ws.OpenFeatureClass(fl.Name)
        Next
        Dim tc As ITableCollection = CType(Map, ITableCollection)
        Dim names As List(Of String) = Enumerable.Range(0, tc.TableCount).Select(Function(i) CType(tc.Table(i), IDataset).Name).ToList()
        tc.RemoveAllTables()
        names.ForEach(Sub(n) tc.AddTable(ws.OpenTable(n)))
    End Sub
End Class

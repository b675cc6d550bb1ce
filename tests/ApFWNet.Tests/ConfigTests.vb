Imports Xunit
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9
Imports ArcHydroNet
Imports TestSupport

''' <summary>
''' Tests of the framework's settings: function parameters in the shipped ArcHydroTools.xml and the
''' copyFiles helper.
''' </summary>
Public Class ConfigTests
    <Fact>
    Public Sub FunctionParam_RoundTripsThroughTheShippedConfig()
        ' The session is never used below; it is created only for what its construction sets up
        ' before ApConfig.apProgMgr is read.
        Dim s As New ArcMapSession
        Dim mgr As ApProgWorkMgr = ApConfig.apProgMgr
        ' The current value is saved so the Finally block can write it back, because
        ' SetFunctionParam changes the file on disk.
        Dim before As String = mgr.GetFunctionParam(ApConfig.configNodeName, "SinkEvaluation", "IntegerFactor")
        Try
            Assert.True(mgr.SetFunctionParam(ApConfig.configNodeName, "SinkEvaluation", "IntegerFactor", "500", ""))
            ' A separate manager loads the file from appPath, so the assert proves the value 500
            ' was written to ArcHydroTools.xml and not only kept in memory.
            Dim reread As New ApProgWorkMgr
            reread.LoadXml(ApConfig.appPath & "ArcHydroTools.xml")
            Assert.Equal("500", reread.GetFunctionParam(ApConfig.configNodeName, "SinkEvaluation", "IntegerFactor"))
            ' A parameter that does not exist gives False, and no entry is made for it, as the
            ' default coming back on the next line shows.
            Assert.False(mgr.SetFunctionParam(ApConfig.configNodeName, "SinkEvaluation", "NoSuchParam", "1", ""))
            ' The fourth argument is the default returned for a missing parameter, here 7.
            Assert.Equal("7", mgr.GetFunctionParam(ApConfig.configNodeName, "SinkEvaluation", "NoSuchParam", "7"))
        Finally
            ' Restoring runs even when an assert fails, so the shipped config keeps its value for
            ' other tests.
            mgr.SetFunctionParam(ApConfig.configNodeName, "SinkEvaluation", "IntegerFactor", before, "")
        End Try
    End Sub

    <Fact>
    Public Sub CopyFiles_WithOverwrite_ReplacesAFileTheTargetHolds()
        Dim src As String = IO.Path.Combine(IO.Path.GetTempPath(), "copy_" & Guid.NewGuid().ToString("N"))
        Dim target As String = IO.Path.Combine(src, "lyrFiles")
        IO.Directory.CreateDirectory(target)
        IO.File.WriteAllText(IO.Path.Combine(src, "a.lyr"), "new")
        IO.File.WriteAllText(IO.Path.Combine(src, "b.lyr"), "new")
        ' The target already holds a.lyr with old text, while b.lyr is new to it.
        IO.File.WriteAllText(IO.Path.Combine(target, "a.lyr"), "old")

        ApConfig.copyFiles(src, target, "*.lyr", True)

        ' Both files read new: a.lyr was replaced because the last argument is True, and b.lyr was
        ' copied in.
        Assert.Equal({"new", "new"}, {"a.lyr", "b.lyr"}.Select(Function(f) IO.File.ReadAllText(IO.Path.Combine(target, f))).ToArray())
    End Sub
End Class

''' <summary>
''' Tests of ApInputMgr.VerifyOutput, the check the layer dialog runs on an output before accepting
''' it.
''' </summary>
Public Class VerifyOutputTests
    ''' <summary>An output layer Watershed in the session's geodatabase.</summary>
    Private Shared Function Output(ByVal s As ArcMapSession, ByVal creation As ApLayerCreation) As ApLayer
        ' The Watershed polygon layer is made with the given creation mode; its target data.gdb is
        ' the session's workspace, as the assert on s.Workspace in the new-dataset test shows.
        Dim l As ApLayer = New ApLayers().Create("Watershed", False, ApLayerType.apFeatureLayer, creation, , esriGeometryType.esriGeometryPolygon)
        l.TargetLocation = IO.Path.Combine(s.Folder, "data.gdb")
        Return l
    End Function

    ''' <summary>The layer dialog's check of a new Watershed shapefile in the session's folder; its message boxes are answered.</summary>
    Private Shared Function VerifyShapefileOutput(ByVal s As ArcMapSession) As Boolean
        Dim l As ApLayer = Output(s, ApLayerCreation.apMustAppendToTable)
        ' Pointing the target at a plain folder instead of data.gdb makes the output a shapefile.
        l.TargetLocation = s.Folder
        Dim proc As New ApFWNet.ApInputProcessor
        ' The processor is bound to the shared manager and config node before VerifyOutput uses
        ' it.
        proc.initProgMgr(ApConfig.apProgMgr, ApConfig.configNodeName)
        ' DialogDriver answers any message box the check shows, so the test does not block.
        Return New DialogDriver().Run(Function() ApFWNet.ApInputMgr.VerifyOutput(l, proc, ApConfig.configNodeName, ApConfig.apProgMgr.pUtils))
    End Function

    <Fact>
    Public Sub VerifyOutput_ExistingDataset_IsAddedToTheMapAndEmptied()
        Dim s As New ArcMapSession
        Dim existing As IFeatureLayer = s.AddFeatureLayer("Watershed", esriGeometryType.esriGeometryPolygon)
        ' The layer leaves the map but its class stays in the geodatabase with one stored feature,
        ' so the output exists and is not empty.
        s.Map.DeleteLayer(existing)
        existing.FeatureClass.CreateFeature().Store()
        Dim l As ApLayer = Output(s, ApLayerCreation.apMustOverwrite)

        ' An unbound processor is enough for this overwrite case.
        Assert.True(ApFWNet.ApInputMgr.VerifyOutput(l, New ApFWNet.ApInputProcessor, ApConfig.configNodeName, ApConfig.apProgMgr.pUtils))

        ' After the check the existing class is back in the map as its first layer and holds no
        ' features.
        Assert.Same(existing.FeatureClass, CType(s.Map.Layer(0), IFeatureLayer).FeatureClass)
        Assert.Equal(0, existing.FeatureClass.FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub VerifyOutput_NewDataset_IsCreated()
        Dim s As New ArcMapSession
        Dim l As ApLayer = Output(s, ApLayerCreation.apMustAppendToTable)
        Dim proc As New ApFWNet.ApInputProcessor
        proc.initProgMgr(ApConfig.apProgMgr, ApConfig.configNodeName)

        Assert.True(ApFWNet.ApInputMgr.VerifyOutput(l, proc, ApConfig.configNodeName, ApConfig.apProgMgr.pUtils))

        Assert.Equal(esriGeometryType.esriGeometryPolygon, s.Workspace.OpenFeatureClass("Watershed").ShapeType)
    End Sub

    <Fact>
    Public Sub VerifyOutput_ShapefileWhileEditing_IsRefused()
        Dim s As New ArcMapSession
        ' Editing is started on the session's geodatabase, not on the folder where the shapefile
        ' would go, and the shapefile output is still refused.
        ApConfig.Editor.StartEditing(CType(s.Workspace, IWorkspace))

        Assert.False(VerifyShapefileOutput(s))
    End Sub

    <Fact>
    Public Sub VerifyOutput_ShapefileThatCannotBeCreated_IsRefused()
        Dim s As New ArcMapSession
        ' The folder holds a dBASE table of the output's name, so the shapefile can't be made.
        Dim folder As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(s.Folder, 0), IFeatureWorkspace)
        folder.CreateTable("Watershed", New Fields, Nothing, Nothing, "")

        Assert.False(VerifyShapefileOutput(s))
    End Sub
End Class

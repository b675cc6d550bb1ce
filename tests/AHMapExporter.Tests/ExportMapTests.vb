Imports System.IO
Imports Xunit
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports AHMapExporter
Imports TestSupport

''' <summary>
''' xUnit makes a fresh instance of this class for each test, so the constructor below makes a new
''' folder under the temp path for every test and the geodatabases of one test never meet another's;
''' the folders are not removed here.
''' </summary>
Public Class ExportMapTests
    ''' <summary>
    ''' The GUID in N format is 32 hex digits with no hyphens, which keeps each folder name unique.
    ''' </summary>
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "mapexp_" & Guid.NewGuid().ToString("N"))

    ''' <summary>A feature class NAME (with a NAME text field) in the in-memory geodatabase at gdb.</summary>
    Private Shared Function NewFeatureClass(ByVal gdb As String, ByVal name As String, ParamArray names As String()) As IFeatureClass
        ' The workspace is opened from the path on each call, so two calls with the same gdb put
        ' their classes side by side, as old.gdb does with Roads and Streets in the missing-source
        ' test.
        Dim ws As IFeatureWorkspace = CType(New FileGDBWorkspaceFactory().OpenFromFile(gdb, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New Fields
        Dim f As IFieldEdit = New Field
        ' The NAME field gets only a name; its type is left as the Field default.
        f.Name_2 = "NAME"
        flds.AddField(f)
        Dim g As IFieldEdit = New Field
        Dim gd As IGeometryDefEdit = New GeometryDef
        gd.GeometryType_2 = esriGeometryType.esriGeometryPoint
        g.Name_2 = "SHAPE" : g.Type_2 = esriFieldType.esriFieldTypeGeometry : g.GeometryDef_2 = gd
        flds.AddField(g)
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "SHAPE", "")
        ' One feature per name, in the given order and without a shape; repeats are kept, so A, B,
        ' A gives two features with NAME = 'A'.
        For Each s As String In names
            Dim ft As IFeature = fc.CreateFeature()
            ft.Value(fc.FindField("NAME")) = s
            ft.Store()
        Next
        Return fc
    End Function

    ''' <summary>A document whose map has the layer ROADS and whose layout has a title and a named date text.</summary>
    Private Function NewDocument(ByRef oldClass As IFeatureClass) As MxDocument
        ' The class is handed back through ByRef so tests can check that a layer still points at
        ' it after the export.
        oldClass = NewFeatureClass(Path.Combine(mDir, "old.gdb"), "Roads")
        Dim doc As New MxDocument
        ' The map layer is named Roads while the export strings say roads, so the tests cover a
        ' layer match that ignores case.
        doc.FocusMap.AddLayer(New FeatureLayer With {.Name = "Roads", .FeatureClass = oldClass})
        Dim layout As IGraphicsContainer = CType(doc.PageLayout, IGraphicsContainer)
        layout.AddElement(New TextElement With {.Text = "$$TITLE"}, 0)
        ' The title element is matched by its text $$TITLE and this one by its Name DATE, which is
        ' why the texts string can key on either.
        layout.AddElement(New TextElement With {.Name = "DATE", .Text = "01.01.2000"}, 0)
        Return doc
    End Function

    <Fact>
    Public Sub ExportMap_SwapsSourcesAndTextsOfThePassedDocument_AndWritesTheImage()
        Dim oldClass As IFeatureClass = Nothing
        Dim doc As MxDocument = NewDocument(oldClass)
        ' The class is created as STREETS but named Streets in the source path, and the assert
        ' below still finds it, so the source lookup ignores case.
        Dim newClass As IFeatureClass = NewFeatureClass(Path.Combine(mDir, "new.gdb"), "STREETS", "A", "B", "A")
        Dim sOut As String = Path.Combine(mDir, "map.png")

        ' The layer string reads name;source;definition expression;selection query, with the third
        ' field empty here; texts are key;value pairs split by |; the last string is the extent,
        ' of which the test checks only XMax = 100. Passing pMxDoc makes the exporter work on this
        ' document instead of opening a file.
        Dim sRes As String = New MapExporter().ExportMap("", sOut,
            "roads;" & Path.Combine(mDir, "new.gdb", "Streets") & ";;NAME = 'A'",
            "$$TITLE;Flood map|DATE;15.12.2026", "", "0;0;100;50", pMxDoc:=doc)

        Assert.Equal(sOut, sRes)
        Dim layer As FeatureLayer = CType(doc.FocusMap.Layer(0), FeatureLayer)
        Assert.Same(newClass, layer.FeatureClass)
        ' The selection query NAME = 'A' matches the first and third features of A, B, A, giving 2
        ' selected IDs.
        Assert.Equal(2, layer.SelectedIDs.Count)
        Dim texts As List(Of String) = CType(doc.PageLayout, PageLayout).Elements.Cast(Of ITextElement).Select(Function(t) t.Text).ToList()
        ' The texts come back in layout order, title first, each holding its new value.
        Assert.Equal({"Flood map", "15.12.2026"}, texts)
        Assert.Equal(100.0, CType(doc.FocusMap, IActiveView).Extent.XMax)
        ' The string overload exports at 60 dpi: the 816 x 1056 letter page becomes 510 x 660 pixels.
        Using img As System.Drawing.Image = System.Drawing.Image.FromFile(sOut)
            Assert.Equal(510, img.Width)
            Assert.Equal(660, img.Height)
        End Using
    End Sub

    <Fact>
    Public Sub ExportMap_UnknownOutputFormat_WritesNothing()
        Dim oldClass As IFeatureClass = Nothing
        Dim doc As MxDocument = NewDocument(oldClass)
        Dim sOut As String = Path.Combine(mDir, "map.jpeg")

        Dim sRes As String = New MapExporter().ExportMap("", sOut, "", "$$TITLE;Flood map", "", "", pMxDoc:=doc)

        ' The format is chosen after the layers and texts are done: the texts are replaced, no file is written.
        Assert.Equal(sOut, sRes)
        Assert.False(File.Exists(sOut))
        Assert.Equal("Flood map", CType(CType(doc.PageLayout, PageLayout).Elements(0), ITextElement).Text)
        ' An empty layer string leaves the Roads layer on its original class.
        Assert.Same(oldClass, CType(doc.FocusMap.Layer(0), IFeatureLayer).FeatureClass)
    End Sub

    <Fact>
    Public Sub ExportMap_FromADocumentFile_ExportsItsPageWithTheNewSourceAndText()
        Dim oldClass As IFeatureClass = Nothing
        Dim sDocument As String = Path.Combine(mDir, "map.mxd")
        Call New ESRI.ArcGIS.Framework.Application(NewDocument(oldClass)).SaveDocument(sDocument)
        NewFeatureClass(Path.Combine(mDir, "new.gdb"), "STREETS", "A", "B")
        Dim sOut As String = Path.Combine(mDir, "map.png")
        ' DialogDriver collects the texts of the message boxes shown during Run, which lets the
        ' test prove that none appeared.
        Dim dialogs As New DialogDriver

        ' No pMxDoc is passed, so the exporter opens sDocument itself.
        Dim sRes As String = dialogs.Run(Function() New MapExporter().ExportMap(sDocument, sOut,
            "roads;" & Path.Combine(mDir, "new.gdb", "Streets") & ";;NAME = 'A'", "$$TITLE;Flood map", "", "0;0;100;50"))

        ' The document read from the file is closed and the stand-in draws nothing: the new source
        ' opened and selected without a message, and the page of the file was written.
        Assert.Equal(sOut, sRes)
        Assert.Empty(dialogs.Texts)
        Using img As System.Drawing.Image = System.Drawing.Image.FromFile(sOut)
            ' 510 pixels wide is the same 60 dpi letter page as in the first test.
            Assert.Equal(510, img.Width)
        End Using
    End Sub

    <Fact>
    Public Sub ExportMap_ALayerWhoseNewSourceCannotBeOpened_KeepsItsOwnDataset()
        Dim oldClass As IFeatureClass = Nothing
        Dim doc As MxDocument = NewDocument(oldClass)
        ' Streets comes first in the map, so Roads follows a layer that got its new source.
        doc.FocusMap.AddLayer(New FeatureLayer With {.Name = "Streets", .FeatureClass = NewFeatureClass(Path.Combine(mDir, "old.gdb"), "Streets")})
        Dim newClass As IFeatureClass = NewFeatureClass(Path.Combine(mDir, "new.gdb"), "STREETS")
        Dim dialogs As New DialogDriver

        ' Streets gets a source that opens and Roads one in a gdb that does not exist; the first
        ' must change while the second keeps its class.
        dialogs.Run(Function() New MapExporter().ExportMap("", Path.Combine(mDir, "map.png"),
            "Streets;" & Path.Combine(mDir, "new.gdb", "Streets") & "|Roads;" & Path.Combine(mDir, "missing.gdb", "Roads"), "", "", "", pMxDoc:=doc))

        Assert.Same(newClass, CType(doc.FocusMap.Layer(0), IFeatureLayer).FeatureClass)
        Assert.Same(oldClass, CType(doc.FocusMap.Layer(1), IFeatureLayer).FeatureClass)
        ' Exactly one message box is shown, and it is about the source that could not be opened.
        Assert.Contains("Cannot open feature class from string", Assert.Single(dialogs.Texts))
    End Sub

    <Fact>
    Public Sub ExportMap_KeepsTheCaseOfTheDefinitionExpression()
        Dim oldClass As IFeatureClass = Nothing
        Dim doc As MxDocument = NewDocument(oldClass)
        ' The new class holds both a and A, so an expression changed to upper case would still run
        ' but select other rows.
        NewFeatureClass(Path.Combine(mDir, "new.gdb"), "Streets", "a", "A")

        Call New MapExporter().ExportMap("", Path.Combine(mDir, "map.png"),
            "Roads;" & Path.Combine(mDir, "new.gdb", "Streets") & ";NAME = 'a'", "", "", "", pMxDoc:=doc)

        ' The third field of the layer string lands unchanged in the layer's DefinitionExpression.
        Assert.Equal("NAME = 'a'", CType(doc.FocusMap.Layer(0), IFeatureLayerDefinition).DefinitionExpression)
    End Sub

    <Fact>
    Public Sub ExportMap_LastPictureOnlyRemovesItsElement_ExportsWithTheNewPictureAtTheBack()
        Dim oldClass As IFeatureClass = Nothing
        Dim doc As MxDocument = NewDocument(oldClass)
        ' A named text element stands in for an old picture that the second picture entry should
        ' remove.
        CType(doc.PageLayout, IGraphicsContainer).AddElement(New TextElement With {.Name = "OLDLOGO", .Text = "old"}, 0)
        Dim sImage As String = Path.Combine(mDir, "logo.png")
        ' A real 4 by 4 PNG is saved, since the first picture entry needs a file that exists.
        Using bmp As New System.Drawing.Bitmap(4, 4)
            bmp.Save(sImage, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim sOut As String = Path.Combine(mDir, "map.png")

        ' Picture entries are split by | and read name;file;four numbers; the OLDLOGO entry has an
        ' empty file, which per the test's name only removes the element of that name.
        Call New MapExporter().ExportMap("", sOut, "", "", "LOGO;" & sImage & ";0;0;10;10|OLDLOGO;;0;0;1;1", "", pMxDoc:=doc)

        Assert.True(File.Exists(sOut))
        Dim names As List(Of String) = CType(doc.PageLayout, PageLayout).Elements.Select(Function(e) CType(e, IElementProperties).Name).ToList()
        ' The new LOGO element is first in the element list, which the test name calls the back.
        Assert.Equal("LOGO", names(0))
        Assert.DoesNotContain("OLDLOGO", names)
    End Sub

    ''' <summary>
    ''' Runs before each test and makes the folder that all paths of that test use.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(mDir)
    End Sub
End Class

' Stand-in for ESRI.ArcGIS.ArcMapUI, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs): the map document with its maps and page layout. A document saved by the
' stand-in is an XML file of its maps' layers (name and data source) and its layout elements.
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.ArcMapUI

    ''' <summary>What ArcMap's application is, beside IApplication.</summary>
    Public Interface IMxApplication
        ReadOnly Property Display As ESRI.ArcGIS.Display.IAppDisplay
    End Interface

    Public Interface IMxDocument
        ReadOnly Property FocusMap As IMap
        ReadOnly Property PageLayout As IPageLayout
        Property ActiveView As IActiveView
        Sub UpdateContents()
    End Interface

    Public Class MxDocument
        Implements IMxDocument, ESRI.ArcGIS.Framework.IDocument
        Public ReadOnly Maps As New List(Of IMap)
        Private ReadOnly mLayout As PageLayout
        Private mActiveView As IActiveView
        Private ReadOnly mCommandBars As ESRI.ArcGIS.Framework.CommandBars
        ''' <summary>The application's command bars, where the host registers the commands it offers.</summary>
        Public ReadOnly Property CommandBars As ESRI.ArcGIS.Framework.ICommandBars Implements ESRI.ArcGIS.Framework.IDocument.CommandBars
            Get
                Return mCommandBars
            End Get
        End Property
        ''' <summary>The table of contents is not drawn here.</summary>
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
        End Sub

        Public Sub New()
            Maps.Add(New Map)
            mLayout = New PageLayout(Maps(0))
            mActiveView = CType(Maps(0), IActiveView)
            mCommandBars = New ESRI.ArcGIS.Framework.CommandBars(Me)
        End Sub
        ''' <summary>
        ''' FocusMap is always the first map and can't be set in this stub, unlike ArcMap, where
        ''' IMxDocument.FocusMap is read-write and follows the data frame that has focus.
        ''' </summary>
        Public ReadOnly Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return Maps(0)
            End Get
        End Property
        Public ReadOnly Property PageLayout As IPageLayout Implements IMxDocument.PageLayout
            Get
                Return mLayout
            End Get
        End Property
        Public Property ActiveView As IActiveView Implements IMxDocument.ActiveView
            Get
                Return mActiveView
            End Get
            Set(ByVal value As IActiveView)
                ' Setting the active view only stores it in this stub, unlike ArcMap, where
                ' assigning the page layout or a map switches between layout and data view.
                mActiveView = value
            End Set
        End Property

        ''' <summary>Writes the document: each map's layers with their data sources, and the layout's elements.</summary>
        Friend Sub Save(ByVal sPath As String)
            Dim x As New XmlDocument
            Dim root As XmlElement = x.AppendChild(x.CreateElement("MxDocument"))
            For Each m As IMap In Maps
                Dim xm As XmlElement = root.AppendChild(x.CreateElement("Map"))
                xm.SetAttribute("Name", m.Name)
                For i As Integer = m.LayerCount - 1 To 0 Step -1
                    Dim l As ILayer = m.Layer(i)
                    Dim xl As XmlElement = xm.AppendChild(x.CreateElement("Layer"))
                    xl.SetAttribute("Name", l.Name)
                    If TypeOf l Is FeatureLayer Then
                        Dim fl As FeatureLayer = CType(l, FeatureLayer)
                        xl.SetAttribute("Kind", "Feature")
                        xl.SetAttribute("Definition", fl.DefinitionExpression)
                        If fl.FeatureClass IsNot Nothing Then xl.SetAttribute("Source", DataSource.PathOf(CType(fl.FeatureClass, IDataset)))
                    Else
                        xl.SetAttribute("Kind", "Raster")
                    End If
                Next
            Next
            Dim xp As XmlElement = root.AppendChild(x.CreateElement("PageLayout"))
            For Each e As IElement In mLayout.Elements
                Dim xe As XmlElement = xp.AppendChild(x.CreateElement(If(TypeOf e Is TextElement, "Text", "Picture")))
                xe.SetAttribute("Name", CType(e, IElementProperties).Name)
                If TypeOf e Is TextElement Then xe.SetAttribute("Text", CType(e, TextElement).Text)
                If TypeOf e Is BmpPictureElement Then xe.SetAttribute("Path", CType(e, BmpPictureElement).PicturePath)
                Dim env As IEnvelope = If(e.Geometry Is Nothing, Nothing, e.Geometry.Envelope)
                If env IsNot Nothing AndAlso Not env.IsEmpty Then
                    xe.SetAttribute("Box", String.Join(" ", {env.XMin, env.YMin, env.XMax, env.YMax}.Select(Function(d) d.ToString(Globalization.CultureInfo.InvariantCulture))))
                End If
            Next
            x.Save(sPath)
        End Sub

        ''' <summary>Reads a document written by Save; a layer whose source can't be found stays broken.</summary>
        Friend Shared Function Load(ByVal sPath As String) As MxDocument
            Dim x As New XmlDocument
            x.Load(sPath)
            Dim doc As New MxDocument
            doc.Maps.Clear()
            For Each xm As XmlElement In x.DocumentElement.SelectNodes("Map")
                Dim m As New Map With {.Name = xm.GetAttribute("Name")}
                For Each xl As XmlElement In xm.SelectNodes("Layer")
                    Dim l As LayerBase
                    If xl.GetAttribute("Kind") = "Feature" Then
                        Dim fl As New FeatureLayer
                        fl.DefinitionExpression = xl.GetAttribute("Definition")
                        If xl.GetAttribute("Source") <> "" Then fl.FeatureClass = TryCast(DataSource.Open(xl.GetAttribute("Source"), False), IFeatureClass)
                        l = fl
                    Else
                        l = New RasterLayer
                    End If
                    l.Name = xl.GetAttribute("Name")
                    m.AddLayer(l)
                Next
                doc.Maps.Add(m)
            Next
            doc.mActiveView = CType(doc.Maps(0), IActiveView)
            Dim layout As PageLayout = doc.mLayout
            layout.mMap = doc.Maps(0)
            For Each xe As XmlElement In x.DocumentElement.SelectNodes("PageLayout/*")
                Dim e As ElementBase
                If xe.Name = "Text" Then
                    e = New TextElement With {.Text = xe.GetAttribute("Text")}
                Else
                    e = New BmpPictureElement With {.PicturePath = xe.GetAttribute("Path")}
                End If
                e.Name = xe.GetAttribute("Name")
                If xe.GetAttribute("Box") <> "" Then
                    Dim v As Double() = xe.GetAttribute("Box").Split(" "c).Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray()
                    Dim env As New Envelope
                    env.PutCoords(v(0), v(1), v(2), v(3))
                    e.Geometry = env
                End If
                layout.Elements.Add(e)
            Next
            Return doc
        End Function
    End Class
    Public Class MxDocumentClass : Inherits MxDocument
    End Class

End Namespace

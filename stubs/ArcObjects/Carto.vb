' Stand-in for ESRI.ArcGIS.Carto, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs): maps, layers, the page layout and its elements, held in memory. Drawing is not
' rebuilt: a view's Output draws nothing.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
        esriSelectionResultAdd = 1
        esriSelectionResultSubtract = 2
        esriSelectionResultAnd = 3
        esriSelectionResultXOR = 4
    End Enum

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IFeatureLayerDefinition
        Property DefinitionExpression As String
    End Interface

    Public Interface IFeatureSelection
        Sub SelectFeatures(ByVal Filter As IQueryFilter, ByVal Method As esriSelectionResultEnum, ByVal justOne As Boolean)
        Sub SelectionChanged()
        Sub Clear()
        Property SelectionSet As ISelectionSet
        Property SelectionColor As ESRI.ArcGIS.Display.IColor
    End Interface

    Public Interface IRasterLayer
        Inherits ILayer
        Sub CreateFromRaster(ByVal Raster As IRaster)
        Sub CreateFromDataset(ByVal RasterDataset As IRasterDataset)
        ReadOnly Property Raster As IRaster
    End Interface

    ''' <summary>Everything a layer keeps: its name and visibility.</summary>
    Public MustInherit Class LayerBase
        Implements ILayer
        Private mName As String = ""
        Private mVisible As Boolean = True
        Public Property Name As String Implements ILayer.Name
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property
        Public Property Visible As Boolean Implements ILayer.Visible
            Get
                Return mVisible
            End Get
            Set(ByVal value As Boolean)
                mVisible = value
            End Set
        End Property
        Public MustOverride ReadOnly Property Valid As Boolean Implements ILayer.Valid
    End Class

    Partial Public Class FeatureLayer
        Inherits LayerBase
        Implements IFeatureLayer, IFeatureLayerDefinition, IFeatureSelection
        Private mFeatureClass As IFeatureClass
        Private mDefinition As String = ""
        ''' <summary>The object ids of the selected features.</summary>
        Public ReadOnly SelectedIDs As New List(Of Integer)

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return mFeatureClass
            End Get
            Set(ByVal value As IFeatureClass)
                mFeatureClass = value
                SelectedIDs.Clear()
                If value IsNot Nothing AndAlso Name = "" Then Name = value.AliasName
            End Set
        End Property
        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return mFeatureClass IsNot Nothing
            End Get
        End Property
        Public Property DefinitionExpression As String Implements IFeatureLayerDefinition.DefinitionExpression
            Get
                Return mDefinition
            End Get
            Set(ByVal value As String)
                mDefinition = If(value, "")
            End Set
        End Property

        ''' <summary>Selects within the layer's definition expression (and a spatial filter's geometry), combined with the current selection.</summary>
        Public Sub SelectFeatures(ByVal Filter As IQueryFilter, ByVal Method As esriSelectionResultEnum, ByVal justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            Dim sf As ISpatialFilter = TryCast(Filter, ISpatialFilter)
            Dim q As IQueryFilter = If(sf Is Nothing, New QueryFilter, New SpatialFilter With {.Geometry = sf.Geometry, .SpatialRel = sf.SpatialRel})
            Dim sWhere As String = If(Filter Is Nothing, "", Filter.WhereClause)
            If mDefinition <> "" Then sWhere = If(sWhere = "", mDefinition, "(" & mDefinition & ") AND (" & sWhere & ")")
            q.WhereClause = sWhere
            Dim found As New List(Of Integer)
            Dim c As IFeatureCursor = mFeatureClass.Search(q, False)
            Dim f As IFeature = c.NextFeature
            While f IsNot Nothing
                found.Add(f.OID)
                If justOne Then Exit While
                f = c.NextFeature
            End While
            Select Case Method
                Case esriSelectionResultEnum.esriSelectionResultNew
                    SelectedIDs.Clear() : SelectedIDs.AddRange(found)
                Case esriSelectionResultEnum.esriSelectionResultAdd
                    SelectedIDs.AddRange(found.Except(SelectedIDs).ToList())
                Case esriSelectionResultEnum.esriSelectionResultSubtract
                    SelectedIDs.RemoveAll(Function(i) found.Contains(i))
                Case esriSelectionResultEnum.esriSelectionResultAnd
                    SelectedIDs.RemoveAll(Function(i) Not found.Contains(i))
                Case esriSelectionResultEnum.esriSelectionResultXOR
                    Dim both As List(Of Integer) = SelectedIDs.Intersect(found).ToList()
                    SelectedIDs.AddRange(found.Except(SelectedIDs).ToList())
                    SelectedIDs.RemoveAll(Function(i) both.Contains(i))
            End Select
        End Sub
        ''' <summary>
        ''' The body is empty: the real layer raises its selection-changed event here, but this stub
        ''' notifies no listeners.
        ''' </summary>
        Public Sub SelectionChanged() Implements IFeatureSelection.SelectionChanged
        End Sub
        Public Sub Clear() Implements IFeatureSelection.Clear
            SelectedIDs.Clear()
        End Sub
    End Class
    Public Class FeatureLayerClass : Inherits FeatureLayer
    End Class

    Partial Public Class RasterLayer
        Inherits LayerBase
        Implements IRasterLayer
        Private mRaster As IRaster
        Public Sub CreateFromRaster(ByVal Raster As IRaster) Implements IRasterLayer.CreateFromRaster
            mRaster = Raster
        End Sub
        Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster
            Get
                Return mRaster
            End Get
        End Property
        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return mRaster IsNot Nothing
            End Get
        End Property
    End Class
    Public Class RasterLayerClass : Inherits RasterLayer
    End Class

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Public Interface IElementProperties
        Property Name As String
    End Interface

    Public Interface ITextElement
        Property Text As String
    End Interface

    Public Interface IOlePictureElement
        Sub ImportPicture(ByVal Picture As stdole.IPictureDisp)
    End Interface

    Public Interface IEnumElement
        Function [Next]() As IElement
        Sub Reset()
    End Interface

    ''' <summary>What every layout element keeps: its name and its place.</summary>
    Public MustInherit Class ElementBase
        Implements IElement, IElementProperties
        Private mGeometry As IGeometry
        Private mName As String = ""
        Public Property Geometry As IGeometry Implements IElement.Geometry
            Get
                Return mGeometry
            End Get
            Set(ByVal value As IGeometry)
                mGeometry = value
            End Set
        End Property
        Public Property Name As String Implements IElementProperties.Name
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property
    End Class

    Public Class TextElement
        Inherits ElementBase
        Implements ITextElement
        Private mText As String = ""
        Public Property Text As String Implements ITextElement.Text
            Get
                Return mText
            End Get
            Set(ByVal value As String)
                mText = value
            End Set
        End Property
    End Class
    Public Class TextElementClass : Inherits TextElement
    End Class

    ''' <summary>A picture on the layout; it keeps the file its picture was loaded from.</summary>
    Public Class BmpPictureElement
        Inherits ElementBase
        Implements IOlePictureElement
        Public PicturePath As String = ""
        ''' <summary>
        ''' Only the picture's file path is kept and no image data is held, whereas the real element
        ''' holds the imported picture itself.
        ''' </summary>
        Public Sub ImportPicture(ByVal Picture As stdole.IPictureDisp) Implements IOlePictureElement.ImportPicture
            PicturePath = CType(Picture, stdole.StdPicture).Path
        End Sub
    End Class
    Public Class BmpPictureElementClass : Inherits BmpPictureElement
    End Class

    Public Interface IRasterPicture
        Function LoadPicture(ByVal Path As String) As stdole.IPicture
    End Interface
    Public Class BasicRasterPicture
        Implements IRasterPicture
        Public Function LoadPicture(ByVal Path As String) As stdole.IPicture Implements IRasterPicture.LoadPicture
            Return New stdole.StdPicture(Path)
        End Function
    End Class
    Public Class BasicRasterPictureClass : Inherits BasicRasterPicture
    End Class

    Friend Class ElementEnum
        Implements IEnumElement
        Private ReadOnly mItems As List(Of IElement)
        Private mPos As Integer
        Friend Sub New(ByVal items As IEnumerable(Of IElement))
            mItems = New List(Of IElement)(items)
        End Sub
        Public Function [Next]() As IElement Implements IEnumElement.Next
            If mPos >= mItems.Count Then Return Nothing
            mPos += 1
            Return mItems(mPos - 1)
        End Function
        Public Sub Reset() Implements IEnumElement.Reset
            mPos = 0
        End Sub
    End Class

    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
        Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal Element As IElement)
        Sub DeleteAllElements()
        Sub SendToBack(ByVal Elements As IEnumElement)
    End Interface

    Public Interface IGraphicsContainerSelect
        Sub SelectElement(ByVal Element As IElement)
        ReadOnly Property SelectedElements As IEnumElement
        ReadOnly Property ElementSelectionCount As Integer
        Sub UnselectAllElements()
    End Interface

    Public Interface IActiveView
        Property Extent As IEnvelope
        Property FocusMap As IMap
        ReadOnly Property ExportFrame As tagRECT
        ReadOnly Property GraphicsContainer As IGraphicsContainer
        ReadOnly Property ScreenDisplay As ESRI.ArcGIS.Display.IScreenDisplay
        Sub Activate(ByVal hWnd As Integer)
        Sub Refresh()
        Sub Output(ByVal hDC As Integer, ByVal Dpi As Integer, ByRef pixelBounds As tagRECT, ByVal visibleBounds As IEnvelope, ByVal TrackCancel As Object)
    End Interface

    Public Interface IMap
        Property Name As String
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
        Sub AddLayer(ByVal Layer As ILayer)
        Sub DeleteLayer(ByVal Layer As ILayer)
        Property SpatialReference As ISpatialReference
        Sub ClearSelection()
    End Interface

    Public Interface IPageLayout
    End Interface

    ''' <summary>The map's standalone tables seen as tables.</summary>
    Public Interface ITableCollection
        ReadOnly Property TableCount As Integer
        ReadOnly Property Table(ByVal Index As Integer) As ITable
        Sub AddTable(ByVal Table As ITable)
        Sub RemoveTable(ByVal Table As ITable)
        Sub RemoveAllTables()
    End Interface

    Public Interface IStandaloneTableCollection
        ReadOnly Property StandaloneTableCount As Integer
        ReadOnly Property StandaloneTable(ByVal Index As Integer) As IStandaloneTable
        Sub AddStandaloneTable(ByVal Table As IStandaloneTable)
        Sub RemoveStandaloneTable(ByVal Table As IStandaloneTable)
        Sub RemoveAllStandaloneTables()
    End Interface

    Public Interface IStandaloneTable
        Property Name As String
        Property Table As ITable
        ReadOnly Property Valid As Boolean
    End Interface

    ''' <summary>A table in the map's table list; its name defaults to the table's dataset name.</summary>
    Public Class StandaloneTable
        Implements IStandaloneTable
        Private mName As String = ""
        Private mTable As ITable
        Public Property Name As String Implements IStandaloneTable.Name
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property
        Public Property Table As ITable Implements IStandaloneTable.Table
            Get
                Return mTable
            End Get
            Set(ByVal value As ITable)
                mTable = value
                If mName = "" AndAlso TypeOf value Is IDataset Then mName = CType(value, IDataset).Name
            End Set
        End Property
        Public ReadOnly Property Valid As Boolean Implements IStandaloneTable.Valid
            Get
                Return mTable IsNot Nothing
            End Get
        End Property
    End Class
    Public Class StandaloneTableClass : Inherits StandaloneTable
    End Class

    ''' <summary>A view with its graphics (elements in drawing order, first drawn last).</summary>
    Public MustInherit Class ViewBase
        Implements IActiveView, IGraphicsContainer, IGraphicsContainerSelect
        Public ReadOnly Elements As New List(Of IElement)
        Private ReadOnly mSelected As New List(Of IElement)
        Private mPos As Integer
        Private mExtent As IEnvelope = New Envelope
        Protected mFrame As tagRECT

        Public Overridable Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Return mExtent
            End Get
            Set(ByVal value As IEnvelope)
                mExtent = value
            End Set
        End Property
        Public MustOverride ReadOnly Property FocusMap As IMap
        Public ReadOnly Property ExportFrame As tagRECT Implements IActiveView.ExportFrame
            Get
                Return mFrame
            End Get
        End Property
        Private ReadOnly mScreen As New ESRI.ArcGIS.Display.ScreenDisplay
        Public ReadOnly Property ScreenDisplay As ESRI.ArcGIS.Display.IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return mScreen
            End Get
        End Property
        Public ReadOnly Property GraphicsContainer As IGraphicsContainer Implements IActiveView.GraphicsContainer
            Get
                Return Me
            End Get
        End Property
        ''' <summary>
        ''' The body is empty: the real view binds to the window the handle names, but this stub
        ''' ignores hWnd.
        ''' </summary>
        Public Sub Activate(ByVal hWnd As Integer) Implements IActiveView.Activate
        End Sub
        ''' <summary>
        ''' The body is empty: in the real host Refresh redraws the view, but this stub never
        ''' redraws.
        ''' </summary>
        Public Sub Refresh() Implements IActiveView.Refresh
        End Sub
        ''' <summary>Drawing is not rebuilt: the device the handle names keeps its blank page.</summary>
        Public Sub Output(ByVal hDC As Integer, ByVal Dpi As Integer, ByRef pixelBounds As tagRECT, ByVal visibleBounds As IEnvelope, ByVal TrackCancel As Object) Implements IActiveView.Output
            ESRI.ArcGIS.Output.ExportBase.Draw(hDC)
        End Sub

        Public Sub Reset() Implements IGraphicsContainer.Reset
            mPos = 0
        End Sub
        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If mPos >= Elements.Count Then Return Nothing
            mPos += 1
            Return Elements(mPos - 1)
        End Function
        Public Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            Elements.Add(Element)
        End Sub
        Public Sub DeleteElement(ByVal Element As IElement) Implements IGraphicsContainer.DeleteElement
            Dim i As Integer = Elements.IndexOf(Element)
            If i < 0 Then Return
            Elements.RemoveAt(i)
            mSelected.Remove(Element)
            If i < mPos Then mPos -= 1
        End Sub
        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            Elements.Clear() : mSelected.Clear() : mPos = 0
        End Sub
        Public Sub SendToBack(ByVal pElements As IEnumElement) Implements IGraphicsContainer.SendToBack
            pElements.Reset()
            Dim e As IElement = pElements.Next
            Dim moved As New List(Of IElement)
            While e IsNot Nothing
                If Elements.Remove(e) Then moved.Add(e)
                e = pElements.Next
            End While
            Elements.InsertRange(0, moved)
        End Sub
        Public Sub SelectElement(ByVal Element As IElement) Implements IGraphicsContainerSelect.SelectElement
            If Not Elements.Contains(Element) Then Throw New COMException("The element is not in the graphics container.")
            If Not mSelected.Contains(Element) Then mSelected.Add(Element)
        End Sub
        Public ReadOnly Property SelectedElements As IEnumElement Implements IGraphicsContainerSelect.SelectedElements
            Get
                Return New ElementEnum(mSelected)
            End Get
        End Property
        Public ReadOnly Property ElementSelectionCount As Integer Implements IGraphicsContainerSelect.ElementSelectionCount
            Get
                Return mSelected.Count
            End Get
        End Property
        Public Sub UnselectAllElements() Implements IGraphicsContainerSelect.UnselectAllElements
            mSelected.Clear()
        End Sub
    End Class

    Partial Public Class Map
        Inherits ViewBase
        Implements IMap, ITableCollection, IStandaloneTableCollection
        Public ReadOnly Layers As New List(Of ILayer)
        ''' <summary>The map's standalone tables, in the order added.</summary>
        Public ReadOnly StandaloneTables As New List(Of IStandaloneTable)
        Private mName As String = "Layers"
        ' A new map has an unknown coordinate system, as the host's has.
        Private mSR As ISpatialReference = New UnknownCoordinateSystem

        Public Sub New()
            mFrame.right = 800 : mFrame.bottom = 600
        End Sub
        Public Property Name As String Implements IMap.Name
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property
        Public Overrides ReadOnly Property FocusMap As IMap
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return Layers.Count
            End Get
        End Property
        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
            Get
                Return Layers(Index)
            End Get
        End Property
        Public Sub AddLayer(ByVal pLayer As ILayer) Implements IMap.AddLayer
            ' Every new layer goes to index 0 (the top), whereas the real map arranges a new layer
            ' by its type.
            Layers.Insert(0, pLayer)
        End Sub
        Public Sub DeleteLayer(ByVal pLayer As ILayer) Implements IMap.DeleteLayer
            Layers.Remove(pLayer)
        End Sub
        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
            Get
                Return mSR
            End Get
            Set(ByVal value As ISpatialReference)
                mSR = value
            End Set
        End Property

        Public ReadOnly Property TableCount As Integer Implements ITableCollection.TableCount
            Get
                Return StandaloneTables.Count
            End Get
        End Property
        Public ReadOnly Property Table(ByVal Index As Integer) As ITable Implements ITableCollection.Table
            Get
                Return StandaloneTables(Index).Table
            End Get
        End Property
        ''' <summary>Adds the table as a standalone table named after the table's dataset.</summary>
        Public Sub AddTable(ByVal pTable As ITable) Implements ITableCollection.AddTable
            Dim st As New StandaloneTable
            st.Table = pTable
            StandaloneTables.Add(st)
        End Sub
        Public Sub RemoveTable(ByVal pTable As ITable) Implements ITableCollection.RemoveTable
            StandaloneTables.RemoveAll(Function(st) st.Table Is pTable)
        End Sub
        Public Sub RemoveAllTables() Implements ITableCollection.RemoveAllTables, IStandaloneTableCollection.RemoveAllStandaloneTables
            StandaloneTables.Clear()
        End Sub
        Public ReadOnly Property StandaloneTableCount As Integer Implements IStandaloneTableCollection.StandaloneTableCount
            Get
                Return StandaloneTables.Count
            End Get
        End Property
        Public ReadOnly Property StandaloneTable(ByVal Index As Integer) As IStandaloneTable Implements IStandaloneTableCollection.StandaloneTable
            Get
                Return StandaloneTables(Index)
            End Get
        End Property
        Public Sub AddStandaloneTable(ByVal Table As IStandaloneTable) Implements IStandaloneTableCollection.AddStandaloneTable
            StandaloneTables.Add(Table)
        End Sub
        Public Sub RemoveStandaloneTable(ByVal Table As IStandaloneTable) Implements IStandaloneTableCollection.RemoveStandaloneTable
            StandaloneTables.Remove(Table)
        End Sub
    End Class
    Public Class MapClass : Inherits Map
    End Class

    ''' <summary>A letter-size page (8.5 x 11 in, 96 dpi frame) holding the maps' frames and the elements.</summary>
    Public Class PageLayout
        Inherits ViewBase
        Implements IPageLayout
        Friend mMap As IMap
        Friend Sub New(ByVal focus As IMap)
            mMap = focus
            mFrame.right = 816 : mFrame.bottom = 1056
        End Sub
        Public Overrides ReadOnly Property FocusMap As IMap
            Get
                Return mMap
            End Get
        End Property
    End Class

    ''' <summary>Reads a map document that the stand-in saved (IApplication.SaveDocument).</summary>
    Public Class MapReader
        Private mDoc As ESRI.ArcGIS.ArcMapUI.MxDocument
        Public Sub Open(ByVal Path As String)
            mDoc = ESRI.ArcGIS.ArcMapUI.MxDocument.Load(Path)
        End Sub
        Public ReadOnly Property PageLayout As IPageLayout
            Get
                Return mDoc.PageLayout
            End Get
        End Property
        Public ReadOnly Property MapCount As Integer
            Get
                Return mDoc.Maps.Count
            End Get
        End Property
        Public ReadOnly Property Map(ByVal Index As Integer) As IMap
            Get
                Return mDoc.Maps(Index)
            End Get
        End Property
        Public Sub Close()
            mDoc = Nothing
        End Sub
    End Class
    Public Class MapReaderClass : Inherits MapReader
    End Class

End Namespace

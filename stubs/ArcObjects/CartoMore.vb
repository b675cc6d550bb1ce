' Part of the ArcObjects stand-in (README: stubs): what ESRI.ArcGIS.Carto layers offer besides their
' data: selection sets, renderers, labels, legends, identify, display tables and joins, and the
' basic geoprocessor. Drawing is not rebuilt: renderers, labels and legends are only kept.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

    Public Enum esriJoinType
        esriLeftOuterJoin = 0
        esriLeftInnerJoin = 1
    End Enum

    Public Interface IFeatureRenderer
    End Interface
    Public Interface ISimpleRenderer
        Inherits IFeatureRenderer
        Property Symbol As ISymbol
    End Interface
    Public Interface IUniqueValueRenderer
        Inherits IFeatureRenderer
        Property FieldCount As Integer
        Property Field(ByVal Index As Integer) As String
    End Interface

    ''' <summary>Draws every feature with one symbol (the default renderer of a layer).</summary>
    Public Class SimpleRenderer
        Implements ISimpleRenderer
        Public Property Symbol As ISymbol Implements ISimpleRenderer.Symbol
    End Class
    Public Class SimpleRendererClass : Inherits SimpleRenderer
    End Class

    ''' <summary>Draws features by the values of up to three fields (kept, not drawn).</summary>
    Public Class UniqueValueRenderer
        Implements IUniqueValueRenderer
        Private ReadOnly mFields As New List(Of String)
        Public Property FieldCount As Integer Implements IUniqueValueRenderer.FieldCount
            Get
                Return mFields.Count
            End Get
            Set(ByVal value As Integer)
                While mFields.Count < value
                    mFields.Add("")
                End While
                If mFields.Count > value Then mFields.RemoveRange(value, mFields.Count - value)
            End Set
        End Property
        Public Property Field(ByVal Index As Integer) As String Implements IUniqueValueRenderer.Field
            Get
                Return mFields(Index)
            End Get
            Set(ByVal value As String)
                mFields(Index) = value
            End Set
        End Property
    End Class
    Public Class UniqueValueRendererClass : Inherits UniqueValueRenderer
    End Class

    Public Interface IAnnotateLayerProperties
        Property [Class] As String
        Property WhereClause As String
    End Interface
    Public Interface ILabelEngineLayerProperties
        Property Expression As String
        Property Symbol As ITextSymbol
    End Interface
    ''' <summary>One label class of a layer: its name, where clause, expression and symbol.</summary>
    Public Class LabelEngineLayerProperties
        Implements IAnnotateLayerProperties, ILabelEngineLayerProperties
        Public Property [Class] As String = "Default" Implements IAnnotateLayerProperties.Class
        Public Property WhereClause As String = "" Implements IAnnotateLayerProperties.WhereClause
        Public Property Expression As String = "" Implements ILabelEngineLayerProperties.Expression
        Public Property Symbol As ITextSymbol Implements ILabelEngineLayerProperties.Symbol
    End Class
    Public Class LabelEngineLayerPropertiesClass : Inherits LabelEngineLayerProperties
    End Class

    Public Interface IAnnotateLayerPropertiesCollection
        ReadOnly Property Count As Integer
        Sub Add(ByVal Item As IAnnotateLayerProperties)
        Sub Clear()
        Sub QueryItem(ByVal Index As Integer, ByRef Item As IAnnotateLayerProperties, ByRef placedElements As Object, ByRef unplacedElements As Object)
    End Interface
    ''' <summary>A layer's label classes; a new layer has one, "Default".</summary>
    Public Class AnnotateLayerPropertiesCollection
        Implements IAnnotateLayerPropertiesCollection
        Private ReadOnly mItems As New List(Of IAnnotateLayerProperties) From {New LabelEngineLayerProperties}
        Public ReadOnly Property Count As Integer Implements IAnnotateLayerPropertiesCollection.Count
            Get
                Return mItems.Count
            End Get
        End Property
        Public Sub Add(ByVal Item As IAnnotateLayerProperties) Implements IAnnotateLayerPropertiesCollection.Add
            mItems.Add(Item)
        End Sub
        Public Sub Clear() Implements IAnnotateLayerPropertiesCollection.Clear
            mItems.Clear()
        End Sub
        ''' <summary>
        ''' placedElements and unplacedElements come back as they were passed in this stub, unlike
        ''' ArcObjects, which returns the label class's placed and unplaced elements through them.
        ''' </summary>
        Public Sub QueryItem(ByVal Index As Integer, ByRef Item As IAnnotateLayerProperties, ByRef placedElements As Object, ByRef unplacedElements As Object) Implements IAnnotateLayerPropertiesCollection.QueryItem
            Item = mItems(Index)
        End Sub
    End Class

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
        ReadOnly Property AnnotationProperties As IAnnotateLayerPropertiesCollection
        Property DisplayField As String
        Property DisplayAnnotation As Boolean
        ReadOnly Property DisplayFeatureClass As IFeatureClass
    End Interface

    Public Interface ILegendGroup
        Property Heading As String
        Property Visible As Boolean
    End Interface
    Public Class LegendGroup
        Implements ILegendGroup
        Public Property Heading As String = "" Implements ILegendGroup.Heading
        Public Property Visible As Boolean = True Implements ILegendGroup.Visible
    End Class
    Public Interface ILegendInfo
        ReadOnly Property LegendGroupCount As Integer
        ReadOnly Property LegendGroup(ByVal Index As Integer) As ILegendGroup
    End Interface

    Public Interface IIdentifyObj
        ReadOnly Property Name As String
    End Interface
    Public Interface IRasterIdentifyObj
        Inherits IIdentifyObj
        ReadOnly Property MapTip As String
        ReadOnly Property Location As IPoint
    End Interface
    ''' <summary>What identify found in one raster cell: the cell's value as text.</summary>
    Public Class RasterIdentifyObj
        Implements IRasterIdentifyObj
        Private ReadOnly mName As String, mTip As String, mLocation As IPoint
        Friend Sub New(ByVal sName As String, ByVal sTip As String, ByVal location As IPoint)
            mName = sName : mTip = sTip : mLocation = location
        End Sub
        Public ReadOnly Property Name As String Implements IIdentifyObj.Name
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property MapTip As String Implements IRasterIdentifyObj.MapTip
            Get
                Return mTip
            End Get
        End Property
        Public ReadOnly Property Location As IPoint Implements IRasterIdentifyObj.Location
            Get
                Return mLocation
            End Get
        End Property
    End Class
    Public Interface IIdentify
        ''' <summary>What lies at the geometry; Nothing when nothing does.</summary>
        Function Identify(ByVal pGeom As IGeometry) As IArray
    End Interface

    Public Interface IDisplayTable
        ReadOnly Property DisplayTable As ITable
    End Interface
    Public Interface IDisplayRelationshipClass
        ReadOnly Property RelationshipClass As IRelationshipClass
        Sub DisplayRelationshipClass(ByVal relClass As IRelationshipClass, ByVal JoinType As esriJoinType)
    End Interface

    Public Interface ISelectionEvents
        Sub SelectionChanged()
    End Interface

    Partial Public Class FeatureLayer
        Implements IGeoFeatureLayer, IDisplayTable, IDisplayRelationshipClass, IGeoDataset, ILegendInfo
        Private mRenderer As IFeatureRenderer = New SimpleRenderer
        Private ReadOnly mLabels As New AnnotateLayerPropertiesCollection
        Private mDisplayField As String = ""
        Private mRelClass As IRelationshipClass
        Private mJoinType As esriJoinType
        Private ReadOnly mLegend As New LegendGroup
        Private mSelectionColor As IColor

        ''' <summary>The layer's selection as a live selection set of its feature class.</summary>
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                Return New MemSelectionSet(CType(mFeatureClass, MemTable), SelectedIDs, True)
            End Get
            Set(ByVal value As ISelectionSet)
                Dim ids As New List(Of Integer)
                If value IsNot Nothing Then
                    Dim e As IEnumIDs = value.IDs
                    e.Reset()
                    Dim i As Integer = e.Next
                    While i >= 0
                        ids.Add(i)
                        i = e.Next
                    End While
                End If
                SelectedIDs.Clear()
                SelectedIDs.AddRange(ids)
            End Set
        End Property
        Public Property SelectionColor As IColor Implements IFeatureSelection.SelectionColor
            Get
                Return mSelectionColor
            End Get
            Set(ByVal value As IColor)
                mSelectionColor = value
            End Set
        End Property
        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
            Get
                Return mRenderer
            End Get
            Set(ByVal value As IFeatureRenderer)
                mRenderer = value
            End Set
        End Property
        Public ReadOnly Property AnnotationProperties As IAnnotateLayerPropertiesCollection Implements IGeoFeatureLayer.AnnotationProperties
            Get
                Return mLabels
            End Get
        End Property
        Public Property DisplayField As String Implements IGeoFeatureLayer.DisplayField
            Get
                Return mDisplayField
            End Get
            Set(ByVal value As String)
                mDisplayField = value
            End Set
        End Property
        Public Property DisplayAnnotation As Boolean Implements IGeoFeatureLayer.DisplayAnnotation
        ''' <summary>The feature class the layer draws: its own (joins are not rebuilt).</summary>
        Public ReadOnly Property DisplayFeatureClass As IFeatureClass Implements IGeoFeatureLayer.DisplayFeatureClass
            Get
                Return mFeatureClass
            End Get
        End Property
        ''' <summary>The layer's table: its feature class (joins are not rebuilt).</summary>
        Public ReadOnly Property DisplayTable As ITable Implements IDisplayTable.DisplayTable
            Get
                ' Even with a join set through DisplayRelationshipClass, this stub gives back the
                ' bare feature class, unlike ArcObjects, whose display table for a joined layer
                ' also carries the joined table's fields.
                Return CType(mFeatureClass, ITable)
            End Get
        End Property
        Public ReadOnly Property RelationshipClass As IRelationshipClass Implements IDisplayRelationshipClass.RelationshipClass
            Get
                Return mRelClass
            End Get
        End Property
        ''' <summary>Keeps the join (Nothing removes it) and its type, which the layer as an ITable shows; DisplayTable stays its feature class.</summary>
        Public Sub DisplayRelationshipClass(ByVal relClass As IRelationshipClass, ByVal JoinType As esriJoinType) Implements IDisplayRelationshipClass.DisplayRelationshipClass
            mRelClass = relClass
            mJoinType = JoinType
        End Sub
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return CType(mFeatureClass, IGeoDataset).Extent
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return CType(mFeatureClass, IGeoDataset).SpatialReference
            End Get
        End Property
        Public ReadOnly Property LegendGroupCount As Integer Implements ILegendInfo.LegendGroupCount
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property LegendGroup(ByVal Index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                Return mLegend
            End Get
        End Property
    End Class

    Partial Public Class RasterLayer
        Implements IIdentify, ILegendInfo, IGeoDataset
        Private ReadOnly mLegend As New LegendGroup
        Public Sub CreateFromDataset(ByVal RasterDataset As IRasterDataset) Implements IRasterLayer.CreateFromDataset
            CreateFromRaster(RasterDataset.CreateDefaultRaster())
            If Name = "" AndAlso TypeOf RasterDataset Is IDataset Then Name = CType(RasterDataset, IDataset).Name
        End Sub
        ''' <summary>The value of the cell under a point (the geometry's centre): one object whose
        ''' MapTip is the value, or "NoData"; Nothing outside the raster.</summary>
        Public Function Identify(ByVal pGeom As IGeometry) As IArray Implements IIdentify.Identify
            ' Only a MemRaster can be identified in this stub, and any other raster gives Nothing,
            ' unlike ArcObjects, which identifies the cell of whatever raster the layer draws.
            Dim r As MemRaster = TryCast(Raster, MemRaster)
            If r Is Nothing OrElse pGeom Is Nothing OrElse pGeom.IsEmpty Then Return Nothing
            Dim env As IEnvelope = pGeom.Envelope
            Dim x As Double = (env.XMin + env.XMax) / 2, y As Double = (env.YMin + env.YMax) / 2
            Dim iRow, iCol As Integer
            If Not r.CellOf(x, y, iRow, iCol) Then Return Nothing
            Dim v As Double = r.Values(iRow, iCol)
            Dim a As New ESRI.ArcGIS.esriSystem.ArrayClass
            a.Add(New RasterIdentifyObj(Name, If(Double.IsNaN(v), "NoData", v.ToString(Globalization.CultureInfo.InvariantCulture)), r.CellCenter(iRow, iCol)))
            Return a
        End Function
        Public ReadOnly Property LegendGroupCount As Integer Implements ILegendInfo.LegendGroupCount
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property LegendGroup(ByVal Index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                Return mLegend
            End Get
        End Property
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return CType(Raster, IGeoDataset).Extent
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return CType(Raster, IGeoDataset).SpatialReference
            End Get
        End Property
    End Class

    Partial Public Class Map
        Implements ISelectionEvents
        ''' <summary>Clears the selection of every feature layer, group layers included.</summary>
        Public Sub ClearSelection() Implements IMap.ClearSelection
            Dim todo As New Queue(Of ILayer)(Layers)
            While todo.Count > 0
                Dim l As ILayer = todo.Dequeue()
                If TypeOf l Is IFeatureSelection Then CType(l, IFeatureSelection).Clear()
                If TypeOf l Is ICompositeLayer Then
                    Dim c As ICompositeLayer = CType(l, ICompositeLayer)
                    For i As Integer = 0 To c.Count - 1
                        todo.Enqueue(c.Layer(i))
                    Next
                End If
            End While
        End Sub
        ''' <summary>
        ''' The body is empty in this stub, so no listener hears of a selection change, unlike
        ''' ArcObjects, where this call fires the map's SelectionChanged event.
        ''' </summary>
        Public Sub SelectionChanged() Implements ISelectionEvents.SelectionChanged
        End Sub
    End Class

    Public Interface IBasicGeoprocessor
        Property SpatialReference As ISpatialReference
        Function Dissolve(ByVal InputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable
        Function Intersect(ByVal InputTable As ITable, ByVal useSelectedInput As Boolean, ByVal overlayTable As ITable, ByVal useSelectedOverlay As Boolean, ByVal Tolerance As Double, ByVal outputName As IFeatureClassName) As IFeatureClass
        Function Clip(ByVal InputTable As ITable, ByVal useSelectedInput As Boolean, ByVal clipTable As ITable, ByVal useSelectedClip As Boolean, ByVal Tolerance As Double, ByVal outputName As IFeatureClassName) As IFeatureClass
    End Interface
    ''' <summary>Geoprocessing is not rebuilt: every operation refuses.</summary>
    Public Class BasicGeoprocessor
        Implements IBasicGeoprocessor
        Public Property SpatialReference As ISpatialReference Implements IBasicGeoprocessor.SpatialReference
        ''' <summary>
        ''' Each tool here throws, whatever its arguments, unlike ArcObjects, where Dissolve,
        ''' Intersect and Clip build the output dataset named by outputName and return it.
        ''' </summary>
        Public Function Dissolve(ByVal InputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable Implements IBasicGeoprocessor.Dissolve
            Throw New COMException("The geoprocessing tool Dissolve is not available here.")
        End Function
        Public Function Intersect(ByVal InputTable As ITable, ByVal useSelectedInput As Boolean, ByVal overlayTable As ITable, ByVal useSelectedOverlay As Boolean, ByVal Tolerance As Double, ByVal outputName As IFeatureClassName) As IFeatureClass Implements IBasicGeoprocessor.Intersect
            Throw New COMException("The geoprocessing tool Intersect is not available here.")
        End Function
        Public Function Clip(ByVal InputTable As ITable, ByVal useSelectedInput As Boolean, ByVal clipTable As ITable, ByVal useSelectedClip As Boolean, ByVal Tolerance As Double, ByVal outputName As IFeatureClassName) As IFeatureClass Implements IBasicGeoprocessor.Clip
            Throw New COMException("The geoprocessing tool Clip is not available here.")
        End Function
    End Class
    Public Class BasicGeoprocessorClass : Inherits BasicGeoprocessor
    End Class
End Namespace

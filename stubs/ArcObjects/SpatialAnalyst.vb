' Part of the ArcObjects stand-in (README: stubs): ESRI.ArcGIS.GeoAnalyst and
' ESRI.ArcGIS.SpatialAnalyst. The raster analysis environment, feature class descriptors and
' neighbourhoods keep their settings; every raster operation (conversions of features to rasters
' included) needs the Spatial Analyst licence, which is not available here, and refuses with a
' COMException that says so.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst

Namespace ESRI.ArcGIS.GeoAnalyst
    ''' <summary>
    ''' Each Op class inherits RasterAnalysis, so a new instance copies its settings from the top of
    ''' one Shared stack of defaults. SetAsNewDefaultEnvironment pushes a snapshot of its instance
    ''' onto that stack, and RestoreToPreviousDefaultEnvironment pops it. The snapshot copies
    ''' references, so the envelope, mask, workspace and spatial reference objects are shared rather
    ''' than cloned. Every analysis method throws the COMException built by NoLicence without
    ''' reading those settings or its arguments. FeatureClassDescriptor does real work: it gathers
    ''' object IDs from the feature class or a selection set, and takes Extent and SpatialReference
    ''' from the feature class.
    ''' </summary>
    Public Enum esriRasterEnvSettingEnum
        esriRasterEnvMinOf = 1
        esriRasterEnvMaxOf = 2
        esriRasterEnvValue = 3
        esriRasterEnvIntersectionOf = 4
        esriRasterEnvUnionOf = 5
    End Enum
    Public Enum esriGeoAnalysisPathEnum
        esriGeoAnalysisPathForEachCell = 1
        esriGeoAnalysisPathForEachZone = 2
        esriGeoAnalysisPathBestSingle = 3
    End Enum
    Public Enum esriGeoAnalysisSliceEnum
        esriGeoAnalysisSliceEqualArea = 1
        esriGeoAnalysisSliceEqualInterval = 2
    End Enum
    Public Enum esriGeoAnalysisStatisticsEnum
        esriGeoAnalysisStatsMean = 1
        esriGeoAnalysisStatsMajority = 2
        esriGeoAnalysisStatsMaximum = 3
        esriGeoAnalysisStatsMedian = 4
        esriGeoAnalysisStatsMinimum = 5
        esriGeoAnalysisStatsMinority = 6
        esriGeoAnalysisStatsRange = 7
        esriGeoAnalysisStatsStd = 8
        esriGeoAnalysisStatsSum = 9
        esriGeoAnalysisStatsVariety = 10
    End Enum
    Public Enum esriGeoAnalysisUnitsEnum
        esriUnitsCells = 1
        esriUnitsMap = 2
    End Enum
    Public Enum esriGeoAnalysisZonalGeometryEnum
        esriGeoAnalysisZonalArea = 1
        esriGeoAnalysisZonalPerimeter = 2
        esriGeoAnalysisZonalThickness = 3
        esriGeoAnalysisZonalCentroid = 4
    End Enum

    Public Interface IRasterAnalysisEnvironment
        Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal cellSizeProvider As Object = Nothing)
        Sub GetCellSize(ByRef envType As esriRasterEnvSettingEnum, ByRef cellSize As Double)
        Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal extentProvider As Object = Nothing, Optional ByVal snapRasterData As Object = Nothing)
        Sub GetExtent(ByRef envType As esriRasterEnvSettingEnum, ByRef extent As IEnvelope)
        Property Mask As IGeoDataset
        Property OutWorkspace As IWorkspace
        Property OutSpatialReference As ISpatialReference
        Sub SetAsNewDefaultEnvironment()
        Sub RestoreToPreviousDefaultEnvironment()
        Sub Reset()
    End Interface

    ''' <summary>
    ''' The settings of a raster analysis: cell size and extent (a number or an envelope, or taken
    ''' from a raster), mask, output workspace and spatial reference. SetAsNewDefaultEnvironment makes
    ''' these settings the ones new operations start with.
    ''' </summary>
    Public Class RasterAnalysis
        Implements IRasterAnalysisEnvironment
        Private Shared ReadOnly Defaults As New Stack(Of RasterAnalysis)
        Private mCellType As esriRasterEnvSettingEnum = esriRasterEnvSettingEnum.esriRasterEnvMaxOf
        Private mCellSize As Double
        Private mExtentType As esriRasterEnvSettingEnum = esriRasterEnvSettingEnum.esriRasterEnvIntersectionOf
        Private mExtent As IEnvelope
        Private mMask As IGeoDataset
        Private mOutWorkspace As IWorkspace
        Private mOutSR As ISpatialReference

        Public Sub New()
            If Defaults.Count > 0 Then CopyFrom(Defaults.Peek())
        End Sub
        Private Sub CopyFrom(ByVal o As RasterAnalysis)
            mCellType = o.mCellType : mCellSize = o.mCellSize : mExtentType = o.mExtentType : mExtent = o.mExtent
            mMask = o.mMask : mOutWorkspace = o.mOutWorkspace : mOutSR = o.mOutSR
        End Sub

        ''' <summary>A number is the cell size; a raster gives its cell size.</summary>
        Public Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal cellSizeProvider As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
            mCellType = envType
            If TypeOf cellSizeProvider Is ESRI.ArcGIS.DataSourcesRaster.IRasterProps Then
                mCellSize = CType(cellSizeProvider, ESRI.ArcGIS.DataSourcesRaster.IRasterProps).MeanCellSize.X
            ElseIf cellSizeProvider IsNot Nothing AndAlso IsNumeric(cellSizeProvider) Then
                mCellSize = CDbl(cellSizeProvider)
            End If
        End Sub
        Public Sub GetCellSize(ByRef envType As esriRasterEnvSettingEnum, ByRef cellSize As Double) Implements IRasterAnalysisEnvironment.GetCellSize
            envType = mCellType : cellSize = mCellSize
        End Sub
        ''' <summary>An envelope is the extent; a dataset gives its extent.</summary>
        Public Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal extentProvider As Object = Nothing, Optional ByVal snapRasterData As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
            ' This stub ignores snapRasterData and stores the extent exactly as given; in
            ' ArcObjects the analysis extent is snapped to the cells of that raster.
            mExtentType = envType
            If TypeOf extentProvider Is IEnvelope Then
                mExtent = CType(extentProvider, IEnvelope)
            ElseIf TypeOf extentProvider Is IGeoDataset Then
                mExtent = CType(extentProvider, IGeoDataset).Extent
            End If
        End Sub
        Public Sub GetExtent(ByRef envType As esriRasterEnvSettingEnum, ByRef extent As IEnvelope) Implements IRasterAnalysisEnvironment.GetExtent
            envType = mExtentType : extent = mExtent
        End Sub
        Public Property Mask As IGeoDataset Implements IRasterAnalysisEnvironment.Mask
            Get
                Return mMask
            End Get
            Set(ByVal value As IGeoDataset)
                mMask = value
            End Set
        End Property
        Public Property OutWorkspace As IWorkspace Implements IRasterAnalysisEnvironment.OutWorkspace
            Get
                Return mOutWorkspace
            End Get
            Set(ByVal value As IWorkspace)
                mOutWorkspace = value
            End Set
        End Property
        Public Property OutSpatialReference As ISpatialReference Implements IRasterAnalysisEnvironment.OutSpatialReference
            Get
                Return mOutSR
            End Get
            Set(ByVal value As ISpatialReference)
                mOutSR = value
            End Set
        End Property
        Public Sub SetAsNewDefaultEnvironment() Implements IRasterAnalysisEnvironment.SetAsNewDefaultEnvironment
            Dim d As New RasterAnalysis
            d.CopyFrom(Me)
            Defaults.Push(d)
        End Sub
        Public Sub RestoreToPreviousDefaultEnvironment() Implements IRasterAnalysisEnvironment.RestoreToPreviousDefaultEnvironment
            If Defaults.Count > 0 Then Defaults.Pop()
        End Sub
        Public Sub Reset() Implements IRasterAnalysisEnvironment.Reset
            CopyFrom(New RasterAnalysis With {.mOutWorkspace = Nothing})
            mCellSize = 0 : mExtent = Nothing : mMask = Nothing : mOutWorkspace = Nothing : mOutSR = Nothing
        End Sub

        ''' <summary>The error every raster operation gives: there is no Spatial Analyst licence.</summary>
        Protected Friend Shared Function NoLicence() As COMException
            Return New COMException("The Spatial Analyst licence is not available: raster analysis can't run here.", &H80040A1A)
        End Function
    End Class
    Public Class RasterAnalysisClass : Inherits RasterAnalysis
    End Class

    Public Interface IRasterMakerOp
        Function MakeConstant(ByVal value As Double, ByVal treatAsInteger As Boolean) As IGeoDataset
        Function MakeRandom(Optional ByVal seed As Object = Nothing) As IGeoDataset
        Function MakeNormal(Optional ByVal seed As Object = Nothing) As IGeoDataset
    End Interface
    Public Class RasterMakerOp
        Inherits RasterAnalysis
        Implements IRasterMakerOp
        Public Function MakeConstant(ByVal value As Double, ByVal treatAsInteger As Boolean) As IGeoDataset Implements IRasterMakerOp.MakeConstant
            Throw NoLicence()
        End Function
        Public Function MakeRandom(Optional ByVal seed As Object = Nothing) As IGeoDataset Implements IRasterMakerOp.MakeRandom
            Throw NoLicence()
        End Function
        Public Function MakeNormal(Optional ByVal seed As Object = Nothing) As IGeoDataset Implements IRasterMakerOp.MakeNormal
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterMakerOpClass : Inherits RasterMakerOp
    End Class

    Public Interface IConversionOp
        Function RasterDataToPointFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IGeoDataset
        Function RasterDataToPolygonFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal doWeed As Boolean) As IGeoDataset
        Function RasterDataToLineFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal zeroAsBackground As Boolean, ByVal doWeed As Boolean, Optional ByVal minDangle As Object = Nothing) As IGeoDataset
        Function ToRasterDataset(ByVal geoDataset As IGeoDataset, ByVal rasterFormat As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset
    End Interface
    Public Class RasterConversionOp
        Inherits RasterAnalysis
        Implements IConversionOp
        Public Function RasterDataToPointFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IGeoDataset Implements IConversionOp.RasterDataToPointFeatureData
            Throw NoLicence()
        End Function
        Public Function RasterDataToPolygonFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal doWeed As Boolean) As IGeoDataset Implements IConversionOp.RasterDataToPolygonFeatureData
            Throw NoLicence()
        End Function
        Public Function RasterDataToLineFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal zeroAsBackground As Boolean, ByVal doWeed As Boolean, Optional ByVal minDangle As Object = Nothing) As IGeoDataset Implements IConversionOp.RasterDataToLineFeatureData
            Throw NoLicence()
        End Function
        Public Function ToRasterDataset(ByVal geoDataset As IGeoDataset, ByVal rasterFormat As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset Implements IConversionOp.ToRasterDataset
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterConversionOpClass : Inherits RasterConversionOp
    End Class

    Public Interface IReclassOp
        Function Slice(ByVal geoDataset As IGeoDataset, ByVal sliceType As esriGeoAnalysisSliceEnum, ByVal numberZones As Integer, Optional ByVal baseZone As Object = Nothing) As IGeoDataset
        Function Lookup(ByVal geoDataset As IGeoDataset, ByVal fieldName As String) As IGeoDataset
    End Interface
    Public Class RasterReclassOp
        Inherits RasterAnalysis
        Implements IReclassOp
        Public Function Slice(ByVal geoDataset As IGeoDataset, ByVal sliceType As esriGeoAnalysisSliceEnum, ByVal numberZones As Integer, Optional ByVal baseZone As Object = Nothing) As IGeoDataset Implements IReclassOp.Slice
            Throw NoLicence()
        End Function
        Public Function Lookup(ByVal geoDataset As IGeoDataset, ByVal fieldName As String) As IGeoDataset Implements IReclassOp.Lookup
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterReclassOpClass : Inherits RasterReclassOp
    End Class

    Public Interface ISurfaceOp
        Function Curvature(ByVal GeoDataset As IGeoDataset, ByVal profile As Boolean, ByVal plan As Boolean) As IGeoDataset
    End Interface
    Public Class RasterSurfaceOp
        Inherits RasterAnalysis
        Implements ISurfaceOp
        Public Function Curvature(ByVal GeoDataset As IGeoDataset, ByVal profile As Boolean, ByVal plan As Boolean) As IGeoDataset Implements ISurfaceOp.Curvature
            Throw NoLicence()
        End Function
    End Class

    Public Interface IRasterNeighborhood
        Sub SetCircle(ByVal radius As Double, ByVal unitsType As esriGeoAnalysisUnitsEnum)
    End Interface
    ''' <summary>The neighbourhood of a focal operation: a circle of a radius in cells or map units.</summary>
    Public Class RasterNeighborhood
        Implements IRasterNeighborhood
        Friend Radius As Double
        Friend Units As esriGeoAnalysisUnitsEnum = esriGeoAnalysisUnitsEnum.esriUnitsCells
        Public Sub SetCircle(ByVal radius As Double, ByVal unitsType As esriGeoAnalysisUnitsEnum) Implements IRasterNeighborhood.SetCircle
            Me.Radius = radius : Units = unitsType
        End Sub
    End Class

    Public Interface IFeatureClassDescriptor
        Sub Create(ByVal FeatureClass As IFeatureClass, ByVal filter As IQueryFilter, ByVal FieldName As String)
        Sub CreateFromSelectionSet(ByVal SelectionSet As ISelectionSet, ByVal filter As IQueryFilter, ByVal FieldName As String)
        ReadOnly Property FeatureClass As IFeatureClass
        ReadOnly Property SelectionSet As ISelectionSet
    End Interface
    ''' <summary>
    ''' Features of a feature class, and the field whose values a raster operation takes from them:
    ''' the features the filter selects (Create), or those of a selection set that the filter also
    ''' selects (CreateFromSelectionSet); SelectionSet holds them. As a dataset it has the extent and
    ''' spatial reference of its feature class.
    ''' </summary>
    Public Class FeatureClassDescriptor
        Implements IFeatureClassDescriptor, IGeoDataset
        Private mFeatureClass As IFeatureClass
        Private mSelection As ISelectionSet
        Friend FieldName As String = ""
        Public Sub Create(ByVal FeatureClass As IFeatureClass, ByVal filter As IQueryFilter, ByVal FieldName As String) Implements IFeatureClassDescriptor.Create
            mFeatureClass = FeatureClass
            mSelection = FeatureClass.Select(filter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            Me.FieldName = FieldName
        End Sub
        Public Sub CreateFromSelectionSet(ByVal SelectionSet As ISelectionSet, ByVal filter As IQueryFilter, ByVal FieldName As String) Implements IFeatureClassDescriptor.CreateFromSelectionSet
            Dim t As ITable = SelectionSet.Target
            mFeatureClass = CType(t, IFeatureClass)
            mSelection = t.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionEmpty, Nothing)
            Dim c As ICursor = Nothing
            SelectionSet.Search(filter, False, c)
            Dim r As IRow = c.NextRow
            While r IsNot Nothing
                mSelection.Add(r.OID)
                r = c.NextRow
            End While
            Me.FieldName = FieldName
        End Sub
        Public ReadOnly Property FeatureClass As IFeatureClass Implements IFeatureClassDescriptor.FeatureClass
            Get
                Return mFeatureClass
            End Get
        End Property
        Public ReadOnly Property SelectionSet As ISelectionSet Implements IFeatureClassDescriptor.SelectionSet
            Get
                Return mSelection
            End Get
        End Property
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
    End Class

    Public Interface IRasterConvertHelper
        Function ToRaster1(ByVal pIn1 As IGeoDataset, ByVal rasterFormat As String, ByVal rasterEnv As IRasterAnalysisEnvironment) As IRaster
    End Interface
    ''' <summary>Turning features into rasters is a Spatial Analyst operation: it refuses.</summary>
    Public Class RasterConvertHelper
        Implements IRasterConvertHelper
        Public Function ToRaster1(ByVal pIn1 As IGeoDataset, ByVal rasterFormat As String, ByVal rasterEnv As IRasterAnalysisEnvironment) As IRaster Implements IRasterConvertHelper.ToRaster1
            Throw RasterAnalysis.NoLicence()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst
    Public Interface IConditionalOp
        Function Con(ByVal conditionalRaster As IGeoDataset, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As Object = Nothing) As IGeoDataset
        Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset
    End Interface
    Public Interface ILogicalOp
        Function IsNull(ByVal geoDataset As IGeoDataset) As IGeoDataset
        Function EqualTo(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function NotEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function GreaterThan(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function GreaterThanEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function LessThan(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function LessThanEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function BooleanAnd(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function BooleanOr(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function BooleanNot(ByVal geoDataset As IGeoDataset) As IGeoDataset
    End Interface
    Public Interface IMathOp
        Function Abs(ByVal geoDataset As IGeoDataset) As IGeoDataset
        Function Plus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function Minus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function Times(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function Divide(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function Int(ByVal geoDataset As IGeoDataset) As IGeoDataset
        Function Float(ByVal geoDataset As IGeoDataset) As IGeoDataset
        Function Power(ByVal geoDataset As IGeoDataset, ByVal dPower As Double) As IGeoDataset
        Function PowerByCellValue(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
    End Interface
    Public Interface IBitwiseOp
        Function [And](ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
    End Interface
    Public Interface IDistanceOp
        Function CostBackLink(ByVal sourceData As IGeoDataset, ByVal costRaster As IGeoDataset, Optional ByVal maxDistance As Object = Nothing, Optional ByVal valueRaster As Object = Nothing) As IGeoDataset
        Function CostDistance(ByVal sourceData As IGeoDataset, ByVal costRaster As IGeoDataset, Optional ByVal maxDistance As Object = Nothing, Optional ByVal valueRaster As Object = Nothing) As IGeoDataset
        Function CostPath(ByVal sourceData As IGeoDataset, ByVal costDistanceRaster As IGeoDataset, ByVal backlinkRaster As IGeoDataset, ByVal pathType As esriGeoAnalysisPathEnum) As IGeoDataset
        Function CostPathAsPolyline(ByVal sourceData As Object, ByVal costDistanceRaster As IGeoDataset, ByVal backlinkRaster As IGeoDataset) As IGeometryCollection
        Function EucDistance(ByVal sourceData As IGeoDataset, Optional ByVal maxDistance As Object = Nothing, Optional ByVal valueRaster As Object = Nothing) As IGeoDataset
        Function CostDistanceFull(ByVal sourceData As IGeoDataset, ByVal costRaster As IGeoDataset, ByVal distance As Boolean, ByVal backlink As Boolean, ByVal allocation As Boolean, Optional ByVal maxDistance As Object = Nothing, Optional ByVal valueRaster As Object = Nothing) As IGeoDataset
    End Interface
    Public Interface IExtractionOp
        Function Polygon(ByVal geoDataset As IGeoDataset, ByVal pPolygon As IPolygon, ByVal selectInside As Boolean) As IGeoDataset
        Function Points(ByVal geoDataset As IGeoDataset, ByVal pPoints As IPointCollection, ByVal selectInside As Boolean) As IGeoDataset
        Function Rectangle(ByVal geoDataset As IGeoDataset, ByVal pEnvelope As IEnvelope, ByVal selectInside As Boolean) As IGeoDataset
        Function Raster(ByVal geoDataset As IGeoDataset, ByVal maskGeoDataset As IGeoDataset) As IGeoDataset
    End Interface
    Public Interface IHydrologyOp
        Function FlowDirection(ByVal geoDataset As IGeoDataset, ByVal createDrop As Boolean, ByVal forceFlowAtEdge As Boolean) As IGeoDataset
        Function FlowAccumulation(ByVal directionRaster As IGeoDataset, Optional ByVal weightRaster As Object = Nothing) As IGeoDataset
        Function FlowLength(ByVal directionRaster As IGeoDataset, ByVal upstream As Boolean, Optional ByVal weightRaster As Object = Nothing) As IGeoDataset
        Function Fill(ByVal geoDataset As IGeoDataset, Optional ByVal zLimit As Object = Nothing) As IGeoDataset
        Function Sink(ByVal directionRaster As IGeoDataset) As IGeoDataset
        Function Watershed(ByVal directionRaster As IGeoDataset, ByVal sourceRaster As IGeoDataset) As IGeoDataset
        Function StreamToFeature(ByVal streamRaster As IGeoDataset, ByVal directionRaster As IGeoDataset, ByVal simplify As Boolean) As IGeoDataset
        Function StreamLink(ByVal streamRaster As IGeoDataset, ByVal directionRaster As IGeoDataset) As IGeoDataset
        Function SnapPourPoint(ByVal sourceRaster As IGeoDataset, ByVal accumulationRaster As IGeoDataset, ByVal snapDistance As Double) As IGeoDataset
        Function Basin(ByVal directionRaster As IGeoDataset) As IGeoDataset
    End Interface
    Public Interface IMapAlgebraOp
        Sub BindRaster(ByVal geoDataset As IGeoDataset, ByVal name As String)
        Sub UnbindRaster(ByVal name As String)
        Function Execute(ByVal expression As String) As IGeoDataset
    End Interface
    Public Interface IZonalOp
        Function ZonalStatistics(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal statisticsType As esriGeoAnalysisStatisticsEnum, ByVal ignoreNoData As Boolean) As IGeoDataset
        Function ZonalGeometry(ByVal zoneDataset As IGeoDataset, ByVal Type As esriGeoAnalysisZonalGeometryEnum) As IGeoDataset
        Function ZonalStatisticsAsTable(ByVal zone As IGeoDataset, ByVal value As IGeoDataset, ByVal ignoreNoData As Boolean) As ITable
        Function ZonalFill(ByVal zoneDataset As IGeoDataset, ByVal weightDataset As IGeoDataset) As IGeoDataset
    End Interface
    Public Interface IGeneralizeOp
        Function Expand(ByVal geoDataset As IGeoDataset, ByVal numberCells As Integer, ByVal zoneValues As Object) As IGeoDataset
        Function Shrink(ByVal geoDataset As IGeoDataset, ByVal numberCells As Integer, ByVal zoneValues As Object) As IGeoDataset
        Function RegionGroup(ByVal geoDataset As IGeoDataset, ByVal useEightConnectedness As Boolean, ByVal withinZones As Boolean, ByVal createLinkField As Boolean, Optional ByVal excludedValue As Object = Nothing) As IGeoDataset
    End Interface
    Public Interface INeighborhoodOp
        Function FocalStatistics(ByVal geoDataset As IGeoDataset, ByVal statisticsType As esriGeoAnalysisStatisticsEnum, ByVal neighborhood As Object, ByVal ignoreNoData As Boolean) As IGeoDataset
    End Interface
    Public Interface ILocalOp
        Function Combine(ByVal rasters As IGeoDataset) As IGeoDataset
    End Interface

    Public Class RasterConditionalOp
        Inherits RasterAnalysis
        Implements IConditionalOp
        Public Function Con(ByVal conditionalRaster As IGeoDataset, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As Object = Nothing) As IGeoDataset Implements IConditionalOp.Con
            Throw NoLicence()
        End Function
        Public Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset Implements IConditionalOp.SetNull
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterConditionalOpClass : Inherits RasterConditionalOp
    End Class

    Public Class RasterMathOps
        Inherits RasterAnalysis
        Implements ILogicalOp, IMathOp, IBitwiseOp
        Public Function IsNull(ByVal geoDataset As IGeoDataset) As IGeoDataset Implements ILogicalOp.IsNull
            Throw NoLicence()
        End Function
        Public Function BooleanNot(ByVal geoDataset As IGeoDataset) As IGeoDataset Implements ILogicalOp.BooleanNot
            Throw NoLicence()
        End Function
        Public Function Abs(ByVal geoDataset As IGeoDataset) As IGeoDataset Implements IMathOp.Abs
            Throw NoLicence()
        End Function
        Public Function Int(ByVal geoDataset As IGeoDataset) As IGeoDataset Implements IMathOp.Int
            Throw NoLicence()
        End Function
        Public Function Float(ByVal geoDataset As IGeoDataset) As IGeoDataset Implements IMathOp.Float
            Throw NoLicence()
        End Function
        Public Function EqualTo(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.EqualTo
            Throw NoLicence()
        End Function
        Public Function NotEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.NotEqual
            Throw NoLicence()
        End Function
        Public Function GreaterThan(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.GreaterThan
            Throw NoLicence()
        End Function
        Public Function GreaterThanEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.GreaterThanEqual
            Throw NoLicence()
        End Function
        Public Function LessThan(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.LessThan
            Throw NoLicence()
        End Function
        Public Function LessThanEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.LessThanEqual
            Throw NoLicence()
        End Function
        Public Function BooleanAnd(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.BooleanAnd
            Throw NoLicence()
        End Function
        Public Function BooleanOr(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.BooleanOr
            Throw NoLicence()
        End Function
        Public Function Plus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.Plus
            Throw NoLicence()
        End Function
        Public Function Minus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.Minus
            Throw NoLicence()
        End Function
        Public Function Times(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.Times
            Throw NoLicence()
        End Function
        Public Function Divide(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.Divide
            Throw NoLicence()
        End Function
        Public Function PowerByCellValue(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.PowerByCellValue
            Throw NoLicence()
        End Function
        Public Function Power(ByVal geoDataset As IGeoDataset, ByVal dPower As Double) As IGeoDataset Implements IMathOp.Power
            Throw NoLicence()
        End Function
        Public Function [And](ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IBitwiseOp.And
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterMathOpsClass : Inherits RasterMathOps
    End Class

    Public Class RasterDistanceOp
        Inherits RasterAnalysis
        Implements IDistanceOp
        Public Function CostBackLink(ByVal sourceData As IGeoDataset, ByVal costRaster As IGeoDataset, Optional ByVal maxDistance As Object = Nothing, Optional ByVal valueRaster As Object = Nothing) As IGeoDataset Implements IDistanceOp.CostBackLink
            Throw NoLicence()
        End Function
        Public Function CostDistance(ByVal sourceData As IGeoDataset, ByVal costRaster As IGeoDataset, Optional ByVal maxDistance As Object = Nothing, Optional ByVal valueRaster As Object = Nothing) As IGeoDataset Implements IDistanceOp.CostDistance
            Throw NoLicence()
        End Function
        Public Function CostPath(ByVal sourceData As IGeoDataset, ByVal costDistanceRaster As IGeoDataset, ByVal backlinkRaster As IGeoDataset, ByVal pathType As esriGeoAnalysisPathEnum) As IGeoDataset Implements IDistanceOp.CostPath
            Throw NoLicence()
        End Function
        Public Function CostPathAsPolyline(ByVal sourceData As Object, ByVal costDistanceRaster As IGeoDataset, ByVal backlinkRaster As IGeoDataset) As IGeometryCollection Implements IDistanceOp.CostPathAsPolyline
            Throw NoLicence()
        End Function
        Public Function EucDistance(ByVal sourceData As IGeoDataset, Optional ByVal maxDistance As Object = Nothing, Optional ByVal valueRaster As Object = Nothing) As IGeoDataset Implements IDistanceOp.EucDistance
            Throw NoLicence()
        End Function
        Public Function CostDistanceFull(ByVal sourceData As IGeoDataset, ByVal costRaster As IGeoDataset, ByVal distance As Boolean, ByVal backlink As Boolean, ByVal allocation As Boolean, Optional ByVal maxDistance As Object = Nothing, Optional ByVal valueRaster As Object = Nothing) As IGeoDataset Implements IDistanceOp.CostDistanceFull
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterDistanceOpClass : Inherits RasterDistanceOp
    End Class

    Public Class RasterExtractionOp
        Inherits RasterAnalysis
        Implements IExtractionOp
        Public Function Polygon(ByVal geoDataset As IGeoDataset, ByVal pPolygon As IPolygon, ByVal selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Polygon
            Throw NoLicence()
        End Function
        Public Function Points(ByVal geoDataset As IGeoDataset, ByVal pPoints As IPointCollection, ByVal selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Points
            Throw NoLicence()
        End Function
        Public Function Rectangle(ByVal geoDataset As IGeoDataset, ByVal pEnvelope As IEnvelope, ByVal selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Rectangle
            Throw NoLicence()
        End Function
        Public Function Raster(ByVal geoDataset As IGeoDataset, ByVal maskGeoDataset As IGeoDataset) As IGeoDataset Implements IExtractionOp.Raster
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterExtractionOpClass : Inherits RasterExtractionOp
    End Class

    Public Class RasterHydrologyOp
        Inherits RasterAnalysis
        Implements IHydrologyOp
        Public Function FlowDirection(ByVal geoDataset As IGeoDataset, ByVal createDrop As Boolean, ByVal forceFlowAtEdge As Boolean) As IGeoDataset Implements IHydrologyOp.FlowDirection
            Throw NoLicence()
        End Function
        Public Function FlowAccumulation(ByVal directionRaster As IGeoDataset, Optional ByVal weightRaster As Object = Nothing) As IGeoDataset Implements IHydrologyOp.FlowAccumulation
            Throw NoLicence()
        End Function
        Public Function FlowLength(ByVal directionRaster As IGeoDataset, ByVal upstream As Boolean, Optional ByVal weightRaster As Object = Nothing) As IGeoDataset Implements IHydrologyOp.FlowLength
            Throw NoLicence()
        End Function
        Public Function Fill(ByVal geoDataset As IGeoDataset, Optional ByVal zLimit As Object = Nothing) As IGeoDataset Implements IHydrologyOp.Fill
            Throw NoLicence()
        End Function
        Public Function Sink(ByVal directionRaster As IGeoDataset) As IGeoDataset Implements IHydrologyOp.Sink
            Throw NoLicence()
        End Function
        Public Function Watershed(ByVal directionRaster As IGeoDataset, ByVal sourceRaster As IGeoDataset) As IGeoDataset Implements IHydrologyOp.Watershed
            Throw NoLicence()
        End Function
        Public Function StreamToFeature(ByVal streamRaster As IGeoDataset, ByVal directionRaster As IGeoDataset, ByVal simplify As Boolean) As IGeoDataset Implements IHydrologyOp.StreamToFeature
            Throw NoLicence()
        End Function
        Public Function StreamLink(ByVal streamRaster As IGeoDataset, ByVal directionRaster As IGeoDataset) As IGeoDataset Implements IHydrologyOp.StreamLink
            Throw NoLicence()
        End Function
        Public Function SnapPourPoint(ByVal sourceRaster As IGeoDataset, ByVal accumulationRaster As IGeoDataset, ByVal snapDistance As Double) As IGeoDataset Implements IHydrologyOp.SnapPourPoint
            Throw NoLicence()
        End Function
        Public Function Basin(ByVal directionRaster As IGeoDataset) As IGeoDataset Implements IHydrologyOp.Basin
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterHydrologyOpClass : Inherits RasterHydrologyOp
    End Class

    ''' <summary>Map algebra: bound rasters are kept; Execute refuses.</summary>
    Public Class RasterMapAlgebraOp
        Inherits RasterAnalysis
        Implements IMapAlgebraOp
        Private ReadOnly mBound As New Dictionary(Of String, IGeoDataset)(StringComparer.OrdinalIgnoreCase)
        Public Sub BindRaster(ByVal geoDataset As IGeoDataset, ByVal name As String) Implements IMapAlgebraOp.BindRaster
            mBound(name) = geoDataset
        End Sub
        Public Sub UnbindRaster(ByVal name As String) Implements IMapAlgebraOp.UnbindRaster
            mBound.Remove(name)
        End Sub
        Public Function Execute(ByVal expression As String) As IGeoDataset Implements IMapAlgebraOp.Execute
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterMapAlgebraOpClass : Inherits RasterMapAlgebraOp
    End Class

    Public Class RasterZonalOp
        Inherits RasterAnalysis
        Implements IZonalOp
        Public Function ZonalStatistics(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal statisticsType As esriGeoAnalysisStatisticsEnum, ByVal ignoreNoData As Boolean) As IGeoDataset Implements IZonalOp.ZonalStatistics
            Throw NoLicence()
        End Function
        Public Function ZonalGeometry(ByVal zoneDataset As IGeoDataset, ByVal Type As esriGeoAnalysisZonalGeometryEnum) As IGeoDataset Implements IZonalOp.ZonalGeometry
            Throw NoLicence()
        End Function
        Public Function ZonalStatisticsAsTable(ByVal zone As IGeoDataset, ByVal value As IGeoDataset, ByVal ignoreNoData As Boolean) As ITable Implements IZonalOp.ZonalStatisticsAsTable
            Throw NoLicence()
        End Function
        Public Function ZonalFill(ByVal zoneDataset As IGeoDataset, ByVal weightDataset As IGeoDataset) As IGeoDataset Implements IZonalOp.ZonalFill
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterZonalOpClass : Inherits RasterZonalOp
    End Class

    Public Class RasterGeneralizeOp
        Inherits RasterAnalysis
        Implements IGeneralizeOp
        Public Function Expand(ByVal geoDataset As IGeoDataset, ByVal numberCells As Integer, ByVal zoneValues As Object) As IGeoDataset Implements IGeneralizeOp.Expand
            Throw NoLicence()
        End Function
        Public Function Shrink(ByVal geoDataset As IGeoDataset, ByVal numberCells As Integer, ByVal zoneValues As Object) As IGeoDataset Implements IGeneralizeOp.Shrink
            Throw NoLicence()
        End Function
        Public Function RegionGroup(ByVal geoDataset As IGeoDataset, ByVal useEightConnectedness As Boolean, ByVal withinZones As Boolean, ByVal createLinkField As Boolean, Optional ByVal excludedValue As Object = Nothing) As IGeoDataset Implements IGeneralizeOp.RegionGroup
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterGeneralizeOpClass : Inherits RasterGeneralizeOp
    End Class

    Public Class RasterNeighborhoodOp
        Inherits RasterAnalysis
        Implements INeighborhoodOp
        Public Function FocalStatistics(ByVal geoDataset As IGeoDataset, ByVal statisticsType As esriGeoAnalysisStatisticsEnum, ByVal neighborhood As Object, ByVal ignoreNoData As Boolean) As IGeoDataset Implements INeighborhoodOp.FocalStatistics
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterNeighborhoodOpClass : Inherits RasterNeighborhoodOp
    End Class

    Public Class RasterLocalOp
        Inherits RasterAnalysis
        Implements ILocalOp
        Public Function Combine(ByVal rasters As IGeoDataset) As IGeoDataset Implements ILocalOp.Combine
            Throw NoLicence()
        End Function
    End Class
    Public Class RasterLocalOpClass : Inherits RasterLocalOp
    End Class
End Namespace

' Part of the ArcObjects stand-in (README: stubs): selection sets, spatial filters, edit sessions,
' domains, subtypes and the other geodatabase interfaces the parts call.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriSelectionType
        esriSelectionTypeIDSet = 1
        esriSelectionTypeSnapshot = 2
        esriSelectionTypeHybrid = 3
    End Enum
    Public Enum esriSelectionOption
        esriSelectionOptionNormal = 1
        esriSelectionOptionOnlyOne = 2
        esriSelectionOptionEmpty = 3
    End Enum
    Public Enum esriSpatialRelEnum
        esriSpatialRelUndefined = 0
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelIndexIntersects = 3
        esriSpatialRelTouches = 4
        esriSpatialRelOverlaps = 5
        esriSpatialRelCrosses = 6
        esriSpatialRelWithin = 7
        esriSpatialRelContains = 8
        esriSpatialRelRelation = 9
    End Enum
    Public Enum esriRelCardinality
        esriRelCardinalityOneToOne = 1
        esriRelCardinalityOneToMany = 2
        esriRelCardinalityManyToMany = 3
    End Enum
    Public Enum esriDomainType
        esriDTRange = 1
        esriDTCodedValue = 2
    End Enum

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property SpatialRel As esriSpatialRelEnum
        Property GeometryField As String
    End Interface

    Public Class SpatialFilter
        Inherits QueryFilter
        Implements ISpatialFilter
        Private mGeometry As IGeometry
        Private mRel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects
        Private mField As String = ""
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
            Get
                Return mGeometry
            End Get
            Set(ByVal value As IGeometry)
                mGeometry = value
            End Set
        End Property
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
            Get
                Return mRel
            End Get
            Set(ByVal value As esriSpatialRelEnum)
                mRel = value
            End Set
        End Property
        Public Property GeometryField As String Implements ISpatialFilter.GeometryField
            Get
                Return mField
            End Get
            Set(ByVal value As String)
                mField = value
            End Set
        End Property

        ''' <summary>Does a feature's shape stand in this filter's relation to the filter geometry?</summary>
        Friend Function Matches(ByVal shape As IGeometry) As Boolean
            If mGeometry Is Nothing Then Return True
            If shape Is Nothing OrElse shape.IsEmpty Then Return False
            Dim a As NetTopologySuite.Geometries.Geometry = NtsConvert.ToNts(shape)
            Dim b As NetTopologySuite.Geometries.Geometry = NtsConvert.ToNts(mGeometry)
            Select Case mRel
                Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects, esriSpatialRelEnum.esriSpatialRelIndexIntersects
                    Return a.EnvelopeInternal.Intersects(b.EnvelopeInternal)
                Case esriSpatialRelEnum.esriSpatialRelTouches : Return a.Touches(b)
                Case esriSpatialRelEnum.esriSpatialRelOverlaps : Return a.Overlaps(b)
                Case esriSpatialRelEnum.esriSpatialRelCrosses : Return a.Crosses(b)
                Case esriSpatialRelEnum.esriSpatialRelWithin : Return b.Covers(a)
                Case esriSpatialRelEnum.esriSpatialRelContains : Return a.Covers(b)
                Case Else : Return a.Intersects(b)
            End Select
        End Function
    End Class
    Public Class SpatialFilterClass : Inherits SpatialFilter
    End Class

    Public Interface IEnumIDs
        Function [Next]() As Integer
        Sub Reset()
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        ReadOnly Property IDs As IEnumIDs
        Sub Add(ByVal OID As Integer)
        Sub Refresh()
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
        ReadOnly Property Target As ITable
    End Interface

    ''' <summary>A set of object ids of one table.</summary>
    Public Class MemSelectionSet
        Implements ISelectionSet, IEnumIDs
        Private ReadOnly mTable As MemTable
        Friend ReadOnly OIDs As List(Of Integer)
        Private mPos As Integer
        Friend Sub New(ByVal t As MemTable, ByVal ids As IEnumerable(Of Integer))
            mTable = t
            OIDs = New List(Of Integer)(ids)
        End Sub
        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return OIDs.Count
            End Get
        End Property
        Public ReadOnly Property IDs As IEnumIDs Implements ISelectionSet.IDs
            Get
                mPos = 0
                Return Me
            End Get
        End Property
        Public Function [Next]() As Integer Implements IEnumIDs.Next
            If mPos >= OIDs.Count Then Return -1
            mPos += 1
            Return OIDs(mPos - 1)
        End Function
        Public Sub Reset() Implements IEnumIDs.Reset
            mPos = 0
        End Sub
        Public Sub Add(ByVal OID As Integer) Implements ISelectionSet.Add
            If Not OIDs.Contains(OID) Then OIDs.Add(OID)
        End Sub
        Public Sub Refresh() Implements ISelectionSet.Refresh
        End Sub
        ''' <summary>The selected rows that the filter also selects.</summary>
        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Cursor = New MemCursor(mTable, mTable.Selected(QueryFilter).Where(Function(dr) OIDs.Contains(CInt(dr(mTable.OIDFieldName)))).ToList(), False)
        End Sub
        Public ReadOnly Property Target As ITable Implements ISelectionSet.Target
            Get
                Return mTable
            End Get
        End Property
    End Class

    Public Interface IWorkspaceEdit
        Sub StartEditing(ByVal withUndoRedo As Boolean)
        Sub StopEditing(ByVal saveEdits As Boolean)
        Sub StartEditOperation()
        Sub StopEditOperation()
        Function IsBeingEdited() As Boolean
    End Interface

    Public Interface IVersion
        ReadOnly Property VersionName As String
        Sub RefreshVersion()
    End Interface

    Public Interface IFeatureDataset
        ReadOnly Property Name As String
        ReadOnly Property Subsets As IEnumDataset
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass
    End Interface

    Public Interface IDomain
        Property Name As String
        ReadOnly Property Type As esriDomainType
    End Interface
    Public Interface ICodedValueDomain
        Inherits IDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Value(ByVal Index As Integer) As Object
        ReadOnly Property Name(ByVal Index As Integer) As String
    End Interface
    Public Interface IRangeDomain
        Inherits IDomain
        Property MinValue As Object
        Property MaxValue As Object
    End Interface

    Public Interface IEnumSubtype
        Function [Next](ByRef SubtypeCode As Integer) As String
        Sub Reset()
    End Interface
    Public Interface ISubtypes
        Property SubtypeFieldName As String
        ReadOnly Property Subtypes As IEnumSubtype
        Sub AddSubtype(ByVal SubtypeCode As Integer, ByVal SubtypeName As String)
    End Interface

    Public Interface IRelationshipClass
        ReadOnly Property OriginClass As IObjectClass
        ReadOnly Property DestinationClass As IObjectClass
        ReadOnly Property Cardinality As esriRelCardinality
    End Interface

    Public Interface IRasterWorkspace2
        Function OpenRasterDataset(ByVal Name As String) As IRasterDataset
    End Interface

End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Enum esriUnits
        esriUnknownUnits = 0
        esriInches = 1
        esriPoints = 2
        esriFeet = 3
        esriYards = 4
        esriMiles = 5
        esriNauticalMiles = 6
        esriMillimeters = 7
        esriCentimeters = 8
        esriMeters = 9
        esriKilometers = 10
        esriDecimalDegrees = 11
        esriDecimeters = 12
    End Enum

    Public Interface IPropertySet
        ReadOnly Property Count As Integer
        Sub SetProperty(ByVal Name As String, ByVal Value As Object)
        Function GetProperty(ByVal Name As String) As Object
    End Interface
    Public Class PropertySet
        Implements IPropertySet
        Private ReadOnly mItems As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Count As Integer Implements IPropertySet.Count
            Get
                Return mItems.Count
            End Get
        End Property
        Public Sub SetProperty(ByVal Name As String, ByVal Value As Object) Implements IPropertySet.SetProperty
            mItems(Name) = Value
        End Sub
        Public Function GetProperty(ByVal Name As String) As Object Implements IPropertySet.GetProperty
            Return mItems(Name)
        End Function
    End Class
    Public Class PropertySetClass : Inherits PropertySet
    End Class
End Namespace

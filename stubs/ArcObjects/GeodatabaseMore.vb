' Part of the ArcObjects stand-in (README: stubs): selection sets, spatial filters, edit sessions,
' domains, subtypes, table sorts and the other geodatabase interfaces the parts call.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>
    ''' Imitates ArcObjects geodatabase types in memory: most enums and interfaces are only
    ''' declared, and a few classes have working bodies. SpatialFilter.Matches converts the feature
    ''' shape and the filter geometry to NetTopologySuite geometries and tests the chosen relation.
    ''' MemSelectionSet keeps a list of object ids for a MemTable and searches by keeping only that
    ''' table's filtered rows whose ids are in the list. TableSort reads a table's filtered rows
    ''' into a list, orders them and hands them out through a read-only RowListCursor.
    ''' DataStatistics reads its cursor once, on first use, and caches the non-null values until
    ''' Cursor or Field is set again.
    ''' </summary>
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
                ' IndexIntersects gets the same envelope test here, while ArcObjects tests the
                ' query geometry's envelope against the entries of the spatial index.
                Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects, esriSpatialRelEnum.esriSpatialRelIndexIntersects
                    Return a.EnvelopeInternal.Intersects(b.EnvelopeInternal)
                Case esriSpatialRelEnum.esriSpatialRelTouches : Return a.Touches(b)
                Case esriSpatialRelEnum.esriSpatialRelOverlaps : Return a.Overlaps(b)
                Case esriSpatialRelEnum.esriSpatialRelCrosses : Return a.Crosses(b)
                Case esriSpatialRelEnum.esriSpatialRelWithin : Return a.Covers(b)
                Case esriSpatialRelEnum.esriSpatialRelContains : Return b.Contains(a)
                ' Undefined and Relation fall through to a plain intersects test in this stub,
                ' while in ArcObjects Relation applies the filter's SpatialRelDescription string,
                ' which this stub's interface does not have.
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
        ''' <summary>A live view of a list of ids (a layer's selection): adding to it selects.</summary>
        Friend Sub New(ByVal t As MemTable, ByVal ids As List(Of Integer), ByVal bLive As Boolean)
            mTable = t
            OIDs = If(bLive, ids, New List(Of Integer)(ids))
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
            ' Recycling is ignored here, while in ArcObjects a recycling cursor hands back one
            ' reused row object.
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
        Inherits IDataset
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


    Public Interface IEnumDomain
        Function [Next]() As IDomain
        Sub Reset()
    End Interface
    Public Interface IWorkspaceDomains
        ReadOnly Property Domains As IEnumDomain
        Function DomainByName(ByVal Name As String) As IDomain
        Function AddDomain(ByVal Domain As IDomain) As Integer
        Sub DeleteDomain(ByVal Name As String)
    End Interface
    Friend Class DomainEnum
        Implements IEnumDomain
        Private ReadOnly mItems As List(Of IDomain)
        Private mPos As Integer
        Friend Sub New(ByVal items As IEnumerable(Of IDomain))
            mItems = New List(Of IDomain)(items)
        End Sub
        Public Function [Next]() As IDomain Implements IEnumDomain.Next
            If mPos >= mItems.Count Then Return Nothing
            mPos += 1
            Return mItems(mPos - 1)
        End Function
        Public Sub Reset() Implements IEnumDomain.Reset
            mPos = 0
        End Sub
    End Class

    Public Interface IVersionEdit3
        Function Reconcile3(ByVal TargetVersionName As String, ByVal abortIfConflicts As Boolean, ByVal childWins As Boolean) As Boolean
    End Interface

    Public Interface IFeatureEdit
        ''' <summary>Splits the feature at a point; the result holds this feature and the new one.</summary>
        Function Split(ByVal Geometry As IGeometry) As ISet
    End Interface

    Public Interface IFeatureIndex
        Property FeatureClass As IFeatureClass
        Sub Index(ByVal TrackCancel As ITrackCancel, ByVal pEnvelope As IEnvelope)
    End Interface
    Public Interface IFeatureIndex2
        Inherits IFeatureIndex
        WriteOnly Property OutputSpatialReference(ByVal fieldName As String) As ISpatialReference
    End Interface
    Public Interface IIndexQuery
        Sub NearestFeature(ByVal location As IPoint, ByRef featureID As Integer, ByRef distance As Double)
    End Interface
    Public Interface IIndexQuery2
        Inherits IIndexQuery
    End Interface

    ''' <summary>A "spatial index" of a feature class: NearestFeature looks at every feature.</summary>
    Public Class FeatureIndex
        Implements IFeatureIndex2, IIndexQuery2
        Private mFeatureClass As IFeatureClass
        Public Property FeatureClass As IFeatureClass Implements IFeatureIndex.FeatureClass
            Get
                Return mFeatureClass
            End Get
            Set(ByVal value As IFeatureClass)
                mFeatureClass = value
            End Set
        End Property
        ''' <summary>
        ''' Builds nothing in this stub, and TrackCancel and the envelope are ignored, while
        ''' ArcObjects builds the spatial index here.
        ''' </summary>
        Public Sub Index(ByVal TrackCancel As ITrackCancel, ByVal pEnvelope As IEnvelope) Implements IFeatureIndex.Index
        End Sub
        ''' <summary>
        ''' The value is discarded in this stub, while ArcObjects keeps it as the spatial reference
        ''' the index works in.
        ''' </summary>
        Public WriteOnly Property OutputSpatialReference(ByVal fieldName As String) As ISpatialReference Implements IFeatureIndex2.OutputSpatialReference
            Set(ByVal value As ISpatialReference)
            End Set
        End Property
        ''' <summary>The object id of the feature nearest the point and its distance; -1 when the class is empty.</summary>
        Public Sub NearestFeature(ByVal location As IPoint, ByRef featureID As Integer, ByRef distance As Double) Implements IIndexQuery.NearestFeature
            featureID = -1 : distance = Double.MaxValue
            Dim c As IFeatureCursor = mFeatureClass.Search(Nothing, False)
            Dim f As IFeature = c.NextFeature
            While f IsNot Nothing
                If f.Shape IsNot Nothing AndAlso Not f.Shape.IsEmpty Then
                    Dim d As Double = CType(location, IProximityOperator).ReturnDistance(f.Shape)
                    If d < distance Then featureID = f.OID : distance = d
                End If
                f = c.NextFeature
            End While
        End Sub
    End Class
    Public Class FeatureIndexClass : Inherits FeatureIndex
    End Class

    Public Interface IName
    End Interface
    Public Interface IWorkspaceName
        Inherits IName
        Property PathName As String
        Property WorkspaceFactoryProgID As String
    End Interface
    Public Interface IDatasetName
        Inherits IName
        Property Name As String
        Property WorkspaceName As IWorkspaceName
    End Interface
    Public Interface IFeatureClassName
        Property FeatureType As esriFeatureType
        Property ShapeFieldName As String
        Property ShapeType As esriGeometryType
    End Interface

    ''' <summary>Where a workspace is: its path and the ProgID of its factory.</summary>
    Public Class WorkspaceName
        Implements IWorkspaceName
        Public Property PathName As String = "" Implements IWorkspaceName.PathName
        Public Property WorkspaceFactoryProgID As String = "" Implements IWorkspaceName.WorkspaceFactoryProgID
    End Class
    Public Class WorkspaceNameClass : Inherits WorkspaceName
    End Class

    ''' <summary>The name of a feature class still to be made: its workspace, name and shape.</summary>
    Public Class FeatureClassName
        Implements IDatasetName, IFeatureClassName
        Public Property Name As String = "" Implements IDatasetName.Name
        Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName
        Public Property FeatureType As esriFeatureType = esriFeatureType.esriFTSimple Implements IFeatureClassName.FeatureType
        Public Property ShapeFieldName As String = "SHAPE" Implements IFeatureClassName.ShapeFieldName
        Public Property ShapeType As esriGeometryType = esriGeometryType.esriGeometryPolygon Implements IFeatureClassName.ShapeType
    End Class
    Public Class FeatureClassNameClass : Inherits FeatureClassName
    End Class

    Public Interface IScratchWorkspaceFactory
        ReadOnly Property DefaultScratchWorkspace As IWorkspace
        Function CreateNewScratchWorkspace() As IWorkspace
    End Interface

    Public Interface IDataStatistics
        Property Cursor As ICursor
        Property Field As String
        Property SimpleStats As Boolean
        ReadOnly Property Statistics As IStatisticsResults
        ReadOnly Property UniqueValues As IEnumerator
        ReadOnly Property UniqueValueCount As Integer
    End Interface

    ''' <summary>Statistics of one field over the rows of a cursor (read once, when first asked).</summary>
    Public Class DataStatistics
        Implements IDataStatistics
        Private mCursor As ICursor
        Private mField As String = ""
        Private mValues As List(Of Object)
        Public Property Cursor As ICursor Implements IDataStatistics.Cursor
            Get
                Return mCursor
            End Get
            Set(ByVal value As ICursor)
                mCursor = value : mValues = Nothing
            End Set
        End Property
        Public Property Field As String Implements IDataStatistics.Field
            Get
                Return mField
            End Get
            Set(ByVal value As String)
                mField = value : mValues = Nothing
            End Set
        End Property
        Public Property SimpleStats As Boolean = True Implements IDataStatistics.SimpleStats
        Private Function Values() As List(Of Object)
            If mValues IsNot Nothing Then Return mValues
            mValues = New List(Of Object)
            Dim i As Integer = mCursor.FindField(mField)
            If i < 0 Then Throw New COMException("The field was not found: " & mField)
            Dim r As IRow = mCursor.NextRow
            While r IsNot Nothing
                If Not IsDBNull(r.Value(i)) AndAlso r.Value(i) IsNot Nothing Then mValues.Add(r.Value(i))
                r = mCursor.NextRow
            End While
            Return mValues
        End Function
        Public ReadOnly Property Statistics As IStatisticsResults Implements IDataStatistics.Statistics
            Get
                Return New StatisticsResults(Values().Select(Function(v) Convert.ToDouble(v)).ToList())
            End Get
        End Property
        Public ReadOnly Property UniqueValues As IEnumerator Implements IDataStatistics.UniqueValues
            Get
                Return Values().Distinct().ToList().GetEnumerator()
            End Get
        End Property
        Public ReadOnly Property UniqueValueCount As Integer Implements IDataStatistics.UniqueValueCount
            Get
                Return Values().Distinct().Count()
            End Get
        End Property
    End Class
    Public Class DataStatisticsClass : Inherits DataStatistics
    End Class

    Public Interface IMemoryRelationshipClassFactory
        Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginPrimaryKey As String, ByVal DestinationClass As IObjectClass, ByVal DestinationForeignKey As String, ByVal ForwardPathLabel As String, ByVal BackwardPathLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass
    End Interface
    ''' <summary>Opens a relationship class held in memory (MemRelationshipClass).</summary>
    Public Class MemoryRelationshipClassFactory
        Implements IMemoryRelationshipClassFactory
        Public Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginPrimaryKey As String, ByVal DestinationClass As IObjectClass, ByVal DestinationForeignKey As String, ByVal ForwardPathLabel As String, ByVal BackwardPathLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass Implements IMemoryRelationshipClassFactory.Open
            ' Name and the two path labels are not passed on in this stub, while the ArcObjects
            ' factory gives them to the relationship class it opens.
            Return New MemRelationshipClass(OriginClass, OriginPrimaryKey, DestinationClass, DestinationForeignKey, Cardinality)
        End Function
    End Class
    Public Class MemoryRelationshipClassFactoryClass : Inherits MemoryRelationshipClassFactory
    End Class

    ''' <summary>A feature dataset: a named group of the workspace's feature classes with one spatial reference.</summary>
    Public Class MemFeatureDataset
        Implements IFeatureDataset, IGeoDataset
        Private ReadOnly mWorkspace As MemWorkspace
        Private ReadOnly mName As String
        Private ReadOnly mSR As ISpatialReference
        Friend Sub New(ByVal ws As MemWorkspace, ByVal sName As String, ByVal sr As ISpatialReference)
            mWorkspace = ws : mName = sName : mSR = sr
        End Sub
        Private ReadOnly Property Classes As List(Of MemTable)
            Get
                Return mWorkspace.Datasets.Where(Function(t) t.FeatureDatasetOf Is Me).ToList()
            End Get
        End Property
        Public ReadOnly Property Name As String Implements IDataset.Name, IDataset.BrowseName
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTFeatureDataset
            End Get
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "Feature Dataset"
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return mWorkspace
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function
        ''' <summary>Deletes the feature dataset with its feature classes.</summary>
        Public Sub Delete() Implements IDataset.Delete
            For Each t As MemTable In Classes
                mWorkspace.Datasets.Remove(t)
                mWorkspace.DatasetDeleted(t)
            Next
            mWorkspace.FeatureDatasets.Remove(Me)
        End Sub
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New DatasetEnum(Classes.Cast(Of IDataset)())
            End Get
        End Property
        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureDataset.CreateFeatureClass
            Dim fc As MemFeatureClass = CType(mWorkspace.CreateFeatureClass(Name, Fields, CLSID, EXTCLSID, FeatureType, ShapeFieldName, ConfigKeyword), MemFeatureClass)
            fc.mFeatureDataset = Me
            mWorkspace.DatasetChanged(fc)
            Return fc
        End Function
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New Envelope With {.SpatialReference = mSR}
                For Each t As MemTable In Classes
                    env.Union(CType(t, IGeoDataset).Extent)
                Next
                Return env
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return mSR
            End Get
        End Property
    End Class

    Public Interface ITableSort
        Property Fields As String
        Property Ascending(ByVal Field As String) As Boolean
        Property QueryFilter As IQueryFilter
        Property Table As ITable
        Sub Sort(ByVal TrackCancel As ITrackCancel)
        ReadOnly Property Rows As ICursor
    End Interface

    ''' <summary>
    ''' Sorts the rows of a table that the query filter selects by the fields named in Fields
    ''' (separated by commas), each ascending unless set otherwise. A null sorts below any value, text
    ''' compares without case, and rows that tie keep their order in the table. Rows reads the sorted
    ''' rows.
    ''' </summary>
    Public Class TableSort
        Implements ITableSort
        Private mFields As String = ""
        Private ReadOnly mDescending As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private mSorted As List(Of IRow)
        Private mSortedFields As IFields
        Public Property Fields As String Implements ITableSort.Fields
            Get
                Return mFields
            End Get
            Set(ByVal value As String)
                mFields = If(value, "")
            End Set
        End Property
        Public Property Ascending(ByVal Field As String) As Boolean Implements ITableSort.Ascending
            Get
                Return Not mDescending.Contains(Field.Trim)
            End Get
            Set(ByVal value As Boolean)
                If value Then mDescending.Remove(Field.Trim) Else mDescending.Add(Field.Trim)
            End Set
        End Property
        Public Property QueryFilter As IQueryFilter Implements ITableSort.QueryFilter
        Public Property Table As ITable Implements ITableSort.Table

        ''' <summary>
        ''' TrackCancel is ignored here, so the sort can't be cancelled as it can in ArcObjects.
        ''' </summary>
        Public Sub Sort(ByVal TrackCancel As ITrackCancel) Implements ITableSort.Sort
            If Table Is Nothing Then Throw New COMException("The table to sort is not set.")
            Dim c As ICursor = Table.Search(QueryFilter, False)
            Dim names As String() = mFields.Split(","c).Select(Function(f) f.Trim).Where(Function(f) f <> "").ToArray()
            Dim idx As Integer() = names.Select(Function(f) c.FindField(f)).ToArray()
            For i As Integer = 0 To names.Length - 1
                If idx(i) < 0 Then Throw New COMException("The field was not found: " & names(i))
            Next
            Dim rows As New List(Of IRow)
            Dim r As IRow = c.NextRow
            While r IsNot Nothing
                rows.Add(r)
                r = c.NextRow
            End While
            Dim byFields As Comparison(Of IRow) =
                Function(a, b)
                    For i As Integer = 0 To idx.Length - 1
                        Dim d As Integer = CompareValues(a.Value(idx(i)), b.Value(idx(i)))
                        If d <> 0 Then Return If(Ascending(names(i)), d, -d)
                    Next
                    Return 0
                End Function
            mSorted = rows.OrderBy(Function(x) x, Comparer(Of IRow).Create(byFields)).ToList()
            mSortedFields = c.Fields
        End Sub
        Private Shared Function CompareValues(ByVal x As Object, ByVal y As Object) As Integer
            Dim xNull As Boolean = x Is Nothing OrElse IsDBNull(x), yNull As Boolean = y Is Nothing OrElse IsDBNull(y)
            If xNull OrElse yNull Then Return If(xNull, If(yNull, 0, -1), 1)
            If TypeOf x Is String Then Return String.Compare(CStr(x), CStr(y), StringComparison.CurrentCultureIgnoreCase)
            Return Comparer.Default.Compare(x, y)
        End Function

        ''' <summary>A cursor over the sorted rows; Sort must have run.</summary>
        Public ReadOnly Property Rows As ICursor Implements ITableSort.Rows
            Get
                If mSorted Is Nothing Then Throw New COMException("The rows have not been sorted: call Sort first.")
                Return New RowListCursor(mSortedFields, mSorted)
            End Get
        End Property
    End Class

    ''' <summary>A search cursor over a fixed list of rows: it reads them, in order, and changes nothing.</summary>
    Friend Class RowListCursor
        Implements ICursor
        Private ReadOnly mFields As IFields
        Private ReadOnly mRows As List(Of IRow)
        Private mPos As Integer
        Friend Sub New(ByVal pFields As IFields, ByVal rows As List(Of IRow))
            mFields = pFields : mRows = rows
        End Sub
        Public ReadOnly Property Fields As IFields Implements ICursor.Fields
            Get
                Return mFields
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements ICursor.FindField
            Return mFields.FindField(Name)
        End Function
        Public Function NextRow() As IRow Implements ICursor.NextRow
            If mPos >= mRows.Count Then Return Nothing
            mPos += 1
            Return mRows(mPos - 1)
        End Function
        Public Function InsertRow(ByVal buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            Throw New COMException("This cursor can't insert rows.")
        End Function
        Public Sub UpdateRow(ByVal Row As IRow) Implements ICursor.UpdateRow
            Throw New COMException("This cursor can't update rows.")
        End Sub
        Public Sub DeleteRow() Implements ICursor.DeleteRow
            Throw New COMException("This cursor can't delete rows.")
        End Sub
        Public Sub Flush() Implements ICursor.Flush
        End Sub
    End Class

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

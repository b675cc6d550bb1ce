' Part of the ArcObjects stand-in (README: stubs): the in-memory workspace, table, feature class,
' row and cursor behind the ESRI.ArcGIS.Geodatabase interfaces.
Imports System.Data
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>A workspace held in memory under its path; one per path, whatever factory opens it.</summary>
    Partial Public Class MemWorkspace
        Implements IWorkspace, IFeatureWorkspace, IDataset, IWorkspaceDomains, IVersionEdit3
        Private Shared ReadOnly Registry As New Dictionary(Of String, MemWorkspace)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Datasets As New List(Of MemTable)
        Friend ReadOnly FeatureDatasets As New List(Of MemFeatureDataset)
        Friend ReadOnly Domains As New List(Of IDomain)
        Private ReadOnly mPath As String
        Private ReadOnly mType As esriWorkspaceType
        Private ReadOnly mFactory As IWorkspaceFactory

        Private Sub New(ByVal sPath As String, ByVal wsType As esriWorkspaceType, ByVal factory As IWorkspaceFactory)
            mPath = sPath : mType = wsType : mFactory = factory
        End Sub

        Friend Shared Function Key(ByVal sPath As String) As String
            Return sPath.Replace("\"c, "/"c).TrimEnd("/"c)
        End Function

        ''' <summary>The workspace at this path, made empty on first use.</summary>
        Friend Shared Function Open(ByVal sPath As String, ByVal wsType As esriWorkspaceType, ByVal factory As IWorkspaceFactory) As MemWorkspace
            SyncLock Registry
                Dim ws As MemWorkspace = Nothing
                If Not Registry.TryGetValue(Key(sPath), ws) Then
                    ws = New MemWorkspace(sPath, wsType, factory)
                    Registry(Key(sPath)) = ws
                End If
                Return ws
            End SyncLock
        End Function

        ''' <summary>The workspace already opened at this path, or Nothing.</summary>
        Friend Shared Function Find(ByVal sPath As String) As MemWorkspace
            SyncLock Registry
                Dim ws As MemWorkspace = Nothing
                Registry.TryGetValue(Key(sPath), ws)
                Return ws
            End SyncLock
        End Function

        Friend Function FindDataset(ByVal sName As String) As MemTable
            Dim sBase As String = sName.Substring(sName.LastIndexOf("."c) + 1)
            Return Datasets.Find(Function(t) String.Equals(t.Name, sName, StringComparison.OrdinalIgnoreCase) _
                                     OrElse String.Equals(t.Name, sBase, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return mPath
            End Get
        End Property
        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return mType
            End Get
        End Property
        Private ReadOnly Property DatasetType As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTContainer
            End Get
        End Property
        ''' <summary>The datasets at the workspace's root: feature classes inside a feature dataset
        ''' are reached through the feature dataset's Subsets.</summary>
        Public ReadOnly Property DatasetsOfType(ByVal DatasetType As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
            Get
                Dim all As New List(Of IDataset)
                all.AddRange(Datasets.Where(Function(t) t.FeatureDatasetOf Is Nothing))
                all.AddRange(FeatureDatasets)
                all.AddRange(Rasters)
                all.AddRange(Networks)
                Return New DatasetEnum(all.Where(Function(d) DatasetType = esriDatasetType.esriDTAny OrElse d.Type = DatasetType))
            End Get
        End Property
        Private ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return DatasetsOfType(esriDatasetType.esriDTAny)
            End Get
        End Property

        ''' <summary>The table, feature class, feature dataset or raster of that name, or Nothing.</summary>
        Friend Function FindAny(ByVal sName As String) As IDataset
            Dim t As IDataset = FindDataset(sName)
            If t Is Nothing Then t = FeatureDatasets.Find(Function(d) SameName(d.Name, sName))
            If t Is Nothing Then t = Rasters.Find(Function(r) SameName(r.Name, sName))
            Return t
        End Function
        ''' <summary>Names compare without case; a qualified name (OWNER.NAME) matches its last part.</summary>
        Friend Shared Function SameName(ByVal a As String, ByVal b As String) As Boolean
            If String.Equals(a, b, StringComparison.OrdinalIgnoreCase) Then Return True
            Return String.Equals(a, b.Substring(b.LastIndexOf("."c) + 1), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Dim d As MemFeatureDataset = FeatureDatasets.Find(Function(x) SameName(x.Name, Name))
            If d Is Nothing Then Throw New COMException("The feature dataset was not found: " & Name, &H80040351)
            Return d
        End Function
        Public Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            If FindAny(Name) IsNot Nothing Then Throw New COMException("The dataset already exists: " & Name, &H80040352)
            Dim d As New MemFeatureDataset(Me, Name, SpatialReference)
            FeatureDatasets.Add(d)
            Return d
        End Function

        Public ReadOnly Property DomainList As IEnumDomain Implements IWorkspaceDomains.Domains
            Get
                Return New DomainEnum(Domains)
            End Get
        End Property
        Public Function DomainByName(ByVal Name As String) As IDomain Implements IWorkspaceDomains.DomainByName
            Return Domains.Find(Function(d) String.Equals(d.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function AddDomain(ByVal Domain As IDomain) As Integer Implements IWorkspaceDomains.AddDomain
            If DomainByName(Domain.Name) IsNot Nothing Then Throw New COMException("The domain already exists: " & Domain.Name, &H80040351)
            Domains.Add(Domain)
            WriteDatabaseMeta()
            Return Domains.Count
        End Function
        Public Sub DeleteDomain(ByVal Name As String) Implements IWorkspaceDomains.DeleteDomain
            Domains.RemoveAll(Function(d) String.Equals(d.Name, Name, StringComparison.OrdinalIgnoreCase))
            WriteDatabaseMeta()
        End Sub

        ''' <summary>An in-memory workspace has one version: reconciling finds no conflicts.</summary>
        Public Function Reconcile3(ByVal TargetVersionName As String, ByVal abortIfConflicts As Boolean, ByVal childWins As Boolean) As Boolean Implements IVersionEdit3.Reconcile3
            Return True
        End Function
        Public ReadOnly Property WorkspaceFactory As IWorkspaceFactory Implements IWorkspace.WorkspaceFactory
            Get
                Return mFactory
            End Get
        End Property
        ''' <summary>
        ''' Exists returns True for every workspace here, whatever its path holds, while ArcObjects'
        ''' IWorkspace.Exists reports whether the workspace is really there.
        ''' </summary>
        Public Function Exists() As Boolean Implements IWorkspace.Exists
            Return True
        End Function

        Public Function OpenTable(ByVal Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim t As MemTable = FindDataset(Name)
            If t Is Nothing Then Throw New COMException("The table was not found: " & Name, &H80040351)
            Return t
        End Function
        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim fc As MemFeatureClass = TryCast(FindDataset(Name), MemFeatureClass)
            If fc Is Nothing Then Throw New COMException("The feature class was not found: " & Name, &H80040351)
            Return fc
        End Function
        Public Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            If FindAny(Name) IsNot Nothing Then Throw New COMException("The dataset already exists: " & Name, &H80040352)
            Return AddDataset(New MemTable(Me, Name, Fields))
        End Function
        ''' <summary>
        ''' CLSID, EXTCLSID and ConfigKeyword are ignored here and in CreateTable, unlike
        ''' ArcObjects, which uses them to pick the row class, the extension and the storage
        ''' settings.
        ''' </summary>
        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Return AddDataset(New MemFeatureClass(Me, Name, Fields, ShapeFieldName, FeatureType))
        End Function

        Private Function AddDataset(ByVal t As MemTable) As MemTable
            If FindAny(t.Name) IsNot Nothing Then Throw New COMException("The dataset already exists: " & t.Name, &H80040352)
            Datasets.Add(t)
            t.Changed()
            Return t
        End Function

        Private ReadOnly Property DatasetName As String Implements IDataset.Name, IDataset.BrowseName
            Get
                Return IO.Path.GetFileName(mPath.Replace("\"c, "/"c).TrimEnd("/"c))
            End Get
        End Property
        Private ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "Workspace"
            End Get
        End Property
        Private ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Me
            End Get
        End Property
        Private Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function
        Private Sub Delete() Implements IDataset.Delete
            Throw New COMException("A workspace can't be deleted here.")
        End Sub
    End Class

    ''' <summary>A table: its fields, and its rows in a DataTable keyed by object id.</summary>
    Public Class MemTable
        Implements ITable, IObjectClass, IDataset
        Friend ReadOnly Data As New DataTable
        Friend ReadOnly mFields As New Fields
        Friend ReadOnly mWorkspace As MemWorkspace
        Friend mName As String
        Friend mNextOID As Integer = 1
        Private Shared mNextClassID As Integer = 1
        Private ReadOnly mClassID As Integer

        Friend Sub New(ByVal ws As MemWorkspace, ByVal sName As String, ByVal pFields As IFields)
            mWorkspace = ws
            mName = sName
            mClassID = System.Threading.Interlocked.Increment(mNextClassID)
            Data.CaseSensitive = False
            For i As Integer = 0 To pFields.FieldCount - 1
                AddField(pFields.Field(i))
            Next
            If OIDFieldName = "" Then
                Dim f As New Field
                f.Name_2 = ws.OIDNameFor(Me) : f.Type_2 = esriFieldType.esriFieldTypeOID
                mFields.Items.Insert(0, f)
                Dim c As DataColumn = Data.Columns.Add(f.Name, GetType(Integer))
                c.SetOrdinal(0)
            End If
            Data.PrimaryKey = {Data.Columns(OIDFieldName)}
            If ws.Folder IsNot Nothing Then mNextOID = 0 ' shapefile and dBASE row ids count from 0
        End Sub

        Friend Overridable ReadOnly Property DatasetType As esriDatasetType
            Get
                Return esriDatasetType.esriDTTable
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IDataset.Name, IDataset.BrowseName
            Get
                Return mName
            End Get
        End Property
        Private ReadOnly Property TypeOfDataset As esriDatasetType Implements IDataset.Type
            Get
                Return DatasetType
            End Get
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return If(DatasetType = esriDatasetType.esriDTTable, "Table", "Feature Class")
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
        Public Sub Delete() Implements IDataset.Delete
            mWorkspace.Datasets.Remove(Me)
            mWorkspace.DatasetDeleted(Me)
        End Sub
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New DatasetEnum(New IDataset() {})
            End Get
        End Property
        ''' <summary>The feature dataset holding this class; Nothing for a table or a class at the root.</summary>
        Friend Overridable ReadOnly Property FeatureDatasetOf As MemFeatureDataset
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property CLSID As UID Implements IClass.CLSID
            Get
                Return New UID With {.Value = If(DatasetType = esriDatasetType.esriDTTable, "esriGeodatabase.Row", "esriGeodatabase.Feature")}
            End Get
        End Property
        Public ReadOnly Property EXTCLSID As UID Implements IClass.EXTCLSID
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>The object ids the filter selects (none with esriSelectionOptionEmpty, the first
        ''' with esriSelectionOptionOnlyOne), as a selection set of this table.</summary>
        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            Dim ids As IEnumerable(Of Integer) = New Integer() {}
            If selOption <> esriSelectionOption.esriSelectionOptionEmpty Then
                ids = Selected(QueryFilter).Select(Function(dr) CInt(dr(OIDFieldName)))
                If selOption = esriSelectionOption.esriSelectionOptionOnlyOne Then ids = ids.Take(1)
            End If
            Return New MemSelectionSet(Me, ids)
        End Function

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return mFields
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return mFields.FindField(Name)
        End Function
        Public Sub AddField(ByVal Field As IField) Implements IClass.AddField
            Field = mWorkspace.FieldFor(Me, Field)
            If mFields.FindField(Field.Name) >= 0 Then Throw New COMException("The field already exists: " & Field.Name, &H80040355)
            mFields.Items.Add(Field)
            Dim t As System.Type = GetType(Object)
            If TypeOf Field Is Field Then t = CType(Field, Field).DataType()
            Data.Columns.Add(Field.Name, t)
            Changed()
        End Sub
        Public Sub DeleteField(ByVal Field As IField) Implements IClass.DeleteField
            Dim i As Integer = mFields.FindField(Field.Name)
            If i < 0 Then Return
            Data.Columns.RemoveAt(i)
            mFields.Items.RemoveAt(i)
            Changed()
        End Sub
        Public ReadOnly Property HasOID As Boolean Implements IClass.HasOID
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Dim f As IField = mFields.Items.Find(Function(x) x.Type = esriFieldType.esriFieldTypeOID)
                Return If(f Is Nothing, "", f.Name)
            End Get
        End Property
        Public ReadOnly Property AliasName As String Implements IObjectClass.AliasName
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property ObjectClassID As Integer Implements IObjectClass.ObjectClassID
            Get
                Return mClassID
            End Get
        End Property

        Friend Overridable Function NewRow() As MemRow
            Return New MemRow(Me)
        End Function
        Friend Function RowFromData(ByVal dr As DataRow) As MemRow
            Dim r As MemRow = NewRow()
            r.Load(dr)
            Return r
        End Function

        ''' <summary>Writes a row's values to the table; a new row gets the next object id.</summary>
        Friend Sub StoreRow(ByVal r As MemRow)
            Dim dr As DataRow = If(r.mOID < 0, Nothing, Data.Rows.Find(r.mOID))
            If dr Is Nothing Then
                dr = Data.NewRow()
                If r.mOID < 0 Then
                    r.mOID = mNextOID
                    mNextOID += 1
                End If
                r.Values(mFields.FindField(OIDFieldName)) = r.mOID
                CopyValues(r, dr)
                Data.Rows.Add(dr)
            Else
                CopyValues(r, dr)
            End If
            Changed()
        End Sub
        Private Sub CopyValues(ByVal r As MemRow, ByVal dr As DataRow)
            For i As Integer = 0 To r.Values.Length - 1
                Dim v As Object = r.Values(i)
                If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "" AndAlso Data.Columns(i).DataType IsNot GetType(String)) Then
                    dr(i) = DBNull.Value
                ElseIf Data.Columns(i).DataType Is GetType(Object) Then
                    dr(i) = v
                Else
                    dr(i) = Convert.ChangeType(v, Data.Columns(i).DataType, Globalization.CultureInfo.CurrentCulture)
                End If
            Next
        End Sub
        Friend Sub DeleteRow(ByVal oid As Integer)
            Dim dr As DataRow = Data.Rows.Find(oid)
            If dr IsNot Nothing Then Data.Rows.Remove(dr)
            Changed()
        End Sub
        ''' <summary>Tells the workspace that the table changed: a folder on disk writes it to its files.</summary>
        Friend Sub Changed()
            mWorkspace.DatasetChanged(Me)
        End Sub

        ''' <summary>The rows that the filter's where clause selects, in object id order.</summary>
        Friend Overridable Function Selected(ByVal filter As IQueryFilter) As List(Of DataRow)
            Dim sWhere As String = If(filter Is Nothing, "", WhereClauseToExpression(filter.WhereClause))
            Dim rows As DataRow()
            Try
                ' The where clause is evaluated as a DataTable expression instead of being sent to
                ' a database, so only syntax that Data.Select understands works, and any other SQL
                ' raises the invalid-statement COMException. The rows always come back sorted by
                ' object id.
                rows = Data.Select(sWhere, OIDFieldName)
            Catch ex As Exception
                Throw New COMException("An invalid SQL statement was used: " & filter.WhereClause & " (" & ex.Message & ")", &H80041358)
            End Try
            Dim sf As SpatialFilter = TryCast(filter, SpatialFilter)
            If sf IsNot Nothing AndAlso TypeOf Me Is MemFeatureClass Then
                Dim iShape As Integer = CType(Me, MemFeatureClass).ShapeIndex
                Return rows.Where(Function(dr) sf.Matches(TryCast(dr(iShape), IGeometry))).ToList()
            End If
            Return New List(Of DataRow)(rows)
        End Function

        ''' <summary>Geodatabase SQL to a DataColumn expression: quoted names become bracketed ones.</summary>
        Friend Shared Function WhereClauseToExpression(ByVal sWhere As String) As String
            If sWhere Is Nothing Then Return ""
            Return System.Text.RegularExpressions.Regex.Replace(sWhere, """([^""]+)""", "[$1]").Trim
        End Function

        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Dim r As MemRow = NewRow()
            StoreRow(r)
            Return r
        End Function
        Public Function GetRow(ByVal OID As Integer) As IRow Implements ITable.GetRow
            Dim dr As DataRow = Data.Rows.Find(OID)
            If dr Is Nothing Then Throw New COMException("A requested row object could not be located: " & OID, &H80040952)
            Return RowFromData(dr)
        End Function
        Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Return NewRow()
        End Function
        ''' <summary>
        ''' Recycling is ignored: NextRow builds a new MemRow for each row, whereas a recycling
        ''' ArcObjects cursor hands back the same row object on every call.
        ''' </summary>
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return New MemCursor(Me, Selected(QueryFilter), False)
        End Function
        Public Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Update
            Return New MemCursor(Me, Selected(QueryFilter), True)
        End Function
        ''' <summary>
        ''' useBuffering is ignored, because InsertRow writes each row to the table at once through
        ''' StoreRow.
        ''' </summary>
        Public Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            Return New MemCursor(Me, New List(Of DataRow), True)
        End Function
        Public Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Selected(QueryFilter).Count
        End Function
        Public Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            For Each dr As DataRow In Selected(QueryFilter)
                Data.Rows.Remove(dr)
            Next
            Changed()
        End Sub
    End Class

    ''' <summary>A feature class: a table with a shape field.</summary>
    Public Class MemFeatureClass
        Inherits MemTable
        Implements IFeatureClass, IGeoDataset
        Private ReadOnly mShapeField As String
        Private ReadOnly mFeatureType As esriFeatureType
        Private ReadOnly mShapeType As esriGeometryType

        Friend Sub New(ByVal ws As MemWorkspace, ByVal sName As String, ByVal pFields As IFields, ByVal sShapeField As String, ByVal ft As esriFeatureType)
            MyBase.New(ws, sName, pFields)
            mShapeField = If(String.IsNullOrEmpty(sShapeField), "SHAPE", sShapeField)
            mFeatureType = ft
            Dim i As Integer = mFields.FindField(mShapeField)
            If i >= 0 AndAlso mFields.Field(i).GeometryDef IsNot Nothing Then mShapeType = mFields.Field(i).GeometryDef.GeometryType
            ' A geodatabase (a workspace not on disk as shapefiles) keeps each line's or polygon's length,
            ' and each polygon's area.
            If ws.Folder Is Nothing AndAlso (mShapeType = esriGeometryType.esriGeometryPolyline OrElse mShapeType = esriGeometryType.esriGeometryPolygon) AndAlso mFields.FindField("SHAPE_Length") < 0 Then
                Dim f As New Field
                f.Name_2 = "SHAPE_Length" : f.Type_2 = esriFieldType.esriFieldTypeDouble
                AddField(f)
            End If
            If ws.Folder Is Nothing AndAlso mShapeType = esriGeometryType.esriGeometryPolygon AndAlso mFields.FindField("SHAPE_Area") < 0 Then
                Dim f As New Field
                f.Name_2 = "SHAPE_Area" : f.Type_2 = esriFieldType.esriFieldTypeDouble
                AddField(f)
            End If
        End Sub
        Friend ReadOnly Property AreaIndex As Integer
            Get
                Return If(mWorkspace.Folder Is Nothing, mFields.FindField("SHAPE_Area"), -1)
            End Get
        End Property
        Friend ReadOnly Property LengthIndex As Integer
            Get
                Return If(mWorkspace.Folder Is Nothing, mFields.FindField("SHAPE_Length"), -1)
            End Get
        End Property

        Friend Overrides ReadOnly Property DatasetType As esriDatasetType
            Get
                Return esriDatasetType.esriDTFeatureClass
            End Get
        End Property
        Friend Overrides Function NewRow() As MemRow
            Return New MemFeature(Me)
        End Function
        Friend ReadOnly Property ShapeIndex As Integer
            Get
                Return mFields.FindField(mShapeField)
            End Get
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return mShapeType
            End Get
        End Property
        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return mShapeField
            End Get
        End Property
        Public ReadOnly Property FeatureType As esriFeatureType Implements IFeatureClass.FeatureType
            Get
                Return mFeatureType
            End Get
        End Property
        Public ReadOnly Property FeatureClassID As Integer Implements IFeatureClass.FeatureClassID
            Get
                Return ObjectClassID
            End Get
        End Property
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Return WithEmptyShape(CType(CreateRow(), IFeature))
        End Function
        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Return CType(GetRow(ID), IFeature)
        End Function
        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Return CType(NewRow(), IFeatureBuffer)
        End Function
        Public Function SearchFeatures(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New MemCursor(Me, Selected(filter), False)
        End Function
        Public Function UpdateFeatures(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return New MemCursor(Me, Selected(filter), True)
        End Function
        Public Function InsertFeatures(ByVal useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Return New MemCursor(Me, New List(Of DataRow), True)
        End Function
        Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return Selected(QueryFilter).Count
        End Function
        Friend mFeatureDataset As MemFeatureDataset
        Friend Overrides ReadOnly Property FeatureDatasetOf As MemFeatureDataset
            Get
                Return mFeatureDataset
            End Get
        End Property
        Public ReadOnly Property FeatureDataset As IFeatureDataset Implements IFeatureClass.FeatureDataset
            Get
                Return mFeatureDataset
            End Get
        End Property
        Public Function SelectFeatures(ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            Return [Select](QueryFilter, selType, selOption, selectionContainer)
        End Function
        ''' <summary>The field the host keeps the shapes' lengths in: SHAPE_Length in a geodatabase, none (Nothing) in a shapefile.</summary>
        Public ReadOnly Property LengthField As IField Implements IFeatureClass.LengthField
            Get
                Return If(LengthIndex < 0, Nothing, mFields.Field(LengthIndex))
            End Get
        End Property
        ''' <summary>The field the host keeps the polygons' areas in: SHAPE_Area in a geodatabase, none (Nothing) in a shapefile.</summary>
        Public ReadOnly Property AreaField As IField Implements IFeatureClass.AreaField
            Get
                Return If(AreaIndex < 0, Nothing, mFields.Field(AreaIndex))
            End Get
        End Property
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New Envelope
                For Each dr As DataRow In Data.Rows
                    Dim g As IGeometry = TryCast(dr(ShapeIndex), IGeometry)
                    If g IsNot Nothing AndAlso Not g.IsEmpty Then env.Union(g.Envelope)
                Next
                env.SpatialReference = SpatialReference
                Return env
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Dim i As Integer = ShapeIndex
                If i >= 0 AndAlso mFields.Field(i).GeometryDef IsNot Nothing Then Return mFields.Field(i).GeometryDef.SpatialReference
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>A row: a copy of its values, written back to the table by Store.</summary>
    Public Class MemRow
        Implements IObject
        Friend ReadOnly mTable As MemTable
        Friend Values As Object()
        Friend mOID As Integer = -1

        Friend Sub New(ByVal t As MemTable)
            mTable = t
            Values = Enumerable.Repeat(Of Object)(DBNull.Value, t.mFields.FieldCount).ToArray()
        End Sub
        Friend Sub Load(ByVal dr As DataRow)
            Values = dr.ItemArray
            mOID = CInt(dr(mTable.OIDFieldName))
        End Sub

        ''' <summary>A row made before a field was added to its table gets a value for that field too.</summary>
        Friend Sub Widen()
            Dim n As Integer = mTable.mFields.FieldCount
            If Values.Length >= n Then Return
            Dim old As Integer = Values.Length
            ReDim Preserve Values(n - 1)
            For i As Integer = old To n - 1
                Values(i) = DBNull.Value
            Next
        End Sub

        Public Property Value(ByVal Index As Integer) As Object Implements IRowBuffer.Value
            Get
                Widen()
                Return Values(Index)
            End Get
            Set(ByVal v As Object)
                If Index = mTable.FindField(mTable.OIDFieldName) Then Throw New COMException("The field is not editable.", &H80040954)
                Widen()
                Values(Index) = If(v Is Nothing, DBNull.Value, v)
            End Set
        End Property
        Public ReadOnly Property Fields As IFields Implements IRowBuffer.Fields
            Get
                Return mTable.mFields
            End Get
        End Property
        Public ReadOnly Property HasOID As Boolean Implements IRow.HasOID
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return mOID
            End Get
        End Property
        Public ReadOnly Property Table As ITable Implements IRow.Table
            Get
                Return mTable
            End Get
        End Property
        Public ReadOnly Property [Class] As IObjectClass Implements IObject.Class
            Get
                Return mTable
            End Get
        End Property
        Public Sub Store() Implements IRow.Store
            mTable.StoreRow(Me)
        End Sub
        Public Sub Delete() Implements IRow.Delete
            mTable.DeleteRow(mOID)
        End Sub
    End Class

    Public Class MemFeature
        Inherits MemRow
        Implements IFeature, IFeatureBuffer, IFeatureEdit
        ''' <summary>Splits a line feature at the point nearest the given point: this feature keeps
        ''' the part before it, a new feature with the same attributes gets the part after it.</summary>
        Public Function Split(ByVal Geometry As IGeometry) As ISet Implements IFeatureEdit.Split
            Dim c As ICurve = TryCast(Shape, ICurve)
            Dim p As IPoint = TryCast(Geometry, IPoint)
            ' ArcObjects' IFeatureEdit.Split can also cut a polygon with a polyline, but this stub
            ' throws for any polygon and for any splitting geometry that is not a point.
            If c Is Nothing OrElse TypeOf Shape Is IPolygon OrElse p Is Nothing Then Throw New COMException("Only a line feature can be split at a point here.")
            Dim outP As IPoint = New Point, dAlong As Double, dFrom As Double, bRight As Boolean
            c.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, p, False, outP, dAlong, dFrom, bRight)
            If dAlong <= 0 OrElse dAlong >= c.Length Then Throw New COMException("The split point is at an end of the line.")
            Dim first As ICurve = Nothing, second As ICurve = Nothing
            c.GetSubcurve(0, dAlong, False, first)
            c.GetSubcurve(dAlong, c.Length, False, second)
            Dim other As MemFeature = CType(mTable.NewRow(), MemFeature)
            other.Values = CType(Values.Clone(), Object())
            other.mOID = -1
            Shape = first
            Store()
            other.Shape = second
            mTable.StoreRow(other)
            Dim result As New ESRI.ArcGIS.esriSystem.Set
            result.Add(Me)
            result.Add(other)
            Return result
        End Function

        Friend Sub New(ByVal fc As MemFeatureClass)
            MyBase.New(fc)
        End Sub
        Private ReadOnly Property ShapeIndex As Integer
            Get
                Return CType(mTable, MemFeatureClass).ShapeIndex
            End Get
        End Property
        Public Property Shape As IGeometry Implements IFeature.Shape, IFeatureBuffer.Shape
            Get
                Return TryCast(Values(ShapeIndex), IGeometry)
            End Get
            Set(ByVal g As IGeometry)
                Values(ShapeIndex) = If(g Is Nothing, CObj(DBNull.Value), g)
                Dim iLen As Integer = CType(mTable, MemFeatureClass).LengthIndex
                If iLen >= 0 Then Widen() : Values(iLen) = If(TypeOf g Is ICurve AndAlso Not g.IsEmpty, CObj(CType(g, ICurve).Length), DBNull.Value)
                Dim iArea As Integer = CType(mTable, MemFeatureClass).AreaIndex
                If iArea >= 0 Then Widen() : Values(iArea) = If(TypeOf g Is IArea AndAlso Not g.IsEmpty, CObj(CType(g, IArea).Area), DBNull.Value)
            End Set
        End Property
        ''' <summary>
        ''' Returns the feature's own geometry object, not a clone, so editing it edits the
        ''' feature's shape, while ArcObjects' ShapeCopy gives an independent copy.
        ''' </summary>
        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Return Shape
            End Get
        End Property
        Public ReadOnly Property Extent As IEnvelope Implements IFeature.Extent
            Get
                Return If(Shape Is Nothing, New Envelope, Shape.Envelope)
            End Get
        End Property
        Public ReadOnly Property FeatureType As esriFeatureType Implements IFeature.FeatureType
            Get
                Return CType(mTable, MemFeatureClass).FeatureType
            End Get
        End Property
    End Class

    ''' <summary>A search, update or insert cursor over a fixed list of rows.</summary>
    Public Class MemCursor
        Implements ICursor, IFeatureCursor
        Private ReadOnly mTable As MemTable
        Private ReadOnly mRows As List(Of DataRow)
        Private ReadOnly mCanEdit As Boolean
        Private mPos As Integer
        Private mCurrent As MemRow

        Friend Sub New(ByVal t As MemTable, ByVal rows As List(Of DataRow), ByVal canEdit As Boolean)
            mTable = t : mRows = rows : mCanEdit = canEdit
        End Sub
        Public ReadOnly Property Fields As IFields Implements ICursor.Fields, IFeatureCursor.Fields
            Get
                Return mTable.mFields
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements ICursor.FindField, IFeatureCursor.FindField
            Return mTable.FindField(Name)
        End Function
        Public Function NextRow() As IRow Implements ICursor.NextRow
            mCurrent = Nothing
            While mPos < mRows.Count
                Dim dr As DataRow = mRows(mPos)
                mPos += 1
                If dr.RowState <> DataRowState.Detached AndAlso dr.RowState <> DataRowState.Deleted Then
                    mCurrent = mTable.RowFromData(dr)
                    Exit While
                End If
            End While
            Return mCurrent
        End Function
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return CType(NextRow(), IFeature)
        End Function
        Public Function InsertRow(ByVal buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            Dim r As MemRow = mTable.NewRow()
            Dim src As MemRow = CType(buffer, MemRow)
            src.Widen()
            For i As Integer = 0 To r.Values.Length - 1
                If src.mTable Is mTable Then r.Values(i) = src.Values(i)
            Next
            r.mOID = -1
            mTable.StoreRow(r)
            Return r.mOID
        End Function
        Public Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
            Return InsertRow(CType(buffer, IRowBuffer))
        End Function
        Public Sub UpdateRow(ByVal Row As IRow) Implements ICursor.UpdateRow
            If Not mCanEdit Then Throw New COMException("This cursor can't update rows.")
            Row.Store()
        End Sub
        Public Sub UpdateFeature(ByVal [Object] As IFeature) Implements IFeatureCursor.UpdateFeature
            UpdateRow([Object])
        End Sub
        Public Sub DeleteRow() Implements ICursor.DeleteRow
            If Not mCanEdit OrElse mCurrent Is Nothing Then Throw New COMException("There is no current row to delete.")
            mTable.DeleteRow(mCurrent.mOID)
        End Sub
        Public Sub DeleteFeature() Implements IFeatureCursor.DeleteFeature
            DeleteRow()
        End Sub
        ''' <summary>
        ''' The body is empty because inserts are already stored when made, while ArcObjects' Flush
        ''' writes the rows that an insert cursor has buffered.
        ''' </summary>
        Public Sub Flush() Implements ICursor.Flush, IFeatureCursor.Flush
        End Sub
    End Class

    Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface
    Public Interface IGeometryDefEdit
        Inherits IGeometryDef
        WriteOnly Property GeometryType_2 As esriGeometryType
        WriteOnly Property SpatialReference_2 As ISpatialReference
    End Interface
    Public Class GeometryDef
        Implements IGeometryDefEdit
        Private mType As esriGeometryType = esriGeometryType.esriGeometryPoint
        Private mSR As ISpatialReference
        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometryDef.GeometryType
            Get
                Return mType
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference
            Get
                Return mSR
            End Get
        End Property
        Public WriteOnly Property GeometryType_2 As esriGeometryType Implements IGeometryDefEdit.GeometryType_2
            Set(ByVal value As esriGeometryType)
                mType = value
            End Set
        End Property
        Public WriteOnly Property SpatialReference_2 As ISpatialReference Implements IGeometryDefEdit.SpatialReference_2
            Set(ByVal value As ISpatialReference)
                mSR = value
            End Set
        End Property
    End Class
    Public Class GeometryDefClass : Inherits GeometryDef
    End Class

End Namespace

' Stand-in for ESRI.ArcGIS.Geodatabase, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs). Workspaces, tables and feature classes live in memory; the rows of a table are
' held in a System.Data.DataTable, whose expression engine answers the where clauses.
Imports System.Data
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
        esriFieldTypeRaster = 9
        esriFieldTypeGUID = 10
        esriFieldTypeGlobalID = 11
        esriFieldTypeXML = 12
    End Enum

    Public Enum esriDatasetType
        esriDTAny = 1
        esriDTContainer = 2
        esriDTGeo = 3
        esriDTFeatureDataset = 4
        esriDTFeatureClass = 5
        esriDTPlanarGraph = 6
        esriDTGeometricNetwork = 7
        esriDTTopology = 8
        esriDTText = 9
        esriDTTable = 10
        esriDTRelationshipClass = 11
        esriDTRasterDataset = 12
        esriDTRasterBand = 13
        esriDTTin = 14
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace = 0
        esriLocalDatabaseWorkspace = 1
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
        esriFTSimpleJunction = 7
        esriFTSimpleEdge = 8
        esriFTComplexJunction = 9
        esriFTComplexEdge = 10
        esriFTAnnotation = 11
    End Enum

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property IsNullable As Boolean
        ReadOnly Property Editable As Boolean
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        ''' <summary>The code also writes Name and AliasName through IFieldEdit.</summary>
        Shadows Property Name As String
        Shadows Property AliasName As String
        ''' <summary>
        ''' The IFieldEdit of this stub has only the six setters that follow. The ArcObjects
        ''' interface also has setters such as Precision_2, Scale_2, Required_2, DefaultValue_2,
        ''' Domain_2 and Editable_2.
        ''' </summary>
        WriteOnly Property Name_2 As String
        WriteOnly Property AliasName_2 As String
        WriteOnly Property Type_2 As esriFieldType
        WriteOnly Property Length_2 As Integer
        WriteOnly Property IsNullable_2 As Boolean
        WriteOnly Property GeometryDef_2 As IGeometryDef
    End Interface

    Public Class Field
        Implements IFieldEdit, IClone
        Private mName As String = "", mAlias As String = ""
        Private mType As esriFieldType = esriFieldType.esriFieldTypeString
        Private mLength As Integer = 50
        Private mNullable As Boolean = True
        Private mGeometryDef As IGeometryDef
        Public ReadOnly Property GeometryDef As IGeometryDef Implements IField.GeometryDef
            Get
                Return mGeometryDef
            End Get
        End Property
        Public WriteOnly Property GeometryDef_2 As IGeometryDef Implements IFieldEdit.GeometryDef_2
            Set(ByVal value As IGeometryDef)
                mGeometryDef = value
            End Set
        End Property
        Public Property Name As String Implements IField.Name, IFieldEdit.Name
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property
        Public Property AliasName As String Implements IField.AliasName, IFieldEdit.AliasName
            Get
                Return If(mAlias = "", mName, mAlias)
            End Get
            Set(ByVal value As String)
                mAlias = value
            End Set
        End Property
        Public ReadOnly Property Type As esriFieldType Implements IField.Type
            Get
                Return mType
            End Get
        End Property
        Public ReadOnly Property Length As Integer Implements IField.Length
            Get
                Return mLength
            End Get
        End Property
        Public ReadOnly Property IsNullable As Boolean Implements IField.IsNullable
            Get
                Return mNullable AndAlso mType <> esriFieldType.esriFieldTypeOID
            End Get
        End Property
        ''' <summary>
        ''' Here Editable depends only on the field type, and nothing can change it because the stub
        ''' has no Editable_2. In ArcObjects it is a stored flag that IFieldEdit.Editable_2 sets.
        ''' </summary>
        Public ReadOnly Property Editable As Boolean Implements IField.Editable
            Get
                Return mType <> esriFieldType.esriFieldTypeOID
            End Get
        End Property
        Public WriteOnly Property Name_2 As String Implements IFieldEdit.Name_2
            Set(ByVal value As String)
                mName = value
            End Set
        End Property
        Public WriteOnly Property AliasName_2 As String Implements IFieldEdit.AliasName_2
            Set(ByVal value As String)
                mAlias = value
            End Set
        End Property
        Public WriteOnly Property Type_2 As esriFieldType Implements IFieldEdit.Type_2
            Set(ByVal value As esriFieldType)
                mType = value
            End Set
        End Property
        Public WriteOnly Property Length_2 As Integer Implements IFieldEdit.Length_2
            Set(ByVal value As Integer)
                mLength = value
            End Set
        End Property
        Public WriteOnly Property IsNullable_2 As Boolean Implements IFieldEdit.IsNullable_2
            Set(ByVal value As Boolean)
                mNullable = value
            End Set
        End Property

        Public Function Clone() As IClone Implements IClone.Clone
            Return CType(MemberwiseClone(), IClone)
        End Function

        ''' <summary>The .NET type that holds this field's values.</summary>
        Friend Function DataType() As System.Type
            Select Case mType
                Case esriFieldType.esriFieldTypeSmallInteger : Return GetType(Short)
                Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : Return GetType(Integer)
                Case esriFieldType.esriFieldTypeSingle : Return GetType(Single)
                Case esriFieldType.esriFieldTypeDouble : Return GetType(Double)
                Case esriFieldType.esriFieldTypeDate : Return GetType(Date)
                Case esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeGUID, esriFieldType.esriFieldTypeGlobalID, esriFieldType.esriFieldTypeXML : Return GetType(String)
                Case Else : Return GetType(Object)
            End Select
        End Function
    End Class
    Public Class FieldClass : Inherits Field
    End Class

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
        Function FindFieldByAliasName(ByVal Name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        WriteOnly Property FieldCount_2 As Integer
        WriteOnly Property Field_2(ByVal Index As Integer) As IField
        Sub AddField(ByVal Field As IField)
        Sub DeleteField(ByVal Field As IField)
    End Interface

    Public Class Fields
        Implements IFieldsEdit, IClone
        Friend ReadOnly Items As New List(Of IField)
        ''' <summary>A copy with copies of the fields.</summary>
        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As New Fields
            For Each f As IField In Items
                c.Items.Add(If(TypeOf f Is IClone, CType(CType(f, IClone).Clone(), IField), f))
            Next
            Return c
        End Function
        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return Items.Count
            End Get
        End Property
        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return Items(Index)
            End Get
        End Property
        ''' <summary>Case-insensitive, as in a geodatabase; -1 when there is no such field.</summary>
        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            If Name Is Nothing Then Return -1
            Return Items.FindIndex(Function(f) String.Equals(f.Name, Name.Trim, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function FindFieldByAliasName(ByVal Name As String) As Integer Implements IFields.FindFieldByAliasName
            If Name Is Nothing Then Return -1
            Return Items.FindIndex(Function(f) String.Equals(f.AliasName, Name.Trim, StringComparison.OrdinalIgnoreCase))
        End Function
        Public WriteOnly Property FieldCount_2 As Integer Implements IFieldsEdit.FieldCount_2
            Set(ByVal value As Integer)
                While Items.Count < value
                    Items.Add(Nothing)
                End While
                If Items.Count > value Then Items.RemoveRange(value, Items.Count - value)
            End Set
        End Property
        Public WriteOnly Property Field_2(ByVal Index As Integer) As IField Implements IFieldsEdit.Field_2
            Set(ByVal value As IField)
                Items(Index) = value
            End Set
        End Property
        Public Sub AddField(ByVal Field As IField) Implements IFieldsEdit.AddField
            Items.Add(Field)
        End Sub
        Public Sub DeleteField(ByVal Field As IField) Implements IFieldsEdit.DeleteField
            Dim i As Integer = FindField(Field.Name)
            If i >= 0 Then Items.RemoveAt(i)
        End Sub
    End Class
    Public Class FieldsClass : Inherits Fields
    End Class

    ''' <summary>
    ''' The ArcObjects IQueryFilter also has AddField and OutputSpatialReference. This stub keeps
    ''' only the where clause and the subfield list.
    ''' </summary>
    Public Interface IQueryFilter
        Property WhereClause As String
        Property SubFields As String
    End Interface

    Public Class QueryFilter
        Implements IQueryFilter
        Private mWhere As String = "", mSubFields As String = "*"
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
            Get
                Return mWhere
            End Get
            Set(ByVal value As String)
                mWhere = If(value, "")
            End Set
        End Property
        Public Property SubFields As String Implements IQueryFilter.SubFields
            Get
                Return mSubFields
            End Get
            Set(ByVal value As String)
                mSubFields = value
            End Set
        End Property
    End Class
    Public Class QueryFilterClass : Inherits QueryFilter
    End Class

    Public Interface IRowBuffer
        Property Value(ByVal Index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property HasOID As Boolean
        ReadOnly Property OID As Integer
        ReadOnly Property Table As ITable
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface IObject
        Inherits IRow
        ReadOnly Property [Class] As IObjectClass
    End Interface

    Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape As IGeometry
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property FeatureType As esriFeatureType
    End Interface

    Public Interface ICursor
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
        Function NextRow() As IRow
        Function InsertRow(ByVal buffer As IRowBuffer) As Object
        Sub UpdateRow(ByVal Row As IRow)
        Sub DeleteRow()
        Sub Flush()
    End Interface

    Public Interface IFeatureCursor
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
        Function NextFeature() As IFeature
        Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object
        Sub UpdateFeature(ByVal [Object] As IFeature)
        Sub DeleteFeature()
        Sub Flush()
    End Interface

    Public Interface IClass
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
        Sub AddField(ByVal Field As IField)
        Sub DeleteField(ByVal Field As IField)
        ReadOnly Property HasOID As Boolean
        ReadOnly Property OIDFieldName As String
        ReadOnly Property CLSID As UID
        ReadOnly Property EXTCLSID As UID
    End Interface

    Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName As String
        ReadOnly Property ObjectClassID As Integer
    End Interface

    Public Interface ITable
        Inherits IClass
        Function CreateRow() As IRow
        Function GetRow(ByVal OID As Integer) As IRow
        Function CreateRowBuffer() As IRowBuffer
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Insert(ByVal useBuffering As Boolean) As ICursor
        Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer
        Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter)
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property FeatureType As esriFeatureType
        ReadOnly Property FeatureClassID As Integer
        Function CreateFeature() As IFeature
        Function GetFeature(ByVal ID As Integer) As IFeature
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Update(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor
        Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
        ReadOnly Property FeatureDataset As IFeatureDataset
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
        ReadOnly Property LengthField As IField
        ReadOnly Property AreaField As IField
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property BrowseName As String
        ReadOnly Property Type As esriDatasetType
        ReadOnly Property Category As String
        ReadOnly Property Workspace As IWorkspace
        Function CanDelete() As Boolean
        Sub Delete()
        ReadOnly Property Subsets As IEnumDataset
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IEnumDataset
        Function [Next]() As IDataset
        Sub Reset()
    End Interface

    Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property Type As esriWorkspaceType
        ReadOnly Property Datasets(ByVal DatasetType As esriDatasetType) As IEnumDataset
        ReadOnly Property WorkspaceFactory As IWorkspaceFactory
        Function Exists() As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(ByVal Name As String) As ITable
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
        Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass
        Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset
        Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
        Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace
        Function IsWorkspace(ByVal fileName As String) As Boolean
        ReadOnly Property WorkspaceType As esriWorkspaceType
    End Interface

    ''' <summary>Enumerates a fixed list of datasets.</summary>
    Friend Class DatasetEnum
        Implements IEnumDataset
        Private ReadOnly mItems As List(Of IDataset)
        Private mPos As Integer
        Friend Sub New(ByVal items As IEnumerable(Of IDataset))
            mItems = New List(Of IDataset)(items)
        End Sub
        Public Function [Next]() As IDataset Implements IEnumDataset.Next
            If mPos >= mItems.Count Then Return Nothing
            mPos += 1
            Return mItems(mPos - 1)
        End Function
        Public Sub Reset() Implements IEnumDataset.Reset
            mPos = 0
        End Sub
    End Class

End Namespace

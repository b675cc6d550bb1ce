' Stand-in additions for part 006 (ESRI.ArcGIS.Geometry, Geodatabase, Carto, ArcMapUI, esriSystem,
' Geoprocessing, SystemUI), part of the ArcObjects stand-in for the ArcMap host (README: stubs).
' Coordinates are not transformed here; TINs are not rebuilt.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry
    Partial Public Class SpatialReferenceBase
        Implements ISpatialReference2
    End Class
    Public Enum esriSRGeoCSType
        esriSRGeoCS_NAD1927 = 4267
        esriSRGeoCS_NAD1983 = 4269
        esriSRGeoCS_WGS1984 = 4326
    End Enum
    Public Interface ISpatialReferenceFactory
        Function CreateESRISpatialReferenceFromPRJ(ByVal prj As String) As ISpatialReference
        Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference
        Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem
    End Interface
    Public Interface ISpatialReferenceFactory2
        Inherits ISpatialReferenceFactory
    End Interface
    ''' <summary>Makes coordinate systems from the text of a .prj file (named by its first word
    ''' PROJCS or GEOGCS and its name) or from a geographic code.</summary>
    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory2
        Public Function CreateESRISpatialReferenceFromPRJ(ByVal prj As String) As ISpatialReference Implements ISpatialReferenceFactory.CreateESRISpatialReferenceFromPRJ
            ' Only the first word and the quoted name are read from the text in this stub, so the
            ' result has just a name and a projected or geographic type; ArcObjects also reads the
            ' datum, units and projection parameters from the definition.
            Dim m = System.Text.RegularExpressions.Regex.Match(prj, "^\s*(PROJCS|GEOGCS)\[""([^""]*)""")
            If Not m.Success Then Throw New COMException("Not a coordinate system definition.")
            Dim sr As SpatialReferenceBase = If(m.Groups(1).Value = "PROJCS", CType(New ProjectedCoordinateSystem, SpatialReferenceBase), New GeographicCoordinateSystem)
            sr.Name = m.Groups(2).Value
            Return sr
        End Function
        Public Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory.CreateESRISpatialReferenceFromPRJFile
            Return CreateESRISpatialReferenceFromPRJ(System.IO.File.ReadAllText(prjFile))
        End Function
        Public Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            ' The name here comes from the enum member's text, so 4326 gives GCS_WGS1984, where
            ' ArcObjects names it GCS_WGS_1984. The result carries only a name, while ArcObjects
            ' builds the full datum and spheroid.
            Return New GeographicCoordinateSystem With {.Name = If([Enum].IsDefined(GetType(esriSRGeoCSType), gcsType), CType(gcsType, esriSRGeoCSType).ToString().Replace("esriSRGeoCS_", "GCS_"), "GCS_" & gcsType)}
        End Function
    End Class
    Public Class SpatialReferenceEnvironmentClass : Inherits SpatialReferenceEnvironment
    End Class

    Partial Public Interface IGeometry
        ''' <summary>Coordinates are kept at full precision here: nothing to snap.</summary>
        Sub SnapToSpatialReference()
    End Interface
    Partial Public Class GeometryBase
        Public Sub SnapToSpatialReference() Implements IGeometry.SnapToSpatialReference
        End Sub
    End Class
    Partial Public Interface ITopologicalOperator
        WriteOnly Property IsKnownSimple_2 As Boolean
    End Interface
    Partial Public Class ShapeBase
        Private WriteOnly Property KnownSimple As Boolean Implements ITopologicalOperator.IsKnownSimple_2
            Set(ByVal value As Boolean)
                CType(Me, ITopologicalOperator2).IsKnownSimple = value
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Interface IWorkspace2
        Inherits IWorkspace
        ReadOnly Property NameExists(ByVal Type As esriDatasetType, ByVal Name As String) As Boolean
    End Interface
    Partial Public Class MemWorkspace
        Implements IWorkspace2, IWorkspaceEdit
        Private mBeingEdited As Boolean
        ''' <summary>An edit session keeps a copy of each table's rows as they were when it started
        ''' (the editor's session and this one are the same); stopping it without saving puts them
        ''' back, and a table of a folder or geodatabase on disk is written when the session saves.</summary>
        Public Sub StartEditing(ByVal withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            ' withUndoRedo is ignored in this stub, unlike ArcObjects, where it turns undo and
            ' redo on for the edit session.
            mBeingEdited = True
            BeginEdits()
        End Sub
        Public Sub StopEditing(ByVal saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            mBeingEdited = False
            EndEdits(saveEdits)
        End Sub
        Private mEditDepth As Integer
        Private mSaved As Dictionary(Of MemTable, Tuple(Of DataTable, Integer))
        Private ReadOnly mUnwritten As New HashSet(Of MemTable)
        Friend Sub BeginEdits()
            mEditDepth += 1
            If mEditDepth > 1 Then Return
            mSaved = New Dictionary(Of MemTable, Tuple(Of DataTable, Integer))
            For Each t As MemTable In Datasets
                Dim copy As DataTable = t.Data.Copy()
                For Each dr As DataRow In copy.Rows
                    For i As Integer = 0 To copy.Columns.Count - 1
                        If TypeOf dr(i) Is IClone Then dr(i) = CType(dr(i), IClone).Clone()
                    Next
                Next
                mSaved(t) = Tuple.Create(copy, t.mNextOID)
            Next
        End Sub
        Friend Sub EndEdits(ByVal save As Boolean)
            If mEditDepth = 0 Then Return
            mEditDepth -= 1
            If mEditDepth > 0 Then Return
            Dim saved As Dictionary(Of MemTable, Tuple(Of DataTable, Integer)) = mSaved
            mSaved = Nothing
            If Not save Then
                For Each kv As KeyValuePair(Of MemTable, Tuple(Of DataTable, Integer)) In saved
                    kv.Key.Data.Rows.Clear()
                    For Each dr As DataRow In kv.Value.Item1.Rows
                        kv.Key.Data.ImportRow(dr)
                    Next
                    kv.Key.mNextOID = kv.Value.Item2
                Next
                mUnwritten.Clear()
            End If
            For Each t As MemTable In mUnwritten.ToList()
                DatasetChanged(t)
            Next
            mUnwritten.Clear()
        End Sub
        ''' <summary>True (and the table noted) when an open edit session holds the table's changes.</summary>
        Private Function Deferred(ByVal t As MemTable) As Boolean
            If mSaved Is Nothing OrElse Not mSaved.ContainsKey(t) Then Return False
            mUnwritten.Add(t)
            Return True
        End Function
        ''' <summary>
        ''' Empty in this stub: edits are not grouped into operations, whereas in ArcObjects each
        ''' operation between these calls forms one unit that can be undone.
        ''' </summary>
        Public Sub StartEditOperation() Implements IWorkspaceEdit.StartEditOperation
        End Sub
        Public Sub StopEditOperation() Implements IWorkspaceEdit.StopEditOperation
        End Sub
        Public Function IsBeingEdited() As Boolean Implements IWorkspaceEdit.IsBeingEdited
            Return mBeingEdited
        End Function
        Public ReadOnly Property NameExists(ByVal Type As esriDatasetType, ByVal Name As String) As Boolean Implements IWorkspace2.NameExists
            Get
                ' Type is ignored in this stub, so a dataset of any kind with that name, matched
                ' without regard to case, makes this true; ArcObjects looks only among datasets of
                ' the given type.
                Return Datasets.Exists(Function(t) String.Equals(t.Name, Name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return New DatasetFullName(PathName)
            End Get
        End Property
    End Class

    ''' <summary>The name object of a dataset: its catalog path.</summary>
    Public Class DatasetFullName
        Implements IName
        Public ReadOnly CatalogPath As String
        Public Sub New(ByVal sPath As String)
            CatalogPath = sPath
        End Sub
    End Class
    Partial Public Interface IDataset
        ReadOnly Property FullName As IName
    End Interface
    Partial Public Class MemTable
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return New DatasetFullName(DataSource.PathOf(Me))
            End Get
        End Property
    End Class
    Partial Public Class MemFeatureDataset
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return New DatasetFullName(DataSource.PathOf(Me))
            End Get
        End Property
    End Class
    Partial Public Class MemRaster
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return New DatasetFullName(DataSource.PathOf(Me))
            End Get
        End Property
    End Class

    ''' <summary>The coclass name under which the code declares a feature class.</summary>
    Public Interface FeatureClass
        Inherits IFeatureClass
    End Interface
    Partial Public Class MemFeatureClass
        Implements FeatureClass
    End Class
    Partial Public Interface IFeatureClass
        Function GetFeatures(ByVal fids As Object, ByVal Recycling As Boolean) As IFeatureCursor
    End Interface
    Partial Public Class MemFeatureClass
        ''' <summary>The features whose object ids are in fids (an array of ids), in that order.</summary>
        Public Function GetFeatures(ByVal fids As Object, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.GetFeatures
            Dim ids As New List(Of String)
            For Each id In CType(fids, IEnumerable)
                ids.Add(CStr(CInt(id)))
            Next
            Dim qf As New QueryFilter
            qf.WhereClause = OIDFieldName & " IN (" & If(ids.Count = 0, "-1", String.Join(",", ids)) & ")"
            Return SearchFeatures(qf, Recycling)
        End Function
    End Class

    Public Interface IEnumFeature
        Function [Next]() As IFeature
        Sub Reset()
    End Interface
    Public Interface IRowSubtypes
        Property SubtypeCode As Integer
        Sub InitDefaultValues()
    End Interface
    Partial Public Class MemRow
        Implements IRowSubtypes
        ''' <summary>
        ''' Only stored on the object in this stub, whereas setting it in ArcObjects writes the code
        ''' into the row's subtype field.
        ''' </summary>
        Public Property SubtypeCode As Integer Implements IRowSubtypes.SubtypeCode
        ''' <summary>Fields here have no default values: nothing to set.</summary>
        Public Sub InitDefaultValues() Implements IRowSubtypes.InitDefaultValues
        End Sub
    End Class
    Public Interface ISQLSyntax
        Function GetKeywords() As IEnumBSTR
    End Interface
    Public Interface IRaster2
        Inherits IRaster
    End Interface
    Partial Public Interface IFieldEdit
        Shadows Property Length As Integer
        Shadows Property Type As esriFieldType
    End Interface
    Partial Public Class Field
        Private Property LengthRW As Integer Implements IFieldEdit.Length
            Get
                Return Length
            End Get
            Set(ByVal value As Integer)
                Length_2 = value
            End Set
        End Property
        Private Property TypeRW As esriFieldType Implements IFieldEdit.Type
            Get
                Return Type
            End Get
            Set(ByVal value As esriFieldType)
                Type_2 = value
            End Set
        End Property
    End Class
    Partial Public Interface IGeometryDefEdit
        Shadows Property SpatialReference As ISpatialReference
    End Interface
    Partial Public Class GeometryDef
        Private Property SpatialReferenceRW As ISpatialReference Implements IGeometryDefEdit.SpatialReference
            Get
                Return SpatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                SpatialReference_2 = value
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Interface IEnumBSTR
        Function [Next]() As String
        Sub Reset()
    End Interface
    Public Enum esriNumericAlignmentEnum
        esriAlignRight = 0
        esriAlignLeft = 1
    End Enum
    Public Enum esriRoundingOptionEnum
        esriRoundNumberOfDecimals = 0
        esriRoundNumberOfSignificantDigits = 1
    End Enum
    Public Interface INumberFormat
        Function ValueToString(ByVal Value As Double) As String
    End Interface
    Public Interface INumericFormat
        Property AlignmentOption As esriNumericAlignmentEnum
        Property AlignmentWidth As Integer
        Property RoundingOption As esriRoundingOptionEnum
        Property RoundingValue As Integer
        Property ShowPlusSign As Boolean
        Property UseSeparator As Boolean
        Property ZeroPad As Boolean
    End Interface
    ''' <summary>Formats a number with the given decimals or significant digits, thousands
    ''' separators, a plus sign and zero padding, aligned in the given width.</summary>
    Public Class NumericFormat
        Implements INumericFormat, INumberFormat
        Public Property AlignmentOption As esriNumericAlignmentEnum Implements INumericFormat.AlignmentOption
        Public Property AlignmentWidth As Integer Implements INumericFormat.AlignmentWidth
        Public Property RoundingOption As esriRoundingOptionEnum Implements INumericFormat.RoundingOption
        Public Property RoundingValue As Integer = 6 Implements INumericFormat.RoundingValue
        Public Property ShowPlusSign As Boolean Implements INumericFormat.ShowPlusSign
        Public Property UseSeparator As Boolean Implements INumericFormat.UseSeparator
        Public Property ZeroPad As Boolean Implements INumericFormat.ZeroPad
        Public Function ValueToString(ByVal Value As Double) As String Implements INumberFormat.ValueToString
            Dim s As String
            If RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals Then
                Dim sDecimals As String = If(RoundingValue > 0, "." & New String(If(ZeroPad, "0"c, "#"c), RoundingValue), "")
                s = Math.Round(Value, RoundingValue).ToString(If(UseSeparator, "#,##0", "0") & sDecimals, Globalization.CultureInfo.InvariantCulture)
            Else
                s = Value.ToString("G" & Math.Max(RoundingValue, 1), Globalization.CultureInfo.InvariantCulture)
            End If
            If ShowPlusSign AndAlso Value > 0 Then s = "+" & s
            If AlignmentOption = esriNumericAlignmentEnum.esriAlignRight Then Return s.PadLeft(AlignmentWidth)
            Return s.PadRight(AlignmentWidth)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Partial Public Interface IMap
        Property Expanded As Boolean
    End Interface
    Partial Public Class Map
        Public Property Expanded As Boolean Implements IMap.Expanded
    End Class
    Partial Public Interface IFeatureLayer
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
    End Interface
    Partial Public Class FeatureLayer
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureLayer.Search
            Return FeatureClass.Search(QueryFilter, Recycling)
        End Function
    End Class
    Partial Public Interface IRasterLayer
        Sub CreateFromFilePath(ByVal sFilePath As String)
    End Interface
    Partial Public Class RasterLayer
        Public Sub CreateFromFilePath(ByVal sFilePath As String) Implements IRasterLayer.CreateFromFilePath
            Dim ds As IDataset = DataSource.Open(sFilePath, True)
            CType(Me, IRasterLayer).CreateFromDataset(CType(ds, ESRI.ArcGIS.Geodatabase.IRasterDataset))
        End Sub
    End Class
    Public Interface IMaps
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal Index As Integer) As IMap
        Sub Add(ByVal Map As IMap)
        Sub Remove(ByVal Map As IMap)
        Function Create() As IMap
    End Interface
    ''' <summary>The document's maps.</summary>
    Public Class DocumentMaps
        Implements IMaps
        Private ReadOnly mList As List(Of IMap)
        Public Sub New(ByVal list As List(Of IMap))
            mList = list
        End Sub
        Public ReadOnly Property Count As Integer Implements IMaps.Count
            Get
                Return mList.Count
            End Get
        End Property
        Public ReadOnly Property Item(ByVal Index As Integer) As IMap Implements IMaps.Item
            Get
                Return mList(Index)
            End Get
        End Property
        Public Sub Add(ByVal Map As IMap) Implements IMaps.Add
            mList.Add(Map)
        End Sub
        Public Sub Remove(ByVal Map As IMap) Implements IMaps.Remove
            mList.Remove(Map)
        End Sub
        Public Function Create() As IMap Implements IMaps.Create
            Return New Map
        End Function
    End Class
    Partial Public Class PageLayout
        Protected Overrides Sub SetFocusMap(ByVal value As IMap)
            mMap = value
        End Sub
    End Class
    Public Interface IFrameElement
        Inherits IElement
    End Interface
    Public Interface IMapFrame
        Inherits IFrameElement
        Property Map As IMap
    End Interface
    ''' <summary>A frame on the page that shows a map.</summary>
    Public Class MapFrame
        Implements IMapFrame, IElementProperties
        Public Property Name As String = "" Implements IElementProperties.Name
        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Map As IMap Implements IMapFrame.Map
    End Class
    Partial Public Interface IGraphicsContainer
        Function FindFrame(ByVal frameObject As Object) As IFrameElement
    End Interface
    Partial Public Class ViewBase
        ''' <summary>The view's focus map; the page layout takes a new one, a map is its own.</summary>
        Private Property FocusMapRW As IMap Implements IActiveView.FocusMap
            Get
                Return FocusMap
            End Get
            Set(ByVal value As IMap)
                SetFocusMap(value)
            End Set
        End Property
        Protected Overridable Sub SetFocusMap(ByVal value As IMap)
        End Sub
        ''' <summary>The map frame among the elements that shows the given map.</summary>
        Public Function FindFrame(ByVal frameObject As Object) As IFrameElement Implements IGraphicsContainer.FindFrame
            Return Elements.OfType(Of IMapFrame)().FirstOrDefault(Function(f) f.Map Is frameObject)
        End Function
    End Class
    Public Interface ITinLayer
        Inherits ILayer
        Property Dataset As Object
    End Interface
    Public Interface ITinAdvanced
        Sub Init(ByVal sPath As String)
    End Interface
    Public Interface ITinEdit
    End Interface
    ''' <summary>TINs are not rebuilt: Init refuses.</summary>
    Public Class Tin
        Implements ITinAdvanced, ITinEdit
        Public Sub Init(ByVal sPath As String) Implements ITinAdvanced.Init
            Throw New COMException("TINs are not available here: " & sPath)
        End Sub
    End Class
    Public Class TinLayer
        Inherits LayerBase
        Implements ITinLayer
        Public Property Dataset As Object Implements ITinLayer.Dataset
        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return Dataset IsNot Nothing
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
    Public Interface IContentsView
        Sub Refresh(ByVal Item As Object)
    End Interface
    ''' <summary>The table of contents is not drawn here.</summary>
    Public Class ContentsView
        Implements IContentsView
        Public Sub Refresh(ByVal Item As Object) Implements IContentsView.Refresh
        End Sub
    End Class
    Partial Public Interface IMxDocument
        ReadOnly Property Maps As IMaps
        ReadOnly Property CurrentContentsView As IContentsView
    End Interface
    Partial Public Class MxDocument
        Private ReadOnly Property DocMaps As IMaps Implements IMxDocument.Maps
            Get
                Return New DocumentMaps(Maps)
            End Get
        End Property
        Public ReadOnly Property CurrentContentsView As IContentsView Implements IMxDocument.CurrentContentsView
            Get
                Return New ContentsView
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geoprocessing
    Public Interface IDataElement
        ReadOnly Property CatalogPath As String
    End Interface
    Public Class DataElement
        Implements IDataElement
        Public Property CatalogPath As String Implements IDataElement.CatalogPath
    End Class
    Partial Public Interface IGPUtilities
        Function MakeDataElementFromNameObject(ByVal Name As IName) As IDataElement
        Function OpenTableFromString(ByVal catalogPath As String) As ITable
        Function OpenDatasetFromLocation(ByVal catalogPath As String) As IDataset
    End Interface
    Partial Public Class GPUtilities
        Public Function MakeDataElementFromNameObject(ByVal Name As IName) As IDataElement Implements IGPUtilities.MakeDataElementFromNameObject
            ' Only a DatasetFullName is accepted in this stub, and any other IName fails the cast.
            ' The element gets only a catalog path, unlike ArcObjects, which makes a data element
            ' for any name object.
            Return New DataElement With {.CatalogPath = CType(Name, DatasetFullName).CatalogPath}
        End Function
        Public Function OpenTableFromString(ByVal catalogPath As String) As ITable Implements IGPUtilities.OpenTableFromString
            Dim ds As IDataset = DataSource.Open(catalogPath, True)
            If Not TypeOf ds Is ITable Then Throw New COMException("Not a table: " & catalogPath)
            Return CType(ds, ITable)
        End Function
        Public Function OpenDatasetFromLocation(ByVal catalogPath As String) As IDataset Implements IGPUtilities.OpenDatasetFromLocation
            Return DataSource.Open(catalogPath, True)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.SystemUI
    Public Enum esriExceptionType
        esriExceptionCancel = 1
    End Enum
End Namespace

' Part of the ArcObjects stand-in (README: stubs): rasters (ESRI.ArcGIS.Geodatabase raster
' interfaces and ESRI.ArcGIS.DataSourcesRaster) held in memory: an extent, a cell size and one band
' of cell values (NaN is NoData), kept by the in-memory workspace of their folder or geodatabase.
' A band has no value attribute table (building one needs Spatial Analyst).
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.Geodatabase
    ''' <summary>
    ''' IRaster declares no members in this stub, while in ArcObjects it has members such as
    ''' CreateCursor and ResampleMethod.
    ''' </summary>
    Public Interface IRaster
    End Interface
    Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
        ReadOnly Property Format As String
        ReadOnly Property CompleteName As String
    End Interface
    Public Interface IRasterWorkspace2
        Function OpenRasterDataset(ByVal Name As String) As IRasterDataset
    End Interface
    Public Interface IRasterWorkspaceEx
        Function OpenRasterDataset(ByVal Name As String) As IRasterDataset
    End Interface
    Public Interface ISaveAs
        Function SaveAs(ByVal Name As String, ByVal Workspace As IWorkspace, ByVal Format As String) As IDataset
        Function CanSaveAs(ByVal Format As String) As Boolean
    End Interface

    ''' <summary>
    ''' A raster: its grid (lower-left corner, cell size, columns and rows), its cell values by row
    ''' from the top, and the workspace that holds it (Nothing for a temporary raster). It is at
    ''' once the raster dataset and its default raster.
    ''' </summary>
    Public Class MemRaster
        Implements IRaster, IRasterDataset, IGeoDataset, IDataset, IRasterProps, ISaveAs, IRasterBandCollection
        Friend mWorkspace As MemWorkspace
        Private mName As String
        Public ReadOnly XMin As Double, YMin As Double, CellSize As Double
        Public ReadOnly ColumnCount As Integer, RowCount As Integer
        ''' <summary>Cell values, (row, column), row 0 at the top; NaN is NoData.</summary>
        Public ReadOnly Values As Double(,)
        Private mSR As ISpatialReference
        Private mPixelType As rstPixelType = rstPixelType.PT_FLOAT

        ''' <summary>A raster of NoData cells covering the envelope with cells of the given size.</summary>
        Public Sub New(ByVal env As IEnvelope, ByVal dCellSize As Double, Optional ByVal sName As String = "", Optional ByVal sr As ISpatialReference = Nothing)
            If dCellSize <= 0 Then Throw New COMException("The cell size must be greater than 0.")
            XMin = env.XMin : YMin = env.YMin : CellSize = dCellSize
            ColumnCount = Math.Max(1, CInt(Math.Ceiling(env.Width / dCellSize - 0.000001)))
            RowCount = Math.Max(1, CInt(Math.Ceiling(env.Height / dCellSize - 0.000001)))
            ReDim Values(RowCount - 1, ColumnCount - 1)
            For r As Integer = 0 To RowCount - 1
                For c As Integer = 0 To ColumnCount - 1
                    Values(r, c) = Double.NaN
                Next
            Next
            mName = sName
            mSR = If(sr, env.SpatialReference)
        End Sub

        ''' <summary>A copy of the grid and values under another name, in no workspace.</summary>
        Friend Function Copy(ByVal sName As String) As MemRaster
            Dim r As New MemRaster(Extent, CellSize, sName, mSR)
            System.Array.Copy(Values, r.Values, Values.Length)
            r.mPixelType = mPixelType
            Return r
        End Function

        ''' <summary>The row and column of the cell holding (x, y); False when it is outside.</summary>
        Public Function CellOf(ByVal x As Double, ByVal y As Double, ByRef row As Integer, ByRef col As Integer) As Boolean
            col = CInt(Math.Floor((x - XMin) / CellSize))
            row = CInt(Math.Floor((YMin + RowCount * CellSize - y) / CellSize))
            If col = ColumnCount AndAlso x <= XMin + ColumnCount * CellSize Then col -= 1
            If row = RowCount AndAlso y >= YMin Then row -= 1
            Return col >= 0 AndAlso col < ColumnCount AndAlso row >= 0 AndAlso row < RowCount
        End Function
        ''' <summary>The centre of a cell.</summary>
        Public Function CellCenter(ByVal row As Integer, ByVal col As Integer) As IPoint
            Dim p As New Point With {.SpatialReference = mSR}
            p.PutCoords(XMin + (col + 0.5) * CellSize, YMin + (RowCount - row - 0.5) * CellSize)
            Return p
        End Function
        ''' <summary>The value of the cell holding the point; NaN for NoData or outside.</summary>
        Public Function ValueAt(ByVal x As Double, ByVal y As Double) As Double
            Dim r, c As Integer
            If Not CellOf(x, y, r, c) Then Return Double.NaN
            Return Values(r, c)
        End Function

        ''' <summary>
        ''' Returns the dataset object itself, unlike ArcObjects, where CreateDefaultRaster gives a
        ''' separate Raster object; here one instance answers both as IRaster and as IRasterDataset.
        ''' </summary>
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return Me
        End Function
        Public ReadOnly Property Format As String Implements IRasterDataset.Format
            Get
                Return If(mWorkspace IsNot Nothing AndAlso mWorkspace.Type = esriWorkspaceType.esriLocalDatabaseWorkspace, "GDB", "GRID")
            End Get
        End Property
        Public ReadOnly Property CompleteName As String Implements IRasterDataset.CompleteName
            Get
                Return If(mWorkspace Is Nothing, mName, DataSource.PathOf(Me))
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent, IRasterProps.Extent
            Get
                Dim e As New Envelope With {.SpatialReference = mSR}
                e.PutCoords(XMin, YMin, XMin + ColumnCount * CellSize, YMin + RowCount * CellSize)
                Return e
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference, IRasterProps.SpatialReference
            Get
                Return mSR
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IDataset.Name, IDataset.BrowseName
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTRasterDataset
            End Get
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "Raster Dataset"
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return mWorkspace
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return mWorkspace IsNot Nothing
        End Function
        Public Sub Delete() Implements IDataset.Delete
            If mWorkspace IsNot Nothing Then mWorkspace.Rasters.Remove(Me)
            mWorkspace = Nothing
        End Sub
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New DatasetEnum(New IDataset() {})
            End Get
        End Property

        Public Property PixelType As rstPixelType Implements IRasterProps.PixelType
            Get
                Return mPixelType
            End Get
            Set(ByVal value As rstPixelType)
                mPixelType = value
            End Set
        End Property
        Public ReadOnly Property MeanCellSize As IPoint Implements IRasterProps.MeanCellSize
            Get
                Dim p As New Point
                p.PutCoords(CellSize, CellSize)
                Return p
            End Get
        End Property
        Public ReadOnly Property Width As Integer Implements IRasterProps.Width
            Get
                Return ColumnCount
            End Get
        End Property
        Public ReadOnly Property Height As Integer Implements IRasterProps.Height
            Get
                Return RowCount
            End Get
        End Property
        Public ReadOnly Property NoDataValue As Object Implements IRasterProps.NoDataValue
            Get
                Return Double.NaN
            End Get
        End Property

        ''' <summary>Stores a copy of the raster in the workspace under the name (any format).</summary>
        Public Function SaveAs(ByVal sName As String, ByVal pWorkspace As IWorkspace, ByVal sFormat As String) As IDataset Implements ISaveAs.SaveAs
            ' The format argument is ignored here, and the copy is held in memory under the new
            ' name, unlike ArcObjects, which writes the raster in the named format.
            Dim ws As MemWorkspace = TryCast(pWorkspace, MemWorkspace)
            If ws Is Nothing Then Throw New COMException("The workspace can't hold rasters here.")
            Return ws.AddRaster(Copy(sName))
        End Function
        Public Function CanSaveAs(ByVal sFormat As String) As Boolean Implements ISaveAs.CanSaveAs
            ' Gives True for any format in this stub, unlike ArcObjects, where CanSaveAs gives
            ' False for a format the raster can't be saved in.
            Return True
        End Function

        ''' <summary>The raster's one band (index 0).</summary>
        Public Function Item(ByVal Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            If Index <> 0 Then Throw New COMException("The raster has one band; there is no band " & Index & ".")
            Return New RasterBand(Me)
        End Function
    End Class

    Partial Public Class MemWorkspace
        Implements IRasterWorkspace, IRasterWorkspace2, IRasterWorkspaceEx
        Friend ReadOnly Rasters As New List(Of MemRaster)

        ''' <summary>Adds a raster to the workspace; an existing one of that name is an error.</summary>
        Public Function AddRaster(ByVal r As MemRaster) As MemRaster
            If FindAny(r.Name) IsNot Nothing Then Throw New COMException("The dataset already exists: " & r.Name, &H80040352)
            r.mWorkspace = Me
            Rasters.Add(r)
            Return r
        End Function
        Public Function OpenRasterDataset(ByVal Name As String) As IRasterDataset Implements IRasterWorkspace.OpenRasterDataset, IRasterWorkspace2.OpenRasterDataset, IRasterWorkspaceEx.OpenRasterDataset
            Dim r As MemRaster = Rasters.Find(Function(x) SameName(x.Name, IO.Path.GetFileNameWithoutExtension(Name)) OrElse SameName(x.Name, Name))
            If r Is Nothing Then Throw New COMException("The raster dataset was not found: " & Name, &H80040351)
            Return r
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster
    Public Enum rstPixelType
        PT_U1 = 0
        PT_U2 = 1
        PT_U4 = 2
        PT_UCHAR = 3
        PT_CHAR = 4
        PT_USHORT = 5
        PT_SHORT = 6
        PT_ULONG = 7
        PT_LONG = 8
        PT_FLOAT = 9
        PT_DOUBLE = 10
        PT_COMPLEX = 11
        PT_DCOMPLEX = 12
    End Enum
    Public Interface IRasterProps
        Property PixelType As rstPixelType
        ReadOnly Property MeanCellSize As ESRI.ArcGIS.Geometry.IPoint
        ReadOnly Property Extent As ESRI.ArcGIS.Geometry.IEnvelope
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
        ReadOnly Property NoDataValue As Object
        ReadOnly Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
    End Interface
    Public Interface IRasterWorkspace
        Function OpenRasterDataset(ByVal FileName As String) As ESRI.ArcGIS.Geodatabase.IRasterDataset
    End Interface

    Public Interface IRasterBand
        ReadOnly Property Statistics As IRasterStatistics
        ReadOnly Property RasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
    End Interface
    Public Interface IRasterBandCollection
        Function Item(ByVal Index As Integer) As IRasterBand
    End Interface

    ''' <summary>The one band of an in-memory raster: its statistics (of the cells that hold data, NoData
    ''' left out) and its raster. It has no attribute table: it is not a table.</summary>
    Public Class RasterBand
        Implements IRasterBand
        Private ReadOnly mRaster As ESRI.ArcGIS.Geodatabase.MemRaster
        Friend Sub New(ByVal raster As ESRI.ArcGIS.Geodatabase.MemRaster)
            mRaster = raster
        End Sub
        Public ReadOnly Property Statistics As IRasterStatistics Implements IRasterBand.Statistics
            Get
                Return New RasterStatistics(mRaster)
            End Get
        End Property
        Public ReadOnly Property RasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset Implements IRasterBand.RasterDataset
            Get
                Return mRaster
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster
    Public Interface IRasterStatistics
        ReadOnly Property IsValid As Boolean
        ReadOnly Property Minimum As Double
        ReadOnly Property Maximum As Double
        ReadOnly Property Mean As Double
        ReadOnly Property StandardDeviation As Double
        Sub Recalculate()
    End Interface

    ''' <summary>The statistics of a raster's cells that hold data.</summary>
    Public Class RasterStatistics
        Implements IRasterStatistics
        Private ReadOnly mRaster As ESRI.ArcGIS.Geodatabase.MemRaster
        Private mMin, mMax, mMean, mStd As Double
        Private mValid As Boolean
        Public Sub New(ByVal raster As ESRI.ArcGIS.Geodatabase.MemRaster)
            mRaster = raster
            Recalculate()
        End Sub
        Public Sub Recalculate() Implements IRasterStatistics.Recalculate
            Dim vals As List(Of Double) = mRaster.Values.Cast(Of Double)().Where(Function(v) Not Double.IsNaN(v)).ToList()
            mValid = vals.Count > 0
            If Not mValid Then Return
            mMin = vals.Min() : mMax = vals.Max() : mMean = vals.Average()
            mStd = Math.Sqrt(vals.Sum(Function(v) (v - mMean) * (v - mMean)) / vals.Count)
        End Sub
        Public ReadOnly Property IsValid As Boolean Implements IRasterStatistics.IsValid
            Get
                Return mValid
            End Get
        End Property
        Public ReadOnly Property Minimum As Double Implements IRasterStatistics.Minimum
            Get
                Return mMin
            End Get
        End Property
        Public ReadOnly Property Maximum As Double Implements IRasterStatistics.Maximum
            Get
                Return mMax
            End Get
        End Property
        Public ReadOnly Property Mean As Double Implements IRasterStatistics.Mean
            Get
                Return mMean
            End Get
        End Property
        Public ReadOnly Property StandardDeviation As Double Implements IRasterStatistics.StandardDeviation
            Get
                Return mStd
            End Get
        End Property
    End Class
End Namespace

' Part of the ArcObjects stand-in (README: stubs): multipoints, polylines and polygons, their parts
' (paths and rings) and the topological, relational and proximity operators, which are handed on to
' NetTopologySuite.
Imports NTS = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Imitates ArcObjects geometry shapes: multipoints, lines, paths, rings, polylines and
    ''' polygons keep their vertices as lists of points, and a geometry bag keeps a list of
    ''' geometries. The topological, relational and proximity operators in ShapeBase convert the
    ''' shape and its argument to NetTopologySuite geometries with ToNts and run the
    ''' NetTopologySuite operation. Where a shape comes back, FromNts turns it into a shape of this
    ''' namespace at a chosen dimension.
    ''' </summary>
    Public Enum esriGeometryDimension
        esriGeometryNoDimension = -1
        esriGeometry0Dimension = 0
        esriGeometry1Dimension = 1
        esriGeometry2Dimension = 2
        esriGeometry25Dimension = 3
        esriGeometry3Dimension = 4
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
        esriExtendTangentAtFrom = 1
        esriExtendTangentAtTo = 16
        esriExtendTangents = 17
    End Enum

    Public Interface IClone
        Function Clone() As IClone
    End Interface

    Public Interface IZAware
        Property ZAware As Boolean
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub AddPointCollection(ByVal newPoints As IPointCollection)
        Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint)
        Sub RemovePoints(ByVal Index As Integer, ByVal Count As Integer)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub RemoveGeometries(ByVal Index As Integer, ByVal Count As Integer)
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        Property FromPoint As IPoint
        Property ToPoint As IPoint
        ReadOnly Property IsClosed As Boolean
        Sub QueryFromPoint(ByVal from As IPoint)
        Sub QueryToPoint(ByVal toPoint As IPoint)
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint)
        Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef DistanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
        Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve)
        Sub ReverseOrientation()
    End Interface

    Public Interface ISegment
        Inherits ICurve
    End Interface
    Public Interface ILine
        Inherits ISegment
        Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint)
    End Interface
    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(ByVal Index As Integer) As ISegment
        Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
    End Interface
    Public Interface IPolyline
        Inherits IPolycurve
    End Interface
    Public Interface IPath
        Inherits ICurve
    End Interface
    Public Interface IRing
        Inherits IPath
        Sub Close()
    End Interface
    Public Interface IPolygon
        Inherits IPolycurve
        Sub Close()
        ReadOnly Property ExteriorRingCount As Integer
    End Interface
    Public Interface IMultipoint
        Inherits IGeometry
    End Interface
    Public Interface IGeometryBag
        Inherits IGeometry
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
        ReadOnly Property LabelPoint As IPoint
    End Interface

    Public Interface ITopologicalOperator
        Sub Simplify()
        ReadOnly Property IsSimple As Boolean
        Function Buffer(ByVal distance As Double) As IGeometry
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Function Union(ByVal other As IGeometry) As IGeometry
        Function Difference(ByVal other As IGeometry) As IGeometry
        Function ConvexHull() As IGeometry
        ReadOnly Property Boundary As IGeometry
        Sub ConstructUnion(ByVal geometries As IEnumGeometry)
    End Interface
    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
        WriteOnly Property IsKnownSimple_2 As Boolean
        Property IsKnownSimple As Boolean
    End Interface
    Public Interface ITopologicalOperator3
        Inherits ITopologicalOperator2
    End Interface

    Public Interface IEnumGeometry
        Function [Next]() As IGeometry
        Sub Reset()
    End Interface

    Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
        Function Within(ByVal other As IGeometry) As Boolean
        Function Touches(ByVal other As IGeometry) As Boolean
        Function Crosses(ByVal other As IGeometry) As Boolean
        Function Overlaps(ByVal other As IGeometry) As Boolean
        Function Disjoint(ByVal other As IGeometry) As Boolean
        Function Equals(ByVal other As IGeometry) As Boolean
    End Interface

    Public Interface IProximityOperator
        Function ReturnDistance(ByVal other As IGeometry) As Double
        Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint
    End Interface

    ''' <summary>Conversions between the stand-in's geometries and NetTopologySuite's.</summary>
    Friend Module NtsConvert
        Friend ReadOnly Factory As New NTS.GeometryFactory()

        Friend Function Coord(ByVal p As IPoint) As NTS.Coordinate
            Return New NTS.CoordinateZ(p.X, p.Y, p.Z)
        End Function
        Friend Function NewPoint(ByVal c As NTS.Coordinate, ByVal sr As ISpatialReference) As Point
            Dim p As New Point With {.X = c.X, .Y = c.Y, .SpatialReference = sr}
            If Not Double.IsNaN(c.Z) Then p.Z = c.Z
            Return p
        End Function

        Friend Function ToNts(ByVal g As IGeometry) As NTS.Geometry
            If g Is Nothing OrElse g.IsEmpty Then Return NTS.GeometryCollection.Empty
            Select Case True
                Case TypeOf g Is IPoint
                    Return Factory.CreatePoint(Coord(CType(g, IPoint)))
                Case TypeOf g Is IEnvelope
                    Dim e As IEnvelope = CType(g, IEnvelope)
                    Return Factory.ToGeometry(New NTS.Envelope(e.XMin, e.XMax, e.YMin, e.YMax))
                Case TypeOf g Is Multipoint
                    Return Factory.CreateMultiPoint(CType(g, Multipoint).Points.Select(Function(p) Factory.CreatePoint(Coord(p))).ToArray())
                Case TypeOf g Is Polygon
                    Return PolygonToNts(CType(g, Polygon))
                Case TypeOf g Is PartGeometry
                    Dim parts As List(Of List(Of IPoint)) = CType(g, PartGeometry).Parts
                    Dim lines As NTS.LineString() = parts.Where(Function(p) p.Count >= 2).Select(Function(p) Factory.CreateLineString(p.Select(AddressOf Coord).ToArray())).ToArray()
                    If lines.Length = 1 Then Return lines(0)
                    Return Factory.CreateMultiLineString(lines)
                Case TypeOf g Is GeometryBag
                    Return Factory.BuildGeometry(CType(g, GeometryBag).Items.Select(AddressOf ToNts).ToList())
            End Select
            Throw New NotSupportedException("geometry " & g.GeometryType.ToString)
        End Function

        ''' <summary>Rings to polygons: each clockwise ring is an outer ring, each counter-clockwise
        ''' ring a hole of the outer ring that holds it.</summary>
        Private Function PolygonToNts(ByVal pg As Polygon) As NTS.Geometry
            Dim shells As New List(Of NTS.LinearRing), holes As New List(Of NTS.LinearRing)
            For Each part As List(Of IPoint) In pg.Parts
                If part.Count < 3 Then Continue For
                Dim cs As List(Of NTS.Coordinate) = part.Select(AddressOf Coord).ToList()
                If Not cs(0).Equals2D(cs(cs.Count - 1)) Then cs.Add(cs(0).Copy())
                If cs.Count < 4 Then Continue For
                Dim ring As NTS.LinearRing = Factory.CreateLinearRing(cs.ToArray())
                If NetTopologySuite.Algorithm.Orientation.IsCCW(ring.CoordinateSequence) Then holes.Add(ring) Else shells.Add(ring)
            Next
            If shells.Count = 0 AndAlso holes.Count > 0 Then shells.AddRange(holes) : holes.Clear()
            Dim polys As New List(Of NTS.Polygon)
            For Each s As NTS.LinearRing In shells
                Dim sp As NTS.Polygon = Factory.CreatePolygon(s)
                Dim mine As NTS.LinearRing() = holes.Where(Function(h) sp.Contains(Factory.CreatePoint(h.Coordinate))).ToArray()
                polys.Add(Factory.CreatePolygon(s, mine))
            Next
            If polys.Count = 1 Then Return polys(0)
            Return Factory.CreateMultiPolygon(polys.ToArray())
        End Function

        ''' <summary>An NTS geometry as the stand-in geometry of the given dimension (0 points, 1 lines, 2 areas).</summary>
        Friend Function FromNts(ByVal g As NTS.Geometry, ByVal dimension As Integer, ByVal sr As ISpatialReference) As IGeometry
            Select Case dimension
                Case 0
                    Dim mp As New Multipoint With {.SpatialReference = sr}
                    For i As Integer = 0 To g.NumGeometries - 1
                        Dim gi As NTS.Geometry = g.GetGeometryN(i)
                        If TypeOf gi Is NTS.Point AndAlso Not gi.IsEmpty Then mp.Points.Add(NewPoint(gi.Coordinate, sr))
                    Next
                    If mp.Points.Count = 1 AndAlso TypeOf g Is NTS.Point Then Return mp.Points(0)
                    Return mp
                Case 1
                    Dim pl As New Polyline With {.SpatialReference = sr}
                    For i As Integer = 0 To g.NumGeometries - 1
                        Dim gi As NTS.Geometry = g.GetGeometryN(i)
                        If TypeOf gi Is NTS.LineString Then
                            pl.Parts.Add(gi.Coordinates.Select(Function(c) CType(NewPoint(c, sr), IPoint)).ToList())
                        ElseIf TypeOf gi Is NTS.Polygon Then
                            For Each r As NTS.LineString In RingsOf(CType(gi, NTS.Polygon))
                                pl.Parts.Add(r.Coordinates.Select(Function(c) CType(NewPoint(c, sr), IPoint)).ToList())
                            Next
                        End If
                    Next
                    Return pl
                Case Else
                    Dim pg As New Polygon With {.SpatialReference = sr}
                    For i As Integer = 0 To g.NumGeometries - 1
                        Dim gi As NTS.Polygon = TryCast(g.GetGeometryN(i), NTS.Polygon)
                        If gi Is Nothing OrElse gi.IsEmpty Then Continue For
                        ' Outer rings clockwise, holes counter-clockwise, as in a geodatabase.
                        Dim shell As NTS.Coordinate() = gi.Shell.Coordinates
                        If NetTopologySuite.Algorithm.Orientation.IsCCW(gi.Shell.CoordinateSequence) Then shell = shell.Reverse().ToArray()
                        pg.Parts.Add(shell.Select(Function(c) CType(NewPoint(c, sr), IPoint)).ToList())
                        For Each h As NTS.LinearRing In gi.Holes
                            Dim hc As NTS.Coordinate() = h.Coordinates
                            If Not NetTopologySuite.Algorithm.Orientation.IsCCW(h.CoordinateSequence) Then hc = hc.Reverse().ToArray()
                            pg.Parts.Add(hc.Select(Function(c) CType(NewPoint(c, sr), IPoint)).ToList())
                        Next
                    Next
                    Return pg
            End Select
        End Function

        Private Function RingsOf(ByVal p As NTS.Polygon) As IEnumerable(Of NTS.LineString)
            Return {CType(p.Shell, NTS.LineString)}.Concat(p.Holes)
        End Function

        Friend Function DimensionOf(ByVal g As IGeometry) As Integer
            Select Case g.GeometryType
                Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint : Return 0
                Case esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPath, esriGeometryType.esriGeometryLine : Return 1
                Case Else : Return 2
            End Select
        End Function
    End Module

    ''' <summary>The operators every shape hands on to NetTopologySuite.</summary>
    Public MustInherit Class ShapeBase
        Inherits GeometryBase
        Implements ITopologicalOperator3, IRelationalOperator, IProximityOperator, IClone, IZAware
        Private mZAware As Boolean

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim e As New Envelope With {.SpatialReference = SpatialReference}
                If IsEmpty Then Return e
                Dim ne As NTS.Envelope = ToNts(Me).EnvelopeInternal
                e.PutCoords(ne.MinX, ne.MinY, ne.MaxX, ne.MaxY)
                Return e
            End Get
        End Property
        Public Property ZAware As Boolean Implements IZAware.ZAware
            Get
                Return mZAware
            End Get
            Set(ByVal value As Boolean)
                mZAware = value
            End Set
        End Property
        Public MustOverride Function Clone() As IClone Implements IClone.Clone

        ''' <summary>
        ''' This body is empty, unlike ArcObjects, where Simplify rewrites the geometry, for example
        ''' by reorienting polygon rings or removing self-intersections; here every shape keeps its
        ''' vertices exactly as they were added.
        ''' </summary>
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
        End Sub
        Public ReadOnly Property IsSimple As Boolean Implements ITopologicalOperator.IsSimple
            Get
                Return ToNts(Me).IsValid
            End Get
        End Property
        ''' <summary>
        ''' The value is ignored in this stub, unlike ArcObjects, where setting IsKnownSimple_2 sets
        ''' the flag that IsKnownSimple reads; here only the IsKnownSimple setter changes that flag.
        ''' </summary>
        Public WriteOnly Property IsKnownSimple_2 As Boolean Implements ITopologicalOperator2.IsKnownSimple_2
            Set(ByVal value As Boolean)
            End Set
        End Property
        ''' <summary>Simplify does not change the stand-in's shapes, so the flag is only kept.</summary>
        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator2.IsKnownSimple
            Get
                Return mKnownSimple
            End Get
            Set(ByVal value As Boolean)
                mKnownSimple = value
            End Set
        End Property
        Private mKnownSimple As Boolean
        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return FromNts(ToNts(Me).Buffer(distance), 2, SpatialReference)
        End Function
        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Return FromNts(ToNts(Me).Intersection(ToNts(other)), Math.Min(2, CInt(resultDimension)), SpatialReference)
        End Function
        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Return FromNts(ToNts(Me).Union(ToNts(other)), DimensionOf(Me), SpatialReference)
        End Function
        Public Function Difference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return FromNts(ToNts(Me).Difference(ToNts(other)), DimensionOf(Me), SpatialReference)
        End Function
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Dim h As NTS.Geometry = ToNts(Me).ConvexHull()
            Return FromNts(h, h.Dimension, SpatialReference)
        End Function
        Public ReadOnly Property Boundary As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Return FromNts(ToNts(Me).Boundary, Math.Max(0, DimensionOf(Me) - 1), SpatialReference)
            End Get
        End Property
        ''' <summary>This geometry becomes the union of the geometries.</summary>
        Public Sub ConstructUnion(ByVal geometries As IEnumGeometry) Implements ITopologicalOperator.ConstructUnion
            Dim all As New List(Of NTS.Geometry)
            geometries.Reset()
            Dim g As IGeometry = geometries.Next
            While g IsNot Nothing
                all.Add(ToNts(g))
                g = geometries.Next
            End While
            Dim u As NTS.Geometry = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(all)
            Assign(FromNts(If(u, NTS.GeometryCollection.Empty), DimensionOf(Me), SpatialReference))
        End Sub
        Protected MustOverride Sub Assign(ByVal g As IGeometry)

        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return ToNts(Me).Covers(ToNts(other))
        End Function
        Public Function Within(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Within
            Return ToNts(other).Covers(ToNts(Me))
        End Function
        Public Function Touches(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Touches
            Return ToNts(Me).Touches(ToNts(other))
        End Function
        Public Function Crosses(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Crosses
            Return ToNts(Me).Crosses(ToNts(other))
        End Function
        Public Function Overlaps(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Overlaps
            Return ToNts(Me).Overlaps(ToNts(other))
        End Function
        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return ToNts(Me).Disjoint(ToNts(other))
        End Function
        Public Function EqualsGeometry(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Equals
            Return ToNts(Me).EqualsTopologically(ToNts(other))
        End Function
        Public Function ReturnDistance(ByVal other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return ToNts(Me).Distance(ToNts(other))
        End Function
        ''' <summary>
        ''' The extension argument is ignored, unlike ArcObjects, which can extend the end segments
        ''' along their tangents; here the nearest point always lies on the shape itself.
        ''' </summary>
        Public Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Dim c As NTS.Coordinate = NetTopologySuite.Operation.Distance.DistanceOp.NearestPoints(ToNts(Me), ToNts(p))(0)
            Return NewPoint(c, SpatialReference)
        End Function
    End Class

    Public Class Multipoint
        Inherits ShapeBase
        Implements IMultipoint, IPointCollection
        Friend ReadOnly Points As New List(Of IPoint)
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property
        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Points.Count = 0
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            Points.Clear()
        End Sub
        Public Overrides Function Clone() As IClone
            Dim m As New Multipoint With {.SpatialReference = SpatialReference, .ZAware = ZAware}
            m.Points.AddRange(Points.Select(Function(p) CType(CType(p, Point).Clone(), IPoint)))
            Return m
        End Function
        Protected Overrides Sub Assign(ByVal g As IGeometry)
            Points.Clear()
            If TypeOf g Is Multipoint Then Points.AddRange(CType(g, Multipoint).Points) Else If TypeOf g Is IPoint Then Points.Add(CType(g, IPoint))
        End Sub
        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points.Count
            End Get
        End Property
        Public ReadOnly Property PointAt(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Points(i)
            End Get
        End Property
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Points.Insert(InsertIndex(Points.Count, before, after), inPoint)
        End Sub
        Public Sub AddPointCollection(ByVal newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i As Integer = 0 To newPoints.PointCount - 1
                Points.Add(newPoints.Point(i))
            Next
        End Sub
        Public Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint) Implements IPointCollection.UpdatePoint
            Points(i) = p
        End Sub
        Public Sub RemovePoints(ByVal Index As Integer, ByVal Count As Integer) Implements IPointCollection.RemovePoints
            Points.RemoveRange(Index, Count)
        End Sub

        ''' <summary>Where AddPoint and AddGeometry put a new item: before the index "before", after the index "after", else last.</summary>
        Friend Shared Function InsertIndex(ByVal count As Integer, ByVal before As Object, ByVal after As Object) As Integer
            If before IsNot Nothing AndAlso Not TypeOf before Is Reflection.Missing Then Return CInt(before)
            If after IsNot Nothing AndAlso Not TypeOf after Is Reflection.Missing Then Return CInt(after) + 1
            Return count
        End Function
    End Class
    Public Class MultipointClass : Inherits Multipoint
    End Class

    ''' <summary>A shape made of parts (paths or rings), each a list of vertices.</summary>
    Partial Public MustInherit Class PartGeometry
        Inherits ShapeBase
        Implements IPointCollection, IGeometryCollection, ICurve, ISegmentCollection
        Friend ReadOnly Parts As New List(Of List(Of IPoint))

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Parts.All(Function(p) p.Count = 0)
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            Parts.Clear()
        End Sub
        Protected MustOverride Function NewOfSameKind() As PartGeometry
        Public Overrides Function Clone() As IClone
            Dim c As PartGeometry = NewOfSameKind()
            c.SpatialReference = SpatialReference : c.ZAware = ZAware
            For Each part As List(Of IPoint) In Parts
                c.Parts.Add(part.Select(Function(p) CType(CType(p, Point).Clone(), IPoint)).ToList())
            Next
            Return c
        End Function
        Protected Overrides Sub Assign(ByVal g As IGeometry)
            Parts.Clear()
            If TypeOf g Is PartGeometry Then Parts.AddRange(CType(g, PartGeometry).Parts)
        End Sub
        Private ReadOnly Property AllPoints As List(Of IPoint)
            Get
                Return Parts.SelectMany(Function(p) p).ToList()
            End Get
        End Property
        Private Function Locate(ByVal i As Integer, ByRef iPart As Integer) As Integer
            For iPart = 0 To Parts.Count - 1
                If i < Parts(iPart).Count Then Return i
                i -= Parts(iPart).Count
            Next
            Throw New ArgumentOutOfRangeException("i")
        End Function

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Parts.Sum(Function(p) p.Count)
            End Get
        End Property
        Public ReadOnly Property PointAt(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return AllPoints(i)
            End Get
        End Property
        ''' <summary>Adds a vertex to the last part (a first part is made when there is none).</summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            If Parts.Count = 0 Then Parts.Add(New List(Of IPoint))
            Dim last As List(Of IPoint) = Parts(Parts.Count - 1)
            last.Insert(Multipoint.InsertIndex(last.Count, before, after), inPoint)
        End Sub
        Public Sub AddPointCollection(ByVal newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i As Integer = 0 To newPoints.PointCount - 1
                AddPoint(newPoints.Point(i))
            Next
        End Sub
        Public Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint) Implements IPointCollection.UpdatePoint
            Dim iPart As Integer
            Dim j As Integer = Locate(i, iPart)
            Parts(iPart)(j) = p
        End Sub
        Public Sub RemovePoints(ByVal Index As Integer, ByVal Count As Integer) Implements IPointCollection.RemovePoints
            For k As Integer = 1 To Count
                Dim iPart As Integer
                Dim j As Integer = Locate(Index, iPart)
                Parts(iPart).RemoveAt(j)
            Next
        End Sub

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Parts.Count
            End Get
        End Property
        Public ReadOnly Property GeometryAt(ByVal Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Dim p As PartGeometry = If(TypeOf Me Is Polygon, CType(New Ring, PartGeometry), New Path)
                p.SpatialReference = SpatialReference
                p.Parts.Add(Parts(Index))
                Return p
            End Get
        End Property
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Dim i As Integer = Multipoint.InsertIndex(Parts.Count, before, after)
            If TypeOf inGeometry Is PartGeometry Then
                Parts.InsertRange(i, CType(inGeometry, PartGeometry).Parts)
            ElseIf TypeOf inGeometry Is IPointCollection Then
                Dim pc As IPointCollection = CType(inGeometry, IPointCollection)
                Parts.Insert(i, Enumerable.Range(0, pc.PointCount).Select(Function(k) pc.Point(k)).ToList())
            End If
        End Sub
        Public Sub RemoveGeometries(ByVal Index As Integer, ByVal Count As Integer) Implements IGeometryCollection.RemoveGeometries
            Parts.RemoveRange(Index, Count)
        End Sub

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return If(IsEmpty, 0, ToNts(Me).Length)
            End Get
        End Property
        Public Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return AllPoints.First()
            End Get
            Set(ByVal value As IPoint)
                ' An empty curve becomes a segment of length 0 at the point.
                If Parts.Count = 0 Then Parts.Add(New List(Of IPoint) From {value, value})
                Parts(0)(0) = value
            End Set
        End Property
        Public Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return AllPoints.Last()
            End Get
            Set(ByVal value As IPoint)
                If Parts.Count = 0 Then Parts.Add(New List(Of IPoint) From {value, value})
                Dim last As List(Of IPoint) = Parts(Parts.Count - 1)
                last(last.Count - 1) = value
            End Set
        End Property
        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Return Parts.All(Function(p) p.Count > 2 AndAlso p(0).X = p(p.Count - 1).X AndAlso p(0).Y = p(p.Count - 1).Y)
            End Get
        End Property
        Public Sub QueryFromPoint(ByVal from As IPoint) Implements ICurve.QueryFromPoint
            from.PutCoords(FromPoint.X, FromPoint.Y) : from.Z = FromPoint.Z
        End Sub
        Public Sub QueryToPoint(ByVal toPoint As IPoint) Implements ICurve.QueryToPoint
            toPoint.PutCoords(Me.ToPoint.X, Me.ToPoint.Y) : toPoint.Z = Me.ToPoint.Z
        End Sub
        ''' <summary>The point at a distance along the curve (the parts taken one after the other).</summary>
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            Dim d As Double = If(asRatio, DistanceAlongCurve * Length, DistanceAlongCurve)
            ' The extension argument is ignored, unlike ArcObjects, which can extrapolate along
            ' the end tangents; here a distance below 0 gives the from point and one beyond Length
            ' gives the to point.
            Dim c As NTS.Coordinate = New NetTopologySuite.LinearReferencing.LengthIndexedLine(ToNts(Me)).ExtractPoint(Math.Max(0, Math.Min(d, Length)))
            outPoint.PutCoords(c.X, c.Y)
            If Not Double.IsNaN(c.Z) Then outPoint.Z = c.Z
        End Sub
        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef DistanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            ' The extension argument is ignored, unlike ArcObjects, which can extend the curve's
            ' ends; here the projected point never lies beyond either end of the curve.
            Dim line As NTS.Geometry = ToNts(Me)
            ' A polygon is measured along its rings.
            If TypeOf line Is NTS.IPolygonal Then line = line.Boundary
            Dim idx As New NetTopologySuite.LinearReferencing.LengthIndexedLine(line)
            Dim d As Double = idx.Project(Coord(inPoint))
            Dim c As NTS.Coordinate = idx.ExtractPoint(d)
            If outPoint IsNot Nothing Then
                outPoint.PutCoords(c.X, c.Y)
                If Not Double.IsNaN(c.Z) Then outPoint.Z = c.Z
            End If
            DistanceAlongCurve = If(asRatio AndAlso line.Length > 0, d / line.Length, d)
            distanceFromCurve = c.Distance(Coord(inPoint))
            ' Right of the curve: the point is clockwise from the curve's direction at that place.
            Dim ahead As NTS.Coordinate = idx.ExtractPoint(Math.Min(line.Length, d + line.Length / 1000000.0 + 0.000000001))
            Dim behind As NTS.Coordinate = idx.ExtractPoint(Math.Max(0, d - line.Length / 1000000.0 - 0.000000001))
            bRightSide = NetTopologySuite.Algorithm.Orientation.Index(behind, ahead, Coord(inPoint)) = NetTopologySuite.Algorithm.OrientationIndex.Clockwise
        End Sub
        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            Dim len As Double = Length
            If asRatio Then fromDistance *= len : toDistance *= len
            Dim g As NTS.Geometry = New NetTopologySuite.LinearReferencing.LengthIndexedLine(ToNts(Me)).ExtractLine(fromDistance, toDistance)
            outSubcurve = CType(FromNts(g, 1, SpatialReference), ICurve)
        End Sub
        Public Sub ReverseOrientation() Implements ICurve.ReverseOrientation
            Parts.Reverse()
            For Each p As List(Of IPoint) In Parts
                p.Reverse()
            Next
        End Sub
    End Class

    Partial Public MustInherit Class PartGeometry
        ''' <summary>The segments of all parts, each as a two-point Line.</summary>
        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return Parts.Sum(Function(p) Math.Max(0, p.Count - 1))
            End Get
        End Property
        Public ReadOnly Property Segment(ByVal Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                For Each p As List(Of IPoint) In Parts
                    If Index < p.Count - 1 Then
                        Dim l As New Line With {.SpatialReference = SpatialReference}
                        l.PutCoords(p(Index), p(Index + 1))
                        Return l
                    End If
                    Index -= Math.Max(0, p.Count - 1)
                Next
                Throw New ArgumentOutOfRangeException("Index")
            End Get
        End Property
        ''' <summary>Adds a segment at the start of the first part (before = 0) or at the end of the
        ''' last; the end point it shares with the part is not repeated.</summary>
        Public Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            If Parts.Count = 0 Then Parts.Add(New List(Of IPoint))
            Dim a As IPoint = inSegment.FromPoint, b As IPoint = inSegment.ToPoint
            ' Only before = 0 is honoured; any other before index, and any after index, is ignored
            ' and the segment is appended to the last part, unlike ArcObjects, which inserts the
            ' segment at the given index.
            If before IsNot Nothing AndAlso CInt(before) = 0 Then
                Dim first As List(Of IPoint) = Parts(0)
                If first.Count = 0 OrElse Not SameXY(first(0), b) Then first.Insert(0, b)
                first.Insert(0, a)
            Else
                Dim last As List(Of IPoint) = Parts(Parts.Count - 1)
                If last.Count = 0 OrElse Not SameXY(last(last.Count - 1), a) Then last.Add(a)
                last.Add(b)
            End If
        End Sub
        Private Shared Function SameXY(ByVal p As IPoint, ByVal q As IPoint) As Boolean
            Return p.X = q.X AndAlso p.Y = q.Y
        End Function
    End Class

    ''' <summary>A straight segment between two points.</summary>
    Public Class Line
        Inherits PartGeometry
        Implements ILine
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property
        Protected Overrides Function NewOfSameKind() As PartGeometry
            Return New Line
        End Function
        Public Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint) Implements ILine.PutCoords
            Parts.Clear()
            Parts.Add(New List(Of IPoint) From {CType(CType(from, Point).Clone(), IPoint), CType(CType([to], Point).Clone(), IPoint)})
        End Sub
    End Class
    Public Class LineClass : Inherits Line
    End Class

    Public Class Polyline
        Inherits PartGeometry
        Implements IPolyline
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
        Protected Overrides Function NewOfSameKind() As PartGeometry
            Return New Polyline
        End Function
    End Class
    Public Class PolylineClass : Inherits Polyline
    End Class

    Friend Class Path
        Inherits PartGeometry
        Implements IPath
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property
        Protected Overrides Function NewOfSameKind() As PartGeometry
            Return New Path
        End Function
    End Class

    Friend Class Ring
        Inherits PartGeometry
        Implements IRing
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property
        Protected Overrides Function NewOfSameKind() As PartGeometry
            Return New Ring
        End Function
        Public Sub Close() Implements IRing.Close
            CloseParts(Me)
        End Sub
        Friend Shared Sub CloseParts(ByVal g As PartGeometry)
            For Each p As List(Of IPoint) In g.Parts
                If p.Count > 0 AndAlso (p(0).X <> p(p.Count - 1).X OrElse p(0).Y <> p(p.Count - 1).Y) Then p.Add(CType(CType(p(0), Point).Clone(), IPoint))
            Next
        End Sub
    End Class

    Public Class Polygon
        Inherits PartGeometry
        Implements IPolygon, IArea
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property
        Protected Overrides Function NewOfSameKind() As PartGeometry
            Return New Polygon
        End Function
        Public Sub Close() Implements IPolygon.Close
            Ring.CloseParts(Me)
        End Sub
        Public ReadOnly Property ExteriorRingCount As Integer Implements IPolygon.ExteriorRingCount
            Get
                Return ToNts(Me).NumGeometries
            End Get
        End Property
        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return If(IsEmpty, 0, ToNts(Me).Area)
            End Get
        End Property
        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return NewPoint(ToNts(Me).Centroid.Coordinate, SpatialReference)
            End Get
        End Property
        Public ReadOnly Property LabelPoint As IPoint Implements IArea.LabelPoint
            Get
                Return NewPoint(ToNts(Me).InteriorPoint.Coordinate, SpatialReference)
            End Get
        End Property
    End Class
    Public Class PolygonClass : Inherits Polygon
    End Class

    Public Class GeometryBag
        Inherits GeometryBase
        Implements IGeometryBag, IGeometryCollection, IEnumGeometry
        Friend ReadOnly Items As New List(Of IGeometry)
        Private mPos As Integer
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryBag
            End Get
        End Property
        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim e As New Envelope With {.SpatialReference = SpatialReference}
                For Each g As IGeometry In Items
                    e.Union(g.Envelope)
                Next
                Return e
            End Get
        End Property
        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Items.Count = 0
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            Items.Clear()
        End Sub
        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Items.Count
            End Get
        End Property
        Public ReadOnly Property GeometryAt(ByVal Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Items(Index)
            End Get
        End Property
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Items.Insert(Multipoint.InsertIndex(Items.Count, before, after), inGeometry)
        End Sub
        Public Sub RemoveGeometries(ByVal Index As Integer, ByVal Count As Integer) Implements IGeometryCollection.RemoveGeometries
            Items.RemoveRange(Index, Count)
        End Sub
        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If mPos >= Items.Count Then Return Nothing
            mPos += 1
            Return Items(mPos - 1)
        End Function
        Public Sub Reset() Implements IEnumGeometry.Reset
            mPos = 0
        End Sub
    End Class
    Public Class GeometryBagClass : Inherits GeometryBag
    End Class

End Namespace

' Stand-in for ESRI.ArcGIS.Geometry, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs). Geometries are held in memory.
Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryAny = 7
        esriGeometryLine = 13
        esriGeometryCircularArc = 14
        esriGeometryBezier3Curve = 15
        esriGeometryEllipticArc = 16
        esriGeometryRay = 22
        esriGeometryRing = 11
        esriGeometryBag = 17
    End Enum

    Public Interface ISpatialReference
        Property Name As String
        ReadOnly Property FactoryCode As Integer
        ''' <summary>The unit of Z values; Nothing when it is not set.</summary>
        Property ZCoordinateUnit As ILinearUnit
        Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double)
        Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double)
        Sub SetDomain(ByVal XMin As Double, ByVal XMax As Double, ByVal YMin As Double, ByVal YMax As Double)
        Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double)
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference
    End Interface
    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As ILinearUnit
    End Interface
    Public Interface IProjectedCoordinateSystem2
        Inherits IProjectedCoordinateSystem
    End Interface
    Public Interface IProjectedCoordinateSystem3
        Inherits IProjectedCoordinateSystem2
    End Interface
    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As IAngularUnit
    End Interface
    Public Interface IGeographicCoordinateSystem2
        Inherits IGeographicCoordinateSystem
    End Interface

    Public Interface IUnit
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
    End Interface
    Public Interface ILinearUnit
        Inherits IUnit
        ReadOnly Property MetersPerUnit As Double
        ''' <summary>Meters per unit, as MetersPerUnit.</summary>
        ReadOnly Property ConversionFactor As Double
    End Interface
    Public Interface IAngularUnit
        Inherits IUnit
        ReadOnly Property RadiansPerUnit As Double
        ''' <summary>Radians per unit, as RadiansPerUnit.</summary>
        ReadOnly Property ConversionFactor As Double
    End Interface

    ''' <summary>A length unit known by its name and its size in meters.</summary>
    Public Class LinearUnit
        Implements ILinearUnit
        Private ReadOnly mName As String, mMeters As Double, mCode As Integer
        Public Sub New(ByVal sName As String, ByVal dMetersPerUnit As Double, Optional ByVal iCode As Integer = 0)
            mName = sName : mMeters = dMetersPerUnit : mCode = iCode
        End Sub
        Public ReadOnly Property Name As String Implements IUnit.Name
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property FactoryCode As Integer Implements IUnit.FactoryCode
            Get
                Return mCode
            End Get
        End Property
        Public ReadOnly Property MetersPerUnit As Double Implements ILinearUnit.MetersPerUnit, ILinearUnit.ConversionFactor
            Get
                Return mMeters
            End Get
        End Property
    End Class

    ''' <summary>An angle unit known by its name and its size in radians.</summary>
    Public Class AngularUnit
        Implements IAngularUnit
        Private ReadOnly mName As String, mRadians As Double, mCode As Integer
        Public Sub New(ByVal sName As String, ByVal dRadiansPerUnit As Double, Optional ByVal iCode As Integer = 0)
            mName = sName : mRadians = dRadiansPerUnit : mCode = iCode
        End Sub
        Public ReadOnly Property Name As String Implements IUnit.Name
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property FactoryCode As Integer Implements IUnit.FactoryCode
            Get
                Return mCode
            End Get
        End Property
        Public ReadOnly Property RadiansPerUnit As Double Implements IAngularUnit.RadiansPerUnit, IAngularUnit.ConversionFactor
            Get
                Return mRadians
            End Get
        End Property
    End Class

    ''' <summary>What every coordinate system keeps: its name, its XY grid (false origin and units
    ''' per map unit) and its Z unit. Coordinates are not transformed here.</summary>
    Public MustInherit Class SpatialReferenceBase
        Implements ISpatialReference
        Private mName As String = "Unknown"
        Private mCode As Integer
        Private mFalseX As Double = -100000, mFalseY As Double = -100000, mXYUnits As Double = 10000
        Private mZUnit As ILinearUnit
        Public Property Name As String Implements ISpatialReference.Name
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property
        ''' <summary>
        ''' The backing field mCode is never assigned anywhere in this class, so FactoryCode is
        ''' always 0 in this stub, whereas an ArcObjects spatial reference created from a well-known
        ''' system reports that system's factory code.
        ''' </summary>
        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
            Get
                Return mCode
            End Get
        End Property
        Public Property ZCoordinateUnit As ILinearUnit Implements ISpatialReference.ZCoordinateUnit
            Get
                Return mZUnit
            End Get
            Set(ByVal value As ILinearUnit)
                mZUnit = value
            End Set
        End Property
        Public Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double) Implements ISpatialReference.GetFalseOriginAndUnits
            falseX = mFalseX : falseY = mFalseY : xyUnits = mXYUnits
        End Sub
        Public Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double) Implements ISpatialReference.SetFalseOriginAndUnits
            mFalseX = falseX : mFalseY = falseY : mXYUnits = xyUnits
        End Sub
        ''' <summary>The XY domain: its lower-left corner is the false origin; the units keep the
        ''' precision asked for by SetFalseOriginAndUnits.</summary>
        Public Sub SetDomain(ByVal XMin As Double, ByVal XMax As Double, ByVal YMin As Double, ByVal YMax As Double) Implements ISpatialReference.SetDomain
            mFalseX = XMin : mFalseY = YMin
            mDomainXMax = XMax : mDomainYMax = YMax
        End Sub
        Public Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double) Implements ISpatialReference.GetDomain
            XMin = mFalseX : YMin = mFalseY
            XMax = If(Double.IsNaN(mDomainXMax), mFalseX + 900719925474.0992, mDomainXMax)
            YMax = If(Double.IsNaN(mDomainYMax), mFalseY + 900719925474.0992, mDomainYMax)
        End Sub
        Private mDomainXMax As Double = Double.NaN, mDomainYMax As Double = Double.NaN
    End Class

    ''' <summary>A coordinate system known by its name; coordinates are not transformed here.</summary>
    Public Class UnknownCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IUnknownCoordinateSystem
    End Class
    Public Class UnknownCoordinateSystemClass : Inherits UnknownCoordinateSystem
    End Class

    ''' <summary>A projected coordinate system in a length unit (meters unless given).</summary>
    Public Class ProjectedCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IProjectedCoordinateSystem3
        Private ReadOnly mUnit As ILinearUnit
        Public Sub New()
            Me.New(New LinearUnit("Meter", 1, 9001))
        End Sub
        Public Sub New(ByVal unit As ILinearUnit)
            mUnit = unit
        End Sub
        Public ReadOnly Property CoordinateUnit As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
            Get
                Return mUnit
            End Get
        End Property
    End Class

    ''' <summary>A geographic coordinate system in degrees.</summary>
    Public Class GeographicCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IGeographicCoordinateSystem2
        Private ReadOnly mUnit As IAngularUnit = New AngularUnit("Degree", Math.PI / 180, 9102)
        Public ReadOnly Property CoordinateUnit As IAngularUnit Implements IGeographicCoordinateSystem.CoordinateUnit
            Get
                Return mUnit
            End Get
        End Property
    End Class

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property IsEmpty As Boolean
        Sub SetEmpty()
        Property SpatialReference As ISpatialReference
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
        Sub Union(ByVal inEnvelope As IEnvelope)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
        Property M As Double
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
        Sub QueryCoords(ByRef X As Double, ByRef Y As Double)
    End Interface

    ''' <summary>What every geometry of the stand-in shares: its spatial reference.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry
        Private mSR As ISpatialReference
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public MustOverride Sub SetEmpty() Implements IGeometry.SetEmpty
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return mSR
            End Get
            Set(ByVal value As ISpatialReference)
                mSR = value
            End Set
        End Property
        ''' <summary>No projection engine here: the geometry takes the new reference, coordinates stay.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            ' ArcObjects' Project transforms the coordinates into the new system. Here the X and Y
            ' values are left as they were, so code that depends on reprojection gets the old
            ' numbers labelled with the new reference.
            mSR = newReferenceSystem
        End Sub
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope
        Private mXMin, mYMin, mXMax, mYMax As Double
        Private mEmpty As Boolean = True

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property
        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim e As New Envelope
                If Not mEmpty Then e.PutCoords(mXMin, mYMin, mXMax, mYMax)
                e.SpatialReference = SpatialReference
                Return e
            End Get
        End Property
        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return mEmpty
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            mEmpty = True
            mXMin = 0 : mYMin = 0 : mXMax = 0 : mYMax = 0
        End Sub
        Public Property XMin As Double Implements IEnvelope.XMin
            Get
                Return mXMin
            End Get
            Set(ByVal value As Double)
                mXMin = value : mEmpty = False
            End Set
        End Property
        Public Property YMin As Double Implements IEnvelope.YMin
            Get
                Return mYMin
            End Get
            Set(ByVal value As Double)
                mYMin = value : mEmpty = False
            End Set
        End Property
        Public Property XMax As Double Implements IEnvelope.XMax
            Get
                Return mXMax
            End Get
            Set(ByVal value As Double)
                mXMax = value : mEmpty = False
            End Set
        End Property
        Public Property YMax As Double Implements IEnvelope.YMax
            Get
                Return mYMax
            End Get
            Set(ByVal value As Double)
                mYMax = value : mEmpty = False
            End Set
        End Property
        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return mXMax - mXMin
            End Get
        End Property
        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return mYMax - mYMin
            End Get
        End Property
        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            mXMin = Math.Min(XMin, XMax) : mXMax = Math.Max(XMin, XMax)
            mYMin = Math.Min(YMin, YMax) : mYMax = Math.Max(YMin, YMax)
            mEmpty = False
        End Sub
        Public Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double) Implements IEnvelope.QueryCoords
            XMin = mXMin : YMin = mYMin : XMax = mXMax : YMax = mYMax
        End Sub
        Public Sub Union(ByVal inEnvelope As IEnvelope) Implements IEnvelope.Union
            If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
            If mEmpty Then
                PutCoords(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.XMax, inEnvelope.YMax)
            Else
                PutCoords(Math.Min(mXMin, inEnvelope.XMin), Math.Min(mYMin, inEnvelope.YMin), Math.Max(mXMax, inEnvelope.XMax), Math.Max(mYMax, inEnvelope.YMax))
            End If
        End Sub
        Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
            If asRatio Then
                dx = Width * (dx - 1) / 2 : dy = Height * (dy - 1) / 2
            End If
            PutCoords(mXMin - dx, mYMin - dy, mXMax + dx, mYMax + dy)
        End Sub
    End Class
    Public Class EnvelopeClass : Inherits Envelope
    End Class

    Public Class Point
        Inherits ShapeBase
        Implements IPoint
        Private mX As Double = Double.NaN, mY As Double = Double.NaN, mZ, mM As Double
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property
        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim e As New Envelope
                If Not IsEmpty Then e.PutCoords(mX, mY, mX, mY)
                e.SpatialReference = SpatialReference
                Return e
            End Get
        End Property
        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(mX) OrElse Double.IsNaN(mY)
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            mX = Double.NaN : mY = Double.NaN
        End Sub
        Public Overrides Function Clone() As IClone
            Return New Point With {.X = mX, .Y = mY, .Z = mZ, .M = mM, .SpatialReference = SpatialReference, .ZAware = ZAware}
        End Function
        Protected Overrides Sub Assign(ByVal g As IGeometry)
            Dim p As IPoint = TryCast(g, IPoint)
            If p Is Nothing Then SetEmpty() Else PutCoords(p.X, p.Y)
        End Sub
        Public Property X As Double Implements IPoint.X
            Get
                Return mX
            End Get
            Set(ByVal value As Double)
                mX = value
            End Set
        End Property
        Public Property Y As Double Implements IPoint.Y
            Get
                Return mY
            End Get
            Set(ByVal value As Double)
                mY = value
            End Set
        End Property
        Public Property Z As Double Implements IPoint.Z
            Get
                Return mZ
            End Get
            Set(ByVal value As Double)
                mZ = value
            End Set
        End Property
        Public Property M As Double Implements IPoint.M
            Get
                Return mM
            End Get
            Set(ByVal value As Double)
                mM = value
            End Set
        End Property
        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            mX = X : mY = Y
        End Sub
        Public Sub QueryCoords(ByRef X As Double, ByRef Y As Double) Implements IPoint.QueryCoords
            X = mX : Y = mY
        End Sub
    End Class
    Public Class PointClass : Inherits Point
    End Class

End Namespace

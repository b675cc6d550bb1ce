' Part of the ArcObjects stand-in (README: stubs): the screen a map view draws on and its display
' transformation between device pixels and map coordinates. The host sets the device frame (its
' map panel) and the visible bounds (the map extent); tools turn mouse positions into map points.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display
    Public Interface IDisplayTransformation
        Property VisibleBounds As IEnvelope
        Property DeviceFrame As tagRECT
        Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint
        Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef x As Integer, ByRef y As Integer)
    End Interface

    Public Interface IScreenDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
    End Interface

    Public Interface IAppDisplay
        ReadOnly Property FocusScreen As IScreenDisplay
    End Interface

    ''' <summary>A linear mapping of the device frame (y downwards) onto the visible bounds (y upwards).</summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation
        Private mBounds As IEnvelope = New Envelope
        Private mFrame As tagRECT
        Public Property VisibleBounds As IEnvelope Implements IDisplayTransformation.VisibleBounds
            Get
                Return mBounds
            End Get
            Set(ByVal value As IEnvelope)
                mBounds = value
            End Set
        End Property
        Public Property DeviceFrame As tagRECT Implements IDisplayTransformation.DeviceFrame
            Get
                Return mFrame
            End Get
            Set(ByVal value As tagRECT)
                mFrame = value
            End Set
        End Property
        Public Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim p As New Point
            Dim w As Double = Math.Max(1, mFrame.right - mFrame.left), h As Double = Math.Max(1, mFrame.bottom - mFrame.top)
            p.PutCoords(mBounds.XMin + (x - mFrame.left) / w * mBounds.Width, mBounds.YMax - (y - mFrame.top) / h * mBounds.Height)
            p.SpatialReference = mBounds.SpatialReference
            Return p
        End Function
        Public Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef x As Integer, ByRef y As Integer) Implements IDisplayTransformation.FromMapPoint
            Dim w As Double = mFrame.right - mFrame.left, h As Double = mFrame.bottom - mFrame.top
            x = mFrame.left + CInt(If(mBounds.Width = 0, 0, (mapPoint.X - mBounds.XMin) / mBounds.Width * w))
            y = mFrame.top + CInt(If(mBounds.Height = 0, 0, (mBounds.YMax - mapPoint.Y) / mBounds.Height * h))
        End Sub
    End Class

    Public Class ScreenDisplay
        Implements IScreenDisplay
        Private ReadOnly mTransformation As New DisplayTransformation
        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IScreenDisplay.DisplayTransformation
            Get
                Return mTransformation
            End Get
        End Property
    End Class
End Namespace

' Part of the ArcObjects stand-in (README: stubs): the symbols and the cancel tracker of
' ESRI.ArcGIS.Display and the marker element of ESRI.ArcGIS.Carto. Drawing is not rebuilt: symbols
' only keep their settings.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Display
    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSSquare = 1
        esriSMSCross = 2
        esriSMSX = 3
        esriSMSDiamond = 4
    End Enum

    Public Interface ISymbol
    End Interface
    Public Interface IMarkerSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Size As Double
    End Interface
    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriSimpleMarkerStyle
    End Interface
    Public Interface ITextSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Size As Double
    End Interface

    Public Class SimpleMarkerSymbol
        Implements ISimpleMarkerSymbol
        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IMarkerSymbol.Size
        Public Property Style As esriSimpleMarkerStyle = esriSimpleMarkerStyle.esriSMSCircle Implements ISimpleMarkerSymbol.Style
    End Class
    Public Class SimpleMarkerSymbolClass : Inherits SimpleMarkerSymbol
    End Class

    Public Class TextSymbol
        Implements ITextSymbol
        Public Property Color As IColor Implements ITextSymbol.Color
        Public Property Size As Double = 10 Implements ITextSymbol.Size
    End Class
    Public Class TextSymbolClass : Inherits TextSymbol
    End Class

    ''' <summary>Nothing cancels a run here unless Cancel is called.</summary>
    Public Class CancelTracker
        Implements ITrackCancel
        Private mCancelled As Boolean
        Public Sub Cancel() Implements ITrackCancel.Cancel
            mCancelled = True
        End Sub
        Public Function [Continue]() As Boolean Implements ITrackCancel.Continue
            Return Not mCancelled
        End Function
        ''' <summary>
        ''' CancelOnClick and CancelOnKeyPress are only stored in this stub, so no click or key
        ''' press ever cancels and Continue turns false only after Cancel. In ArcObjects, these
        ''' settings let a mouse click or key press cancel the run.
        ''' </summary>
        Public Property CancelOnClick As Boolean Implements ITrackCancel.CancelOnClick
        Public Property CancelOnKeyPress As Boolean Implements ITrackCancel.CancelOnKeyPress
    End Class
    Public Class CancelTrackerClass : Inherits CancelTracker
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Interface IMarkerElement
        Property Symbol As ESRI.ArcGIS.Display.IMarkerSymbol
    End Interface
    ''' <summary>A point graphic with its marker symbol.</summary>
    Public Class MarkerElement
        Inherits ElementBase
        Implements IMarkerElement
        Public Property Symbol As ESRI.ArcGIS.Display.IMarkerSymbol Implements IMarkerElement.Symbol
    End Class
    Public Class MarkerElementClass : Inherits MarkerElement
    End Class
End Namespace

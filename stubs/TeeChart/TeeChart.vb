' Stand-in for the TeeChart chart controls (README: stubs): TeeChart for .NET (Steema.TeeChart) and the
' TeeChart ActiveX (TeeChart, AxTeeChart), with only the members part 005's chart forms call. Each chart
' control draws its pie itself with System.Drawing (Mono's System.Windows.Forms.DataVisualization is not
' implemented: its collections throw NotImplementedException): the header, the sub-header, one slice per
' point and a legend of the points' labels and marks; an export saves that drawing. The look-only
' settings the designer writes (3D aspect, bevels, gradients, fonts, shadows) are kept and not drawn.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

''' <summary>The drawing of a pie chart: titles, slices from the points (label, value) and a legend of marks.</summary>
Friend Module PieDrawing
    Private ReadOnly Colors As Color() = {Color.SteelBlue, Color.OrangeRed, Color.SeaGreen, Color.Gold, Color.MediumPurple, Color.Sienna, Color.HotPink, Color.Gray, Color.Olive, Color.Teal}

    Friend Sub Draw(ByVal g As Graphics, ByVal r As Rectangle, ByVal header As String, ByVal subHeader As String, ByVal points As List(Of KeyValuePair(Of String, Double)), ByVal mark As Func(Of Integer, String))
        g.Clear(Color.White)
        Using f As New Font(FontFamily.GenericSansSerif, 10), fb As New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold)
            g.DrawString(header, fb, Brushes.Black, r.Left + 4, r.Top + 30)
            g.DrawString(subHeader, f, Brushes.Black, r.Left + 4, r.Top + 50)
            Dim total As Double = points.Sum(Function(p) Math.Max(p.Value, 0))
            Dim d As Integer = Math.Max(10, Math.Min(r.Width \ 2, r.Height - 110))
            Dim pie As New Rectangle(r.Left + 10, r.Top + 90, d, d)
            Dim start As Single = -90
            For i As Integer = 0 To points.Count - 1
                Dim sweep As Single = If(total > 0, CSng(360 * Math.Max(points(i).Value, 0) / total), 0)
                Using b As New SolidBrush(Colors(i Mod Colors.Length))
                    g.FillPie(b, pie, start, sweep)
                    g.FillRectangle(b, pie.Right + 20, pie.Top + i * 18, 12, 12)
                End Using
                g.DrawString(points(i).Key & "  " & mark(i), f, Brushes.Black, pie.Right + 36, pie.Top + i * 18 - 2)
                start += sweep
            Next
        End Using
    End Sub

    ''' <summary>Saves the control's drawing in the format (vector and other formats the drawing can't write as PNG).</summary>
    Friend Sub Save(ByVal c As Control, ByVal fileName As String, ByVal format As ImageFormat)
        Using bmp As New Bitmap(Math.Max(c.Width, 1), Math.Max(c.Height, 1)), g As Graphics = Graphics.FromImage(bmp)
            CType(c, IDrawn).DrawOn(g, New Rectangle(0, 0, bmp.Width, bmp.Height))
            bmp.Save(fileName, format)
        End Using
    End Sub
End Module

Friend Interface IDrawn
    Sub DrawOn(ByVal g As Graphics, ByVal r As Rectangle)
End Interface

Namespace Steema.TeeChart
    Public Enum LegendAlignments : Left : Right : Top : Bottom : End Enum
    Public Enum LegendStyles : Auto : Series : Values : LastValues : End Enum
    Public Enum LegendTextStyles : Plain : LeftValue : RightValue : LeftPercent : RightPercent : XValue : End Enum
    Public Enum ControllerButtonSize : [Default] : Small : Large : End Enum

    Public Class Gradient
        Public Property StartColor As Color
        Public Property EndColor As Color
        Public Property Visible As Boolean
    End Class
    Public Class ChartBrush
        Public Property Color As Color
        Public ReadOnly Property Gradient As New Gradient
    End Class
    Public Class ChartFont
        Public Property Bold As Boolean
        Public ReadOnly Property Brush As New ChartBrush
        Public Property Size As Integer
        Public Property SizeFloat As Single
    End Class
    Public Class Bevel
        Public Property Inner As Drawing.BevelStyles
        Public Property Outer As Drawing.BevelStyles
    End Class
    Public Class Shadow
        Public Property Visible As Boolean
        Public Property Height As Integer
        Public Property Width As Integer
    End Class
    Public Class ChartPen
        Public Property Visible As Boolean
    End Class

    ''' <summary>A header, sub-header or legend title: its text (Lines joined by line breaks).</summary>
    Public Class Title
        Public ReadOnly Property Bevel As New Bevel
        Public ReadOnly Property Brush As New ChartBrush
        Public ReadOnly Property Font As New ChartFont
        Public ReadOnly Property Shadow As New Shadow
        Public Property Transparent As Boolean
        Public Property AdjustFrame As Boolean
        Public Property Alignment As StringAlignment
        Public Property Color As Color
        Public Property Text As String = ""
        Public Property Visible As Boolean = True
        Public ReadOnly Property Gradient As Gradient
            Get
                Return Brush.Gradient
            End Get
        End Property
        Public Property Lines As String()
            Get
                Return Text.Split(ControlChars.Lf)
            End Get
            Set(ByVal value As String())
                Text = String.Join(vbLf, value)
            End Set
        End Property
    End Class

    Public Class Legend
        Public Property Alignment As LegendAlignments
        Public ReadOnly Property Brush As New ChartBrush
        Public Property LegendStyle As LegendStyles
        Public Property TextStyle As LegendTextStyles
        Public ReadOnly Property Title As New Title
    End Class
    Public Class ChartPanel
        Public ReadOnly Property Brush As New ChartBrush
        Public Property MarginTop As Double
        Public Property Color As Color
    End Class
    Public Class Aspect
        Public Property Chart3DPercent As Integer
        Public Property Elevation As Integer
        Public Property ElevationFloat As Double
        Public Property Orthogonal As Boolean
        Public Property Perspective As Integer
        Public Property Rotation As Integer
        Public Property RotationFloat As Double
        Public Property View3D As Boolean
        Public Property ZOffset As Double
        Public Property Zoom As Integer
        Public Property ZoomFloat As Double
    End Class
    Public Class Axis
        Public Property Visible As Boolean = True
    End Class
    Public Class Axes
        Public ReadOnly Property Left As New Axis
    End Class
    Public Class SeriesCollection
        Inherits List(Of Styles.Series)
    End Class
    Public Class ToolsCollection
        Inherits List(Of Tools.Tool)
    End Class

    ''' <summary>The chart control: draws its first series as a pie under the header and sub-header.</summary>
    Public Class TChart
        Inherits UserControl
        Implements IDrawn
        Public ReadOnly Property Aspect As New Aspect
        Public ReadOnly Property Axes As New Axes
        Public ReadOnly Property Header As New Title
        Public ReadOnly Property SubHeader As New Title
        Public ReadOnly Property Legend As New Legend
        Public ReadOnly Property Panel As New ChartPanel
        Public ReadOnly Property Series As New SeriesCollection
        Public ReadOnly Property Tools As New ToolsCollection
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            DrawOn(e.Graphics, ClientRectangle)
        End Sub
        Private Sub DrawOn(ByVal g As Graphics, ByVal r As Rectangle) Implements IDrawn.DrawOn
            If Series.Count = 0 Then Return
            ' Only the first series is drawn, and always as a pie. Header.Visible, the legend
            ' settings and the axes are not used. TeeChart instead draws every series in its own
            ' style and hides a title whose Visible is False.
            PieDrawing.Draw(g, r, Header.Text, If(SubHeader.Visible, SubHeader.Text, ""), Series(0).Points, AddressOf Series(0).Mark)
        End Sub
    End Class

    Public Class ChartController
        Inherits Control
        Public Property ButtonSize As ControllerButtonSize
        Public Property Chart As TChart
        Public Property LabelValues As Boolean
    End Class
End Namespace

Namespace Steema.TeeChart.Drawing
    Public Enum BevelStyles : None : Lowered : Raised : End Enum
End Namespace

Namespace Steema.TeeChart.Tools
    Public Class Tool
    End Class
    Public Class DragMarks
        Inherits Tool
    End Class
End Namespace

Namespace Steema.TeeChart.Styles
    Public Enum MarksStyles : Value : Percent : Label : LabelPercent : LabelValue : End Enum
    Public Enum ArrowHeadStyles : None : Line : Solid : End Enum
    Public Enum PointerStyles : Rectangle : Circle : Triangle : End Enum
    Public Enum MultiPies : Automatic : Disabled : End Enum
    Public Enum PieOtherStyles : None : BelowPercent : BelowValue : End Enum
    Public Enum ValueListOrder : None : Ascending : Descending : End Enum

    Public Class Callout
        Public Property ArrowHead As ArrowHeadStyles
        Public Property ArrowHeadSize As Integer
        Public ReadOnly Property Brush As New ChartBrush
        Public Property Distance As Integer
        Public Property Draw3D As Boolean
        Public Property Length As Integer
        Public Property Style As PointerStyles
        Public Property Visible As Boolean
    End Class
    ''' <summary>The marks of a series: their style chooses what each slice's mark shows.</summary>
    Public Class SeriesMarks
        Public Property ArrowLength As Integer
        Public ReadOnly Property Callout As New Callout
        Public Property Style As MarksStyles
    End Class
    Public Class ValueList
        Public Property DataMember As String
        Public Property Order As ValueListOrder
    End Class

    ''' <summary>A series: its points (label, value) in the order added.</summary>
    Public Class Series
        Friend ReadOnly Points As New List(Of KeyValuePair(Of String, Double))
        Public ReadOnly Property Marks As New SeriesMarks
        Public Property PercentFormat As String = "0.##%"
        Public Property Title As String
        Public ReadOnly Property Brush As New ChartBrush
        Public Property Color As Color
        Public ReadOnly Property Pen As New ChartPen
        Public ReadOnly Property Shadow As New Shadow
        Public Property Transparency As Integer
        Public Property LabelMember As String
        Public ReadOnly Property XValues As New ValueList
        Public ReadOnly Property YValues As New ValueList
        Public Sub Clear()
            Points.Clear()
        End Sub
        Public Function Add(ByVal value As Double, ByVal text As String) As Integer
            Points.Add(New KeyValuePair(Of String, Double)(text, value))
            Return Points.Count - 1
        End Function
        ''' <summary>The points as "label=mark", in order (the chart's legend).</summary>
        Public ReadOnly Property LegendItems As String()
            Get
                Return Enumerable.Range(0, Points.Count).Select(Function(i) Points(i).Key & "=" & Mark(i)).ToArray()
            End Get
        End Property
        ''' <summary>A point's mark as the marks' style asks: its value, its share of the total, or its label.</summary>
        Friend Function Mark(ByVal index As Integer) As String
            Select Case Marks.Style
                Case MarksStyles.Percent
                    Dim total As Double = Points.Sum(Function(p) p.Value)
                    Return If(total = 0, "", (Points(index).Value / total).ToString(PercentFormat, Globalization.CultureInfo.InvariantCulture))
                Case MarksStyles.Label : Return Points(index).Key
                ' LabelPercent and LabelValue also fall here and show only the value, unlike
                ' TeeChart, which shows the label together with the percent or the value.
                Case Else : Return Points(index).Value.ToString(Globalization.CultureInfo.InvariantCulture)
            End Select
        End Function
    End Class

    Public Class MarksPie
        Public Property LegSize As Integer
        Public Property VertCenter As Boolean
    End Class
    Public Class PieOtherSlice
        Public Property Color As Color
        Public Property Style As PieOtherStyles
        Public Property Text As String
        Public Property Value As Double
    End Class
    Public Class Pie
        Inherits Series
        Public Property CustomXRadius As Integer
        Public Property CustomYRadius As Integer
        Public ReadOnly Property MarksPie As New MarksPie
        Public Property MultiPie As MultiPies
        Public ReadOnly Property OtherSlice As New PieOtherSlice
        Public Property AutoMarkPosition As Boolean
    End Class
End Namespace

Namespace TeeChart
    ''' <summary>The ActiveX chart's strings: the lines of a title.</summary>
    Public Class IStrings
        Friend ReadOnly Lines As New List(Of String)
        Public Property ControlDefault(ByVal index As Integer) As String
            Get
                Return Lines(index)
            End Get
            Set(ByVal value As String)
                While Lines.Count <= index : Lines.Add("") : End While
                Lines(index) = value
            End Set
        End Property
    End Class
    Public Class ITitles
        Public ReadOnly Property Text As New IStrings
    End Class
    Public Class IPieSeries
        Public Property AutoMarkPosition As Boolean
    End Class
    Public Class ISeries
        Friend ReadOnly Points As New List(Of KeyValuePair(Of String, Double))
        Public ReadOnly Property asPie As New IPieSeries
        Public Sub Clear()
            Points.Clear()
        End Sub
        ''' <summary>Adds a slice; the colour (clTeeColor asks for the default one) is the chart's own.</summary>
        Public Function Add(ByVal value As Double, ByVal label As String, ByVal color As UInteger) As Integer
            ' The color argument is ignored in this stub, and slices take the drawing's palette.
            ' TeeChart paints the slice in the given color unless that color is clTeeColor.
            Points.Add(New KeyValuePair(Of String, Double)(label, value))
            Return Points.Count - 1
        End Function
    End Class
    ''' <summary>One export format: saves the chart's drawing (metafile, PCX, EPS and PDF as PNG).</summary>
    Public Class IExportFormat
        Private ReadOnly mChart As Control
        Private ReadOnly mFormat As ImageFormat
        Friend Sub New(ByVal c As Control, ByVal f As ImageFormat)
            mChart = c
            mFormat = f
        End Sub
        Public Property Enhanced As Boolean
        Public Sub SaveToFile(ByVal fileName As String)
            PieDrawing.Save(mChart, fileName, mFormat)
        End Sub
    End Class
    Public Class IExport
        Friend Sub New(ByVal c As Control)
            asBMP = New IExportFormat(c, ImageFormat.Bmp)
            asJPEG = New IExportFormat(c, ImageFormat.Jpeg)
            ' The metafile, PCX, EPS and PDF exports write a PNG image whatever the file's
            ' extension, unlike TeeChart, which writes each in its own format. Enhanced is
            ' ignored.
            asMetafile = New IExportFormat(c, ImageFormat.Png)
            asGIF = New IExportFormat(c, ImageFormat.Gif)
            asPNG = New IExportFormat(c, ImageFormat.Png)
            asPCX = New IExportFormat(c, ImageFormat.Png)
            asEPS = New IExportFormat(c, ImageFormat.Png)
            asPDF = New IExportFormat(c, ImageFormat.Png)
        End Sub
        Public ReadOnly Property asBMP As IExportFormat
        Public ReadOnly Property asJPEG As IExportFormat
        Public ReadOnly Property asMetafile As IExportFormat
        Public ReadOnly Property asGIF As IExportFormat
        Public ReadOnly Property asPNG As IExportFormat
        Public ReadOnly Property asPCX As IExportFormat
        Public ReadOnly Property asEPS As IExportFormat
        Public ReadOnly Property asPDF As IExportFormat
    End Class
End Namespace

Namespace AxTeeChart
    ''' <summary>The ActiveX chart as a Windows Forms control: one pie series, header and sub-header.</summary>
    Public Class AxTChart
        Inherits UserControl
        Implements System.ComponentModel.ISupportInitialize, IDrawn
        Private ReadOnly mSeries As New TeeChart.ISeries
        Public Sub New()
            Export = New TeeChart.IExport(Me)
        End Sub
        ''' <summary>
        ''' OcxState is only kept, and the settings saved in it are never applied to this chart,
        ''' unlike an AxHost-based control, which loads them.
        ''' </summary>
        Public Property OcxState As AxHost.State
        Public ReadOnly Property Header As New TeeChart.ITitles
        Public ReadOnly Property SubHeader As New TeeChart.ITitles
        Public ReadOnly Property Export As TeeChart.IExport
        Public Function Series(ByVal index As Integer) As TeeChart.ISeries
            ' Any index but 0 throws in this stub, which holds a single series, unlike TeeChart,
            ' whose chart can hold many.
            If index <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Return mSeries
        End Function
        ''' <summary>The chart editor is not rebuilt: a message says so.</summary>
        Public Sub ShowEditor(ByVal page As Integer)
            MessageBox.Show("The chart editor is not available here.", "TeeChart")
        End Sub
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            DrawOn(e.Graphics, ClientRectangle)
        End Sub
        Private Sub DrawOn(ByVal g As Graphics, ByVal r As Rectangle) Implements IDrawn.DrawOn
            PieDrawing.Draw(g, r, String.Join(vbLf, Header.Text.Lines), String.Join(vbLf, SubHeader.Text.Lines), mSeries.Points, Function(i) mSeries.Points(i).Value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub
    End Class
End Namespace

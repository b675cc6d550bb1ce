' Stand-in for the TeeChart chart controls (README: stubs): TeeChart for .NET (Steema.TeeChart) and the
' TeeChart ActiveX (TeeChart, AxTeeChart), with only the members part 005's chart forms call. Each chart
' control holds a System.Windows.Forms.DataVisualization chart: series points, titles and the marks'
' style are handed on to it, and an export saves its image. The look-only settings the designer
' writes (3D aspect, bevels, gradients, fonts, shadows) are kept and not drawn.
Imports System.Drawing
Imports System.Windows.Forms
Imports DV = System.Windows.Forms.DataVisualization.Charting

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

    ''' <summary>A header, sub-header or legend title: its text is the chart title's text.</summary>
    Public Class Title
        Private ReadOnly mTitle As DV.Title
        Friend Sub New(ByVal t As DV.Title)
            mTitle = t
        End Sub
        Public ReadOnly Property Bevel As New Bevel
        Public ReadOnly Property Brush As New ChartBrush
        Public ReadOnly Property Font As New ChartFont
        Public ReadOnly Property Shadow As New Shadow
        Public Property Transparent As Boolean
        Public Property AdjustFrame As Boolean
        Public Property Alignment As StringAlignment
        Public Property Color As Color
        Public ReadOnly Property Gradient As Gradient
            Get
                Return Brush.Gradient
            End Get
        End Property
        Public Property Text As String
            Get
                Return mTitle.Text
            End Get
            Set(ByVal value As String)
                mTitle.Text = value
            End Set
        End Property
        Public Property Lines As String()
            Get
                Return Text.Split(ControlChars.Lf)
            End Get
            Set(ByVal value As String())
                Text = String.Join(vbLf, value)
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return mTitle.Visible
            End Get
            Set(ByVal value As Boolean)
                mTitle.Visible = value
            End Set
        End Property
    End Class

    Public Class Legend
        Public Property Alignment As LegendAlignments
        Public ReadOnly Property Brush As New ChartBrush
        Public Property LegendStyle As LegendStyles
        Public Property TextStyle As LegendTextStyles
        Public ReadOnly Property Title As New Title(New DV.Title)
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
        Private ReadOnly mChart As DV.Chart
        Private ReadOnly mList As New List(Of Styles.Series)
        Friend Sub New(ByVal c As DV.Chart)
            mChart = c
        End Sub
        Public Sub Add(ByVal s As Styles.Series)
            mList.Add(s)
            mChart.Series.Add(s.Points)
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As Styles.Series
            Get
                Return mList(index)
            End Get
        End Property
    End Class
    Public Class ToolsCollection
        Inherits List(Of Tools.Tool)
    End Class

    ''' <summary>The chart control: a DataVisualization chart with a header and a sub-header title.</summary>
    Public Class TChart
        Inherits UserControl
        Private ReadOnly mChart As New DV.Chart With {.Dock = DockStyle.Fill}
        Public Sub New()
            mChart.ChartAreas.Add(New DV.ChartArea("Pie"))
            mChart.Legends.Add(New DV.Legend("Legend"))
            mChart.Titles.Add(New DV.Title)
            mChart.Titles.Add(New DV.Title)
            Controls.Add(mChart)
            Header = New Title(mChart.Titles(0))
            SubHeader = New Title(mChart.Titles(1))
            Series = New SeriesCollection(mChart)
        End Sub
        Public ReadOnly Property Aspect As New Aspect
        Public ReadOnly Property Axes As New Axes
        Public ReadOnly Property Header As Title
        Public ReadOnly Property SubHeader As Title
        Public ReadOnly Property Legend As New Legend
        Public ReadOnly Property Panel As New ChartPanel
        Public ReadOnly Property Series As SeriesCollection
        Public ReadOnly Property Tools As New ToolsCollection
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
    ''' <summary>The marks of a series: their style sets the points' label (value, percent or text).</summary>
    Public Class SeriesMarks
        Private ReadOnly mSeries As Series
        Private mStyle As MarksStyles
        Friend Sub New(ByVal s As Series)
            mSeries = s
        End Sub
        Public Property ArrowLength As Integer
        Public ReadOnly Property Callout As New Callout
        Public Property Style As MarksStyles
            Get
                Return mStyle
            End Get
            Set(ByVal value As MarksStyles)
                mStyle = value
                mSeries.UpdateLabel()
            End Set
        End Property
    End Class
    Public Class ValueList
        Public Property DataMember As String
        Public Property Order As ValueListOrder
    End Class

    ''' <summary>A series: its points are a DataVisualization series' points (label as X, value as Y).</summary>
    Public Class Series
        Friend ReadOnly Points As New DV.Series With {.ChartType = DV.SeriesChartType.Pie}
        Private mPercentFormat As String = "0.##%"
        Public Sub New()
            Marks = New SeriesMarks(Me)
            UpdateLabel()
        End Sub
        Public ReadOnly Property Marks As SeriesMarks
        Public Property PercentFormat As String
            Get
                Return mPercentFormat
            End Get
            Set(ByVal value As String)
                mPercentFormat = value
                UpdateLabel()
            End Set
        End Property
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
            Points.Points.Clear()
        End Sub
        Public Function Add(ByVal value As Double, ByVal text As String) As Integer
            Return Points.Points.AddXY(text, value)
        End Function
        Friend Sub UpdateLabel()
            Select Case Marks.Style
                Case MarksStyles.Percent : Points.Label = "#PERCENT{" & mPercentFormat.Replace("%", "") & "}"
                Case MarksStyles.Label : Points.Label = "#VALX"
                Case Else : Points.Label = "#VALY"
            End Select
        End Sub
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
    ''' <summary>The ActiveX chart's strings: item 0 is the title's text.</summary>
    Public Class IStrings
        Private ReadOnly mTitle As DV.Title
        Friend Sub New(ByVal t As DV.Title)
            mTitle = t
        End Sub
        Public Property ControlDefault(ByVal index As Integer) As String
            Get
                Return mTitle.Text.Split(ControlChars.Lf)(index)
            End Get
            Set(ByVal value As String)
                Dim lines As New List(Of String)(mTitle.Text.Split(ControlChars.Lf))
                While lines.Count <= index : lines.Add("") : End While
                lines(index) = value
                mTitle.Text = String.Join(vbLf, lines)
            End Set
        End Property
    End Class
    Public Class ITitles
        Friend Sub New(ByVal t As DV.Title)
            Text = New IStrings(t)
        End Sub
        Public ReadOnly Property Text As IStrings
    End Class
    Public Class IPieSeries
        Public Property AutoMarkPosition As Boolean
    End Class
    Public Class ISeries
        Friend ReadOnly Points As New DV.Series With {.ChartType = DV.SeriesChartType.Pie, .Label = "#VALY"}
        Public ReadOnly Property asPie As New IPieSeries
        Public Sub Clear()
            Points.Points.Clear()
        End Sub
        ''' <summary>Adds a slice; the colour (clTeeColor asks for the default one) is the chart's own.</summary>
        Public Function Add(ByVal value As Double, ByVal label As String, ByVal color As UInteger) As Integer
            Return Points.Points.AddXY(label, value)
        End Function
    End Class
    ''' <summary>One export format: saves the chart's image in that format (vector formats as PNG).</summary>
    Public Class IExportFormat
        Private ReadOnly mChart As DV.Chart
        Private ReadOnly mFormat As DV.ChartImageFormat
        Friend Sub New(ByVal c As DV.Chart, ByVal f As DV.ChartImageFormat)
            mChart = c
            mFormat = f
        End Sub
        Public Property Enhanced As Boolean
        Public Sub SaveToFile(ByVal fileName As String)
            mChart.SaveImage(fileName, If(mFormat = DV.ChartImageFormat.Emf AndAlso Enhanced, DV.ChartImageFormat.EmfPlus, mFormat))
        End Sub
    End Class
    Public Class IExport
        Friend Sub New(ByVal c As DV.Chart)
            asBMP = New IExportFormat(c, DV.ChartImageFormat.Bmp)
            asJPEG = New IExportFormat(c, DV.ChartImageFormat.Jpeg)
            asMetafile = New IExportFormat(c, DV.ChartImageFormat.Emf)
            asGIF = New IExportFormat(c, DV.ChartImageFormat.Gif)
            asPNG = New IExportFormat(c, DV.ChartImageFormat.Png)
            asPCX = New IExportFormat(c, DV.ChartImageFormat.Png)
            asEPS = New IExportFormat(c, DV.ChartImageFormat.Png)
            asPDF = New IExportFormat(c, DV.ChartImageFormat.Png)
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
        Implements System.ComponentModel.ISupportInitialize
        Private ReadOnly mChart As New DV.Chart With {.Dock = DockStyle.Fill}
        Private ReadOnly mSeries As New TeeChart.ISeries
        Public Sub New()
            mChart.ChartAreas.Add(New DV.ChartArea("Pie"))
            mChart.Legends.Add(New DV.Legend("Legend"))
            mChart.Titles.Add(New DV.Title)
            mChart.Titles.Add(New DV.Title)
            mChart.Series.Add(mSeries.Points)
            Controls.Add(mChart)
            Header = New TeeChart.ITitles(mChart.Titles(0))
            SubHeader = New TeeChart.ITitles(mChart.Titles(1))
            Export = New TeeChart.IExport(mChart)
        End Sub
        Public Property OcxState As AxHost.State
        Public ReadOnly Property Header As TeeChart.ITitles
        Public ReadOnly Property SubHeader As TeeChart.ITitles
        Public ReadOnly Property Export As TeeChart.IExport
        Public Function Series(ByVal index As Integer) As TeeChart.ISeries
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
    End Class
End Namespace

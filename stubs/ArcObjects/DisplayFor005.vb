' Part of the ArcObjects stand-in (README: stubs), added for part 005: colour ramps (colours interpolated
' between their end colours), fill and line symbols, the class breaks renderer, the table histogram and
' the classification methods (equal interval, quantile, geometrical interval, natural breaks), the style
' gallery and the renderer property page's class id.
' Drawing is not rebuilt: symbols and renderers keep their settings.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Display
    ''' <summary>Shape types of the symbol choice (1 point, 9/11/21 multipoint and point kinds, 5 polygon).</summary>
    Public Enum esriShapeType
        esriShapeNull = 0
        esriShapePoint = 1
        esriShapePolyline = 3
        esriShapePolygon = 5
        esriShapeMultipoint = 8
    End Enum
    Public Enum esriColorRampAlgorithm
        esriHSVAlgorithm = 0
        esriCIELabAlgorithm = 1
        esriLabLChAlgorithm = 2
    End Enum
    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
        esriSFSNull = 1
        esriSFSHollow = 1
    End Enum

    Public Interface IFillSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface
    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style As esriSimpleFillStyle
    End Interface
    Public Interface ILineSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Width As Double
    End Interface
    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
    End Interface
    Public Class SimpleFillSymbol
        Implements ISimpleFillSymbol
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
    End Class
    Public Class SimpleLineSymbol
        Implements ISimpleLineSymbol
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
    End Class

    Public Interface IEnumColors
        Sub Reset()
        Function [Next]() As IColor
    End Interface
    Public Interface IColorRamp
        Property Name As String
        Property Size As Integer
        ReadOnly Property Color(ByVal index As Integer) As IColor
        ReadOnly Property Colors As IEnumColors
        Sub CreateRamp(ByRef ok As Boolean)
    End Interface
    Public Interface IAlgorithmicColorRamp
        Inherits IColorRamp
        Property FromColor As IColor
        Property ToColor As IColor
        Property Algorithm As esriColorRampAlgorithm
    End Interface
    Public Interface IMultiPartColorRamp
        Inherits IColorRamp
        Property Ramp(ByVal index As Integer) As IColorRamp
    End Interface

    ''' <summary>The colours a ramp made, handed out in turn.</summary>
    Friend Class EnumColors
        Implements IEnumColors
        Private ReadOnly mColors As List(Of IColor)
        Private mIndex As Integer
        Friend Sub New(ByVal colors As List(Of IColor))
            mColors = colors
        End Sub
        Public Sub Reset() Implements IEnumColors.Reset
            mIndex = 0
        End Sub
        Public Function [Next]() As IColor Implements IEnumColors.Next
            If mIndex >= mColors.Count Then Return Nothing
            mIndex += 1
            Return mColors(mIndex - 1)
        End Function
    End Class

    Public MustInherit Class ColorRampBase
        Implements IColorRamp
        Protected ReadOnly mColors As New List(Of IColor)
        Public Property Name As String = "" Implements IColorRamp.Name
        Public Property Size As Integer Implements IColorRamp.Size
        Public ReadOnly Property Color(ByVal index As Integer) As IColor Implements IColorRamp.Color
            Get
                Return mColors(index)
            End Get
        End Property
        Public ReadOnly Property Colors As IEnumColors Implements IColorRamp.Colors
            Get
                Return New EnumColors(mColors)
            End Get
        End Property
        Public MustOverride Sub CreateRamp(ByRef ok As Boolean) Implements IColorRamp.CreateRamp
        ''' <summary>The colour at t (0..1) on the straight line between two colours in RGB.</summary>
        Friend Shared Function Between(ByVal a As IColor, ByVal b As IColor, ByVal t As Double) As IColor
            Dim ca As New RgbColor With {.RGB = a.RGB}, cb As New RgbColor With {.RGB = b.RGB}
            Return New RgbColor With {.Red = CInt(ca.Red + (cb.Red - ca.Red) * t), .Green = CInt(ca.Green + (cb.Green - ca.Green) * t), .Blue = CInt(ca.Blue + (cb.Blue - ca.Blue) * t)}
        End Function
    End Class

    ''' <summary>Size colours from FromColor to ToColor.</summary>
    Public Class AlgorithmicColorRamp
        Inherits ColorRampBase
        Implements IAlgorithmicColorRamp
        Public Property FromColor As IColor Implements IAlgorithmicColorRamp.FromColor
        Public Property ToColor As IColor Implements IAlgorithmicColorRamp.ToColor
        Public Property Algorithm As esriColorRampAlgorithm Implements IAlgorithmicColorRamp.Algorithm
        ''' <summary>
        ''' Algorithm is never read here, so every ramp is blended in a straight line in RGB;
        ''' ArcObjects blends in the colour space that Algorithm names (HSV, CIE Lab or Lab LCh), so
        ''' the same end colours can give different middle colours there.
        ''' </summary>
        Public Overrides Sub CreateRamp(ByRef ok As Boolean)
            mColors.Clear()
            ok = FromColor IsNot Nothing AndAlso ToColor IsNot Nothing AndAlso Size > 0
            If Not ok Then Return
            For i As Integer = 0 To Size - 1
                mColors.Add(Between(FromColor, ToColor, If(Size = 1, 0, i / (Size - 1))))
            Next
        End Sub
    End Class

    ''' <summary>Size colours along its parts, each part taking an equal share.</summary>
    Public Class MultiPartColorRamp
        Inherits ColorRampBase
        Implements IMultiPartColorRamp
        Private ReadOnly mRamps As New SortedList(Of Integer, IColorRamp)
        Public Property Ramp(ByVal index As Integer) As IColorRamp Implements IMultiPartColorRamp.Ramp
            Get
                Return mRamps(index)
            End Get
            Set(ByVal value As IColorRamp)
                mRamps(index) = value
            End Set
        End Property
        Public Overrides Sub CreateRamp(ByRef ok As Boolean)
            mColors.Clear()
            ok = mRamps.Count > 0 AndAlso Size > 0
            If Not ok Then Return
            Dim parts As New List(Of IAlgorithmicColorRamp)
            ' Each part must be an algorithmic ramp here, because only its FromColor and ToColor
            ' are used; the part's own Algorithm and Size are ignored, and a part of any other
            ' kind makes the cast throw. ArcObjects accepts any colour ramp as a part.
            For Each r As IColorRamp In mRamps.Values
                parts.Add(CType(r, IAlgorithmicColorRamp))
            Next
            For i As Integer = 0 To Size - 1
                Dim t As Double = If(Size = 1, 0, i / (Size - 1)) * parts.Count
                Dim k As Integer = Math.Min(CInt(Math.Floor(t)), parts.Count - 1)
                mColors.Add(Between(parts(k).FromColor, parts(k).ToColor, t - k))
            Next
        End Sub
    End Class

    Public Interface IStyleGalleryItem
        Property Name As String
        Property Item As Object
    End Interface
    Public Class StyleGalleryItem
        Implements IStyleGalleryItem
        Public Property Name As String Implements IStyleGalleryItem.Name
        Public Property Item As Object Implements IStyleGalleryItem.Item
    End Class
    Public Interface IEnumStyleGalleryItem
        Sub Reset()
        Function [Next]() As IStyleGalleryItem
    End Interface
    Public Interface IStyleGallery
        Function Items(ByVal ClassName As String, ByVal StyleSet As String, ByVal Category As String) As IEnumStyleGalleryItem
        Sub AddItem(ByVal item As IStyleGalleryItem)
    End Interface
    ''' <summary>The styles of the session, by class name ("Color Ramps" for ramps).</summary>
    Public Class StyleGallery
        Implements IStyleGallery
        Private Shared ReadOnly mItems As New List(Of IStyleGalleryItem)
        Private Class EnumItems
            Implements IEnumStyleGalleryItem
            Private ReadOnly mList As List(Of IStyleGalleryItem)
            Private mIndex As Integer
            Friend Sub New(ByVal l As List(Of IStyleGalleryItem))
                mList = l
            End Sub
            Public Sub Reset() Implements IEnumStyleGalleryItem.Reset
                mIndex = 0
            End Sub
            Public Function [Next]() As IStyleGalleryItem Implements IEnumStyleGalleryItem.Next
                If mIndex >= mList.Count Then Return Nothing
                mIndex += 1
                Return mList(mIndex - 1)
            End Function
        End Class
        ''' <summary>
        ''' StyleSet and Category are ignored here, and any class name other than "Color Ramps"
        ''' returns every item in the list; ArcObjects filters the items by class name, style set
        ''' and category together.
        ''' </summary>
        Public Function Items(ByVal ClassName As String, ByVal StyleSet As String, ByVal Category As String) As IEnumStyleGalleryItem Implements IStyleGallery.Items
            SyncLock mItems
                Return New EnumItems(mItems.FindAll(Function(i) ClassName <> "Color Ramps" OrElse TypeOf i.Item Is IColorRamp))
            End SyncLock
        End Function
        Public Sub AddItem(ByVal item As IStyleGalleryItem) Implements IStyleGallery.AddItem
            SyncLock mItems
                mItems.Add(item)
            End SyncLock
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Interface IClassBreaksRenderer
        Inherits IFeatureRenderer
        Property Field As String
        Property BreakCount As Integer
        Property MinimumBreak As Double
        Property Break(ByVal index As Integer) As Double
        Property Symbol(ByVal index As Integer) As ISymbol
        Property Label(ByVal index As Integer) As String
    End Interface
    Partial Public Interface IClassBreaksUIProperties
        Property ColorRamp As String
        Property ShowClassGaps As Boolean
        Property Method As IUID
    End Interface

    ''' <summary>Draws features by classes of a field's values: BreakCount upper breaks above MinimumBreak,
    ''' each with its symbol and label; one legend group.</summary>
    Partial Public Class ClassBreaksRenderer
        Implements IClassBreaksRenderer, IClassBreaksUIProperties, ILegendInfo
        Private mBreaks(-1) As Double
        Private mSymbols(-1) As ISymbol
        Private mLabels(-1) As String
        Private ReadOnly mGroup As New LegendGroup
        Public Property Field As String Implements IClassBreaksRenderer.Field
        Public Property MinimumBreak As Double Implements IClassBreaksRenderer.MinimumBreak
        Public Property BreakCount As Integer Implements IClassBreaksRenderer.BreakCount
            Get
                Return mBreaks.Length
            End Get
            Set(ByVal value As Integer)
                ReDim Preserve mBreaks(value - 1)
                ReDim Preserve mSymbols(value - 1)
                ReDim Preserve mLabels(value - 1)
            End Set
        End Property
        Public Property Break(ByVal index As Integer) As Double Implements IClassBreaksRenderer.Break
            Get
                Return mBreaks(index)
            End Get
            Set(ByVal value As Double)
                mBreaks(index) = value
            End Set
        End Property
        Public Property Symbol(ByVal index As Integer) As ISymbol Implements IClassBreaksRenderer.Symbol
            Get
                Return mSymbols(index)
            End Get
            Set(ByVal value As ISymbol)
                mSymbols(index) = value
            End Set
        End Property
        Public Property Label(ByVal index As Integer) As String Implements IClassBreaksRenderer.Label
            Get
                Return mLabels(index)
            End Get
            Set(ByVal value As String)
                mLabels(index) = value
            End Set
        End Property
        Public Property ColorRamp As String Implements IClassBreaksUIProperties.ColorRamp
        Public Property ShowClassGaps As Boolean Implements IClassBreaksUIProperties.ShowClassGaps
        Public Property Method As IUID Implements IClassBreaksUIProperties.Method
        Public ReadOnly Property LegendGroupCount As Integer Implements ILegendInfo.LegendGroupCount
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property LegendGroup(ByVal Index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                ' This group is never filled from the breaks, symbols or labels, so it stays as a
                ' new LegendGroup leaves it; in ArcObjects the class breaks renderer's legend
                ' group holds one class for each break, with that break's symbol and label.
                Return mGroup
            End Get
        End Property
    End Class

    Public Interface ITableHistogram
        Property Table As ITable
        Property Field As String
    End Interface
    Public Interface IHistogram
        Sub GetHistogram(ByRef doubleArrayValues As Object, ByRef longArrayFrequencies As Object)
    End Interface
    ''' <summary>The distinct non-null values of a field of a table, ascending, with their counts.</summary>
    Public Class TableHistogram
        Implements ITableHistogram, IHistogram
        Public Property Table As ITable Implements ITableHistogram.Table
        Public Property Field As String Implements ITableHistogram.Field
        Public Sub GetHistogram(ByRef doubleArrayValues As Object, ByRef longArrayFrequencies As Object) Implements IHistogram.GetHistogram
            Dim counts As New SortedDictionary(Of Double, Integer)
            Dim idx As Integer = Table.FindField(Field)
            Dim c As ICursor = Table.Search(Nothing, False)
            Dim r As IRow = c.NextRow
            Do While r IsNot Nothing
                Dim v As Object = r.Value(idx)
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                    Dim d As Double = CDbl(v)
                    counts(d) = If(counts.ContainsKey(d), counts(d), 0) + 1
                End If
                r = c.NextRow
            Loop
            doubleArrayValues = counts.Keys.ToArray()
            longArrayFrequencies = counts.Values.ToArray()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Interface IClassifyGEN
        Sub Classify(ByVal doubleArrayValues As Object, ByVal longArrayFrequencies As Object, ByRef numClasses As Integer)
        ReadOnly Property ClassBreaks As Object
    End Interface
    ''' <summary>A classification of a histogram: ClassBreaks holds the lowest value, then one upper break per class.</summary>
    Public MustInherit Class ClassifyBase
        Implements IClassifyGEN
        Private mBreaks As Double()
        Public ReadOnly Property ClassBreaks As Object Implements IClassifyGEN.ClassBreaks
            Get
                Return mBreaks
            End Get
        End Property
        Public Sub Classify(ByVal doubleArrayValues As Object, ByVal longArrayFrequencies As Object, ByRef numClasses As Integer) Implements IClassifyGEN.Classify
            Dim values As New List(Of Double)
            Dim v() As Double = CType(doubleArrayValues, Double()), f As Array = CType(longArrayFrequencies, Array)
            For i As Integer = 0 To v.Length - 1
                For k As Integer = 1 To CInt(f.GetValue(i))
                    values.Add(v(i))
                Next
            Next
            values.Sort()
            If values.Count = 0 Then Throw New ArgumentException("The histogram holds no values.")
            numClasses = Math.Max(1, Math.Min(numClasses, v.Length))
            mBreaks = Breaks(values, numClasses)
        End Sub
        Protected MustOverride Function Breaks(ByVal sorted As List(Of Double), ByVal n As Integer) As Double()
    End Class
    Public Class EqualInterval
        Inherits ClassifyBase
        Protected Overrides Function Breaks(ByVal s As List(Of Double), ByVal n As Integer) As Double()
            Dim lo As Double = s(0), hi As Double = s(s.Count - 1)
            Return Enumerable.Range(0, n + 1).Select(Function(i) lo + (hi - lo) * i / n).ToArray()
        End Function
    End Class
    Public Class Quantile
        Inherits ClassifyBase
        Protected Overrides Function Breaks(ByVal s As List(Of Double), ByVal n As Integer) As Double()
            Return Enumerable.Range(0, n + 1).Select(Function(i) If(i = 0, s(0), s(Math.Max(0, CInt(Math.Ceiling(s.Count * i / n)) - 1)))).ToArray()
        End Function
    End Class
    ''' <summary>Breaks at equal ratios between the (positive) lowest and highest values; equal steps otherwise.</summary>
    Public Class GeometricalInterval
        Inherits ClassifyBase
        Protected Overrides Function Breaks(ByVal s As List(Of Double), ByVal n As Integer) As Double()
            Dim lo As Double = s(0), hi As Double = s(s.Count - 1)
            If lo <= 0 Then Return New EqualInterval().BreaksOf(s, n)
            Return Enumerable.Range(0, n + 1).Select(Function(i) lo * Math.Pow(hi / lo, i / n)).ToArray()
        End Function
    End Class
    Partial Public Class EqualInterval
        Friend Function BreaksOf(ByVal s As List(Of Double), ByVal n As Integer) As Double()
            Return Breaks(s, n)
        End Function
    End Class
    ''' <summary>Jenks natural breaks: the classes that minimise the sum of squared deviations within classes.</summary>
    Public Class NaturalBreaks
        Inherits ClassifyBase
        Protected Overrides Function Breaks(ByVal s As List(Of Double), ByVal n As Integer) As Double()
            Dim m As Integer = s.Count
            Dim lower(m, n) As Integer, var(m, n) As Double
            For j As Integer = 1 To n
                lower(1, j) = 1
                For i As Integer = 2 To m : var(i, j) = Double.MaxValue : Next
            Next
            For l As Integer = 2 To m
                Dim s1, s2, w As Double
                For k As Integer = 1 To l
                    Dim i3 As Integer = l - k + 1
                    Dim val As Double = s(i3 - 1)
                    s2 += val * val : s1 += val : w += 1
                    Dim v As Double = s2 - s1 * s1 / w
                    If i3 > 1 Then
                        For j As Integer = 2 To n
                            If var(l, j) >= v + var(i3 - 1, j - 1) Then
                                lower(l, j) = i3
                                var(l, j) = v + var(i3 - 1, j - 1)
                            End If
                        Next
                    End If
                Next
                lower(l, 1) = 1
                var(l, 1) = s2 - s1 * s1 / w
            Next
            Dim b(n) As Double
            b(n) = s(m - 1)
            b(0) = s(0)
            Dim kk As Integer = m
            For j As Integer = n To 2 Step -1
                kk = lower(kk, j) - 1
                b(j - 1) = s(Math.Max(kk - 1, 0))
            Next
            Return b
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.CartoUI
    Public Interface IRendererPropertyPage
        ReadOnly Property ClassID As UID
    End Interface
    ''' <summary>The graduated colour page of the layer properties: only its class id.</summary>
    Public Class GraduatedColorPropertyPage
        Implements IRendererPropertyPage
        Public ReadOnly Property ClassID As UID Implements IRendererPropertyPage.ClassID
            Get
                Return New UID With {.Value = "esriCartoUI.GraduatedColorPropertyPage"}
            End Get
        End Property
    End Class
End Namespace

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTeeChartPro3
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTeeChartPro3))
        Me.TChartDeposition = New Steema.TeeChart.TChart
        Me.Pie1 = New Steema.TeeChart.Styles.Pie
        Me.DragMarks1 = New Steema.TeeChart.Tools.DragMarks
        Me.ChartController1 = New Steema.TeeChart.ChartController
        Me.SuspendLayout()
        '
        'TChartDeposition
        '
        Me.TChartDeposition.Aspect.Chart3DPercent = 30
        Me.TChartDeposition.Aspect.Elevation = 340
        Me.TChartDeposition.Aspect.ElevationFloat = 340.0R
        Me.TChartDeposition.Aspect.Orthogonal = False
        Me.TChartDeposition.Aspect.Perspective = 0
        Me.TChartDeposition.Aspect.Rotation = 360
        Me.TChartDeposition.Aspect.RotationFloat = 360.0R
        Me.TChartDeposition.Aspect.View3D = False
        Me.TChartDeposition.Aspect.ZOffset = 0.0R
        Me.TChartDeposition.Aspect.Zoom = 95
        Me.TChartDeposition.Aspect.ZoomFloat = 95.0R
        Me.TChartDeposition.Axes.Left.Visible = False
        Me.TChartDeposition.Cursor = System.Windows.Forms.Cursors.Default
        Me.TChartDeposition.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TChartDeposition.Header.Bevel.Inner = Steema.TeeChart.Drawing.BevelStyles.Raised
        Me.TChartDeposition.Header.Bevel.Outer = Steema.TeeChart.Drawing.BevelStyles.Raised
        Me.TChartDeposition.Header.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.TChartDeposition.Header.Brush.Gradient.StartColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.TChartDeposition.Header.Brush.Gradient.Visible = True
        Me.TChartDeposition.Header.Font.Bold = True
        Me.TChartDeposition.Header.Font.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.TChartDeposition.Header.Font.Size = 10
        Me.TChartDeposition.Header.Font.SizeFloat = 10.0!
        Me.TChartDeposition.Header.Lines = New String() {"Mercury deposition from selected sources (grams)"}
        Me.TChartDeposition.Header.Shadow.Visible = True
        Me.TChartDeposition.Header.Transparent = False
        Me.TChartDeposition.Legend.Alignment = Steema.TeeChart.LegendAlignments.Left
        Me.TChartDeposition.Legend.Brush.Gradient.StartColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.TChartDeposition.Legend.Brush.Gradient.Visible = True
        Me.TChartDeposition.Legend.LegendStyle = Steema.TeeChart.LegendStyles.Values
        Me.TChartDeposition.Legend.TextStyle = Steema.TeeChart.LegendTextStyles.RightValue
        Me.TChartDeposition.Legend.Title.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.TChartDeposition.Legend.Title.Brush.Gradient.StartColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.TChartDeposition.Legend.Title.Lines = New String() {"Legend"}
        Me.TChartDeposition.Legend.Title.Visible = True
        Me.TChartDeposition.Location = New System.Drawing.Point(0, 0)
        Me.TChartDeposition.Margin = New System.Windows.Forms.Padding(2)
        Me.TChartDeposition.Name = "TChartDeposition"
        Me.TChartDeposition.Panel.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TChartDeposition.Panel.Brush.Gradient.Visible = False
        Me.TChartDeposition.Panel.MarginTop = 6.0R
        Me.TChartDeposition.Series.Add(Me.Pie1)
        Me.TChartDeposition.Size = New System.Drawing.Size(900, 650)
        Me.TChartDeposition.SubHeader.Alignment = System.Drawing.StringAlignment.Far
        Me.TChartDeposition.SubHeader.Font.Bold = True
        Me.TChartDeposition.SubHeader.Font.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.TChartDeposition.SubHeader.Font.Size = 9
        Me.TChartDeposition.SubHeader.Font.SizeFloat = 9.0!
        Me.TChartDeposition.SubHeader.Lines = New String() {"Total mercury"}
        Me.TChartDeposition.SubHeader.Visible = True
        Me.TChartDeposition.TabIndex = 0
        Me.TChartDeposition.Tools.Add(Me.DragMarks1)
        '
        'Pie1
        '
        Me.Pie1.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(93, Byte), Integer))
        Me.Pie1.Color = System.Drawing.Color.FromArgb(CType(CType(68, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.Pie1.CustomXRadius = 215
        Me.Pie1.CustomYRadius = 215
        Me.Pie1.LabelMember = "Labels"
        Me.Pie1.Marks.ArrowLength = 25
        Me.Pie1.Marks.Callout.ArrowHead = Steema.TeeChart.Styles.ArrowHeadStyles.None
        Me.Pie1.Marks.Callout.ArrowHeadSize = 8
        Me.Pie1.Marks.Callout.Brush.Color = System.Drawing.Color.Black
        Me.Pie1.Marks.Callout.Distance = 0
        Me.Pie1.Marks.Callout.Draw3D = False
        Me.Pie1.Marks.Callout.Length = 25
        Me.Pie1.Marks.Callout.Style = Steema.TeeChart.Styles.PointerStyles.Rectangle
        Me.Pie1.Marks.Callout.Visible = False
        Me.Pie1.Marks.Style = Steema.TeeChart.Styles.MarksStyles.Value
        Me.Pie1.MarksPie.LegSize = 0
        Me.Pie1.MarksPie.VertCenter = False
        Me.Pie1.MultiPie = Steema.TeeChart.Styles.MultiPies.Automatic
        Me.Pie1.OtherSlice.Color = System.Drawing.Color.Empty
        Me.Pie1.OtherSlice.Style = Steema.TeeChart.Styles.PieOtherStyles.None
        Me.Pie1.OtherSlice.Text = ""
        Me.Pie1.OtherSlice.Value = 0.0R
        Me.Pie1.Pen.Visible = False
        Me.Pie1.Shadow.Height = 20
        Me.Pie1.Shadow.Width = 20
        Me.Pie1.Title = "pie1"
        Me.Pie1.Transparency = 0
        Me.Pie1.XValues.DataMember = "Angle"
        Me.Pie1.XValues.Order = Steema.TeeChart.Styles.ValueListOrder.Ascending
        Me.Pie1.YValues.DataMember = "Pie"
        '
        'ChartController1
        '
        Me.ChartController1.ButtonSize = Steema.TeeChart.ControllerButtonSize.Default
        Me.ChartController1.Chart = Me.TChartDeposition
        Me.ChartController1.LabelValues = True
        Me.ChartController1.Location = New System.Drawing.Point(0, 0)
        Me.ChartController1.Name = "ChartController1"
        Me.ChartController1.Size = New System.Drawing.Size(900, 25)
        Me.ChartController1.TabIndex = 1
        Me.ChartController1.Text = "ChartController1"
        '
        'frmTeeChartPro3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 650)
        Me.Controls.Add(Me.ChartController1)
        Me.Controls.Add(Me.TChartDeposition)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "frmTeeChartPro3"
        Me.Text = "Mercury Deposition"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TChartDeposition As Steema.TeeChart.TChart
    Friend WithEvents Pie1 As Steema.TeeChart.Styles.Pie
    Friend WithEvents ChartController1 As Steema.TeeChart.ChartController
    Friend WithEvents DragMarks1 As Steema.TeeChart.Tools.DragMarks
End Class

Partial Class frmSelectSources
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents chkRange As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cboClasses As System.Windows.Forms.ComboBox
    Friend WithEvents btnColor1 As System.Windows.Forms.Button
    Friend WithEvents btnColor2 As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents radDonotUpdate As System.Windows.Forms.RadioButton
    Friend WithEvents radUpdateAllLegend As System.Windows.Forms.RadioButton
    Friend WithEvents cboClassMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents btnColor3 As System.Windows.Forms.Button
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lbContributors As System.Windows.Forms.ListBox
    Friend WithEvents lbDomain As System.Windows.Forms.ListBox
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnSelAllDomain As System.Windows.Forms.Button
    Friend WithEvents btnClearAllDomain As System.Windows.Forms.Button
    Friend WithEvents radContributors As System.Windows.Forms.RadioButton
    Friend WithEvents radSlice As System.Windows.Forms.RadioButton
    Friend WithEvents cboBndSource As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lbGroupsSources As System.Windows.Forms.ListBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lbGroupsDomain As System.Windows.Forms.ListBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboSlicesDomain As System.Windows.Forms.ComboBox
    Friend WithEvents radSliceDomain As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents radPct As System.Windows.Forms.RadioButton
    Friend WithEvents radTotal As System.Windows.Forms.RadioButton
    Friend WithEvents btnGClearAllSource As System.Windows.Forms.Button
    Friend WithEvents btnGSelAllSource As System.Windows.Forms.Button
    Friend WithEvents btnGClearAllDomain As System.Windows.Forms.Button
    Friend WithEvents btnGSelAllDomain As System.Windows.Forms.Button
    Friend WithEvents btnClearAllSource As System.Windows.Forms.Button
    Friend WithEvents btnSelAllSource As System.Windows.Forms.Button
    Friend WithEvents btnUpSource As System.Windows.Forms.Button
    Friend WithEvents btnUpDomain As System.Windows.Forms.Button
    Friend WithEvents txtBoundary As System.Windows.Forms.TextBox
    Friend WithEvents chkChart As System.Windows.Forms.CheckBox
    Friend WithEvents chkMap As System.Windows.Forms.CheckBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtChartTitle As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboSlicesSources As System.Windows.Forms.ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectSources))
        Me.lbContributors = New System.Windows.Forms.ListBox
        Me.lbDomain = New System.Windows.Forms.ListBox
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnSelAllDomain = New System.Windows.Forms.Button
        Me.btnClearAllDomain = New System.Windows.Forms.Button
        Me.radContributors = New System.Windows.Forms.RadioButton
        Me.radSlice = New System.Windows.Forms.RadioButton
        Me.cboSlicesSources = New System.Windows.Forms.ComboBox
        Me.cboBndSource = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lbGroupsSources = New System.Windows.Forms.ListBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.lbGroupsDomain = New System.Windows.Forms.ListBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.cboSlicesDomain = New System.Windows.Forms.ComboBox
        Me.radSliceDomain = New System.Windows.Forms.RadioButton
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnUpSource = New System.Windows.Forms.Button
        Me.btnClearAllSource = New System.Windows.Forms.Button
        Me.btnSelAllSource = New System.Windows.Forms.Button
        Me.btnGClearAllSource = New System.Windows.Forms.Button
        Me.btnGSelAllSource = New System.Windows.Forms.Button
        Me.Label7 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.txtBoundary = New System.Windows.Forms.TextBox
        Me.btnUpDomain = New System.Windows.Forms.Button
        Me.btnGClearAllDomain = New System.Windows.Forms.Button
        Me.btnGSelAllDomain = New System.Windows.Forms.Button
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.chkChart = New System.Windows.Forms.CheckBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.chkRange = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtChartTitle = New System.Windows.Forms.TextBox
        Me.radPct = New System.Windows.Forms.RadioButton
        Me.radTotal = New System.Windows.Forms.RadioButton
        Me.chkMap = New System.Windows.Forms.CheckBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.btnColor3 = New System.Windows.Forms.Button
        Me.cboClassMethod = New System.Windows.Forms.ComboBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.radDonotUpdate = New System.Windows.Forms.RadioButton
        Me.radUpdateAllLegend = New System.Windows.Forms.RadioButton
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.btnColor2 = New System.Windows.Forms.Button
        Me.btnColor1 = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.cboClasses = New System.Windows.Forms.ComboBox
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbContributors
        '
        Me.lbContributors.Location = New System.Drawing.Point(8, 302)
        Me.lbContributors.Name = "lbContributors"
        Me.lbContributors.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbContributors.Size = New System.Drawing.Size(293, 186)
        Me.lbContributors.TabIndex = 0
        '
        'lbDomain
        '
        Me.lbDomain.Location = New System.Drawing.Point(8, 302)
        Me.lbDomain.Name = "lbDomain"
        Me.lbDomain.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbDomain.Size = New System.Drawing.Size(293, 186)
        Me.lbDomain.TabIndex = 1
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(78, 12)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(50, 28)
        Me.btnHelp.TabIndex = 6
        Me.btnHelp.Text = "Help"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(13, 11)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(50, 28)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        '
        'btnSelAllDomain
        '
        Me.btnSelAllDomain.Location = New System.Drawing.Point(98, 519)
        Me.btnSelAllDomain.Name = "btnSelAllDomain"
        Me.btnSelAllDomain.Size = New System.Drawing.Size(64, 24)
        Me.btnSelAllDomain.TabIndex = 8
        Me.btnSelAllDomain.Text = "Select All"
        '
        'btnClearAllDomain
        '
        Me.btnClearAllDomain.Location = New System.Drawing.Point(168, 519)
        Me.btnClearAllDomain.Name = "btnClearAllDomain"
        Me.btnClearAllDomain.Size = New System.Drawing.Size(64, 24)
        Me.btnClearAllDomain.TabIndex = 9
        Me.btnClearAllDomain.Text = "Clear All"
        '
        'radContributors
        '
        Me.radContributors.Checked = True
        Me.radContributors.Location = New System.Drawing.Point(15, 47)
        Me.radContributors.Name = "radContributors"
        Me.radContributors.Size = New System.Drawing.Size(192, 24)
        Me.radContributors.TabIndex = 11
        Me.radContributors.TabStop = True
        Me.radContributors.Text = "Select deposition contributors"
        '
        'radSlice
        '
        Me.radSlice.Location = New System.Drawing.Point(15, 17)
        Me.radSlice.Name = "radSlice"
        Me.radSlice.Size = New System.Drawing.Size(164, 24)
        Me.radSlice.TabIndex = 12
        Me.radSlice.Text = "Number of top contributors"
        '
        'cboSlicesSources
        '
        Me.cboSlicesSources.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSlicesSources.Items.AddRange(New Object() {"1", "2", "3", "4", "5"})
        Me.cboSlicesSources.Location = New System.Drawing.Point(185, 20)
        Me.cboSlicesSources.Name = "cboSlicesSources"
        Me.cboSlicesSources.Size = New System.Drawing.Size(46, 21)
        Me.cboSlicesSources.TabIndex = 13
        '
        'cboBndSource
        '
        Me.cboBndSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBndSource.FormattingEnabled = True
        Me.cboBndSource.Items.AddRange(New Object() {"None"})
        Me.cboBndSource.Location = New System.Drawing.Point(8, 256)
        Me.cboBndSource.Name = "cboBndSource"
        Me.cboBndSource.Size = New System.Drawing.Size(296, 21)
        Me.cboBndSource.TabIndex = 14
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 238)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(196, 13)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "Select boundary condition (background)"
        '
        'lbGroupsSources
        '
        Me.lbGroupsSources.Location = New System.Drawing.Point(12, 92)
        Me.lbGroupsSources.Name = "lbGroupsSources"
        Me.lbGroupsSources.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbGroupsSources.Size = New System.Drawing.Size(293, 82)
        Me.lbGroupsSources.Sorted = True
        Me.lbGroupsSources.TabIndex = 16
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 74)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(67, 13)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Select group"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 74)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(67, 13)
        Me.Label4.TabIndex = 19
        Me.Label4.Text = "Select group"
        '
        'lbGroupsDomain
        '
        Me.lbGroupsDomain.Location = New System.Drawing.Point(12, 92)
        Me.lbGroupsDomain.Name = "lbGroupsDomain"
        Me.lbGroupsDomain.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbGroupsDomain.Size = New System.Drawing.Size(293, 82)
        Me.lbGroupsDomain.Sorted = True
        Me.lbGroupsDomain.TabIndex = 18
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 288)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(160, 16)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "Select other domain sources"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 287)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(160, 16)
        Me.Label6.TabIndex = 21
        Me.Label6.Text = "Select other sources"
        '
        'cboSlicesDomain
        '
        Me.cboSlicesDomain.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSlicesDomain.Items.AddRange(New Object() {"1", "2", "3", "4", "5"})
        Me.cboSlicesDomain.Location = New System.Drawing.Point(185, 20)
        Me.cboSlicesDomain.Name = "cboSlicesDomain"
        Me.cboSlicesDomain.Size = New System.Drawing.Size(46, 21)
        Me.cboSlicesDomain.TabIndex = 23
        '
        'radSliceDomain
        '
        Me.radSliceDomain.Location = New System.Drawing.Point(15, 17)
        Me.radSliceDomain.Name = "radSliceDomain"
        Me.radSliceDomain.Size = New System.Drawing.Size(173, 24)
        Me.radSliceDomain.TabIndex = 22
        Me.radSliceDomain.Text = "Number of top contributors"
        '
        'RadioButton2
        '
        Me.RadioButton2.Checked = True
        Me.RadioButton2.Location = New System.Drawing.Point(15, 47)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(157, 24)
        Me.RadioButton2.TabIndex = 24
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "Select deposition domain"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnUpSource)
        Me.GroupBox1.Controls.Add(Me.btnClearAllSource)
        Me.GroupBox1.Controls.Add(Me.btnSelAllSource)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.btnGClearAllSource)
        Me.GroupBox1.Controls.Add(Me.lbGroupsSources)
        Me.GroupBox1.Controls.Add(Me.btnGSelAllSource)
        Me.GroupBox1.Controls.Add(Me.radContributors)
        Me.GroupBox1.Controls.Add(Me.lbContributors)
        Me.GroupBox1.Controls.Add(Me.cboBndSource)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.radSlice)
        Me.GroupBox1.Controls.Add(Me.cboSlicesSources)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 136)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(319, 550)
        Me.GroupBox1.TabIndex = 25
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Source"
        '
        'btnUpSource
        '
        Me.btnUpSource.Image = My.Resources.Resources.arrow_up
        Me.btnUpSource.Location = New System.Drawing.Point(238, 519)
        Me.btnUpSource.Name = "btnUpSource"
        Me.btnUpSource.Size = New System.Drawing.Size(64, 24)
        Me.btnUpSource.TabIndex = 36
        '
        'btnClearAllSource
        '
        Me.btnClearAllSource.Location = New System.Drawing.Point(168, 519)
        Me.btnClearAllSource.Name = "btnClearAllSource"
        Me.btnClearAllSource.Size = New System.Drawing.Size(64, 24)
        Me.btnClearAllSource.TabIndex = 35
        Me.btnClearAllSource.Text = "Clear All"
        '
        'btnSelAllSource
        '
        Me.btnSelAllSource.Location = New System.Drawing.Point(98, 519)
        Me.btnSelAllSource.Name = "btnSelAllSource"
        Me.btnSelAllSource.Size = New System.Drawing.Size(64, 24)
        Me.btnSelAllSource.TabIndex = 34
        Me.btnSelAllSource.Text = "Select All"
        '
        'btnGClearAllSource
        '
        Me.btnGClearAllSource.Location = New System.Drawing.Point(240, 206)
        Me.btnGClearAllSource.Name = "btnGClearAllSource"
        Me.btnGClearAllSource.Size = New System.Drawing.Size(64, 24)
        Me.btnGClearAllSource.TabIndex = 29
        Me.btnGClearAllSource.Text = "Clear All"
        '
        'btnGSelAllSource
        '
        Me.btnGSelAllSource.Location = New System.Drawing.Point(167, 206)
        Me.btnGSelAllSource.Name = "btnGSelAllSource"
        Me.btnGSelAllSource.Size = New System.Drawing.Size(64, 24)
        Me.btnGSelAllSource.TabIndex = 28
        Me.btnGSelAllSource.Text = "Select All"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(8, 238)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(208, 13)
        Me.Label7.TabIndex = 27
        Me.Label7.Text = "Selected boundary condition (background)"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtBoundary)
        Me.GroupBox2.Controls.Add(Me.btnUpDomain)
        Me.GroupBox2.Controls.Add(Me.RadioButton2)
        Me.GroupBox2.Controls.Add(Me.cboSlicesDomain)
        Me.GroupBox2.Controls.Add(Me.btnGClearAllDomain)
        Me.GroupBox2.Controls.Add(Me.btnGSelAllDomain)
        Me.GroupBox2.Controls.Add(Me.lbDomain)
        Me.GroupBox2.Controls.Add(Me.radSliceDomain)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.lbGroupsDomain)
        Me.GroupBox2.Controls.Add(Me.btnClearAllDomain)
        Me.GroupBox2.Controls.Add(Me.btnSelAllDomain)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Location = New System.Drawing.Point(343, 136)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(319, 550)
        Me.GroupBox2.TabIndex = 28
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Domain"
        '
        'txtBoundary
        '
        Me.txtBoundary.Enabled = False
        Me.txtBoundary.Location = New System.Drawing.Point(8, 257)
        Me.txtBoundary.Name = "txtBoundary"
        Me.txtBoundary.Size = New System.Drawing.Size(293, 20)
        Me.txtBoundary.TabIndex = 38
        '
        'btnUpDomain
        '
        Me.btnUpDomain.Image = My.Resources.Resources.arrow_up
        Me.btnUpDomain.Location = New System.Drawing.Point(238, 519)
        Me.btnUpDomain.Name = "btnUpDomain"
        Me.btnUpDomain.Size = New System.Drawing.Size(64, 24)
        Me.btnUpDomain.TabIndex = 37
        '
        'btnGClearAllDomain
        '
        Me.btnGClearAllDomain.Location = New System.Drawing.Point(240, 206)
        Me.btnGClearAllDomain.Name = "btnGClearAllDomain"
        Me.btnGClearAllDomain.Size = New System.Drawing.Size(64, 24)
        Me.btnGClearAllDomain.TabIndex = 32
        Me.btnGClearAllDomain.Text = "Clear All"
        '
        'btnGSelAllDomain
        '
        Me.btnGSelAllDomain.Location = New System.Drawing.Point(167, 206)
        Me.btnGSelAllDomain.Name = "btnGSelAllDomain"
        Me.btnGSelAllDomain.Size = New System.Drawing.Size(64, 24)
        Me.btnGSelAllDomain.TabIndex = 31
        Me.btnGSelAllDomain.Text = "Select All"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkChart)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.chkRange)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.txtChartTitle)
        Me.GroupBox3.Controls.Add(Me.radPct)
        Me.GroupBox3.Controls.Add(Me.radTotal)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 2)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(315, 128)
        Me.GroupBox3.TabIndex = 29
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Chart properties"
        '
        'chkChart
        '
        Me.chkChart.AutoSize = True
        Me.chkChart.Checked = True
        Me.chkChart.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkChart.Location = New System.Drawing.Point(9, 19)
        Me.chkChart.Name = "chkChart"
        Me.chkChart.Size = New System.Drawing.Size(72, 17)
        Me.chkChart.TabIndex = 1
        Me.chkChart.Text = "Plot Chart"
        Me.chkChart.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(15, 68)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(92, 13)
        Me.Label8.TabIndex = 33
        Me.Label8.Text = "Display values as:"
        '
        'chkRange
        '
        Me.chkRange.AutoSize = True
        Me.chkRange.Location = New System.Drawing.Point(135, 67)
        Me.chkRange.Name = "chkRange"
        Me.chkRange.Size = New System.Drawing.Size(167, 17)
        Me.chkRange.TabIndex = 2
        Me.chkRange.Text = "Display range of backgrounds"
        Me.chkRange.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(27, 13)
        Me.Label2.TabIndex = 32
        Me.Label2.Text = "Title"
        '
        'txtChartTitle
        '
        Me.txtChartTitle.Location = New System.Drawing.Point(54, 38)
        Me.txtChartTitle.Name = "txtChartTitle"
        Me.txtChartTitle.Size = New System.Drawing.Size(255, 20)
        Me.txtChartTitle.TabIndex = 2
        '
        'radPct
        '
        Me.radPct.AutoSize = True
        Me.radPct.Location = New System.Drawing.Point(29, 105)
        Me.radPct.Name = "radPct"
        Me.radPct.Size = New System.Drawing.Size(80, 17)
        Me.radPct.TabIndex = 1
        Me.radPct.Text = "Percentage"
        Me.radPct.UseVisualStyleBackColor = True
        '
        'radTotal
        '
        Me.radTotal.AutoSize = True
        Me.radTotal.Checked = True
        Me.radTotal.Location = New System.Drawing.Point(29, 84)
        Me.radTotal.Name = "radTotal"
        Me.radTotal.Size = New System.Drawing.Size(49, 17)
        Me.radTotal.TabIndex = 0
        Me.radTotal.TabStop = True
        Me.radTotal.Text = "Total"
        Me.radTotal.UseVisualStyleBackColor = True
        '
        'chkMap
        '
        Me.chkMap.AutoSize = True
        Me.chkMap.Checked = True
        Me.chkMap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMap.Location = New System.Drawing.Point(9, 19)
        Me.chkMap.Name = "chkMap"
        Me.chkMap.Size = New System.Drawing.Size(91, 17)
        Me.chkMap.TabIndex = 0
        Me.chkMap.Text = "Visualize Map"
        Me.chkMap.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(143, 12)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(50, 28)
        Me.btnCancel.TabIndex = 31
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.btnCancel)
        Me.GroupBox5.Controls.Add(Me.btnHelp)
        Me.GroupBox5.Controls.Add(Me.btnOK)
        Me.GroupBox5.Location = New System.Drawing.Point(228, 692)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(206, 47)
        Me.GroupBox5.TabIndex = 32
        Me.GroupBox5.TabStop = False
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.Label16)
        Me.GroupBox6.Controls.Add(Me.Label15)
        Me.GroupBox6.Controls.Add(Me.btnColor3)
        Me.GroupBox6.Controls.Add(Me.cboClassMethod)
        Me.GroupBox6.Controls.Add(Me.Label14)
        Me.GroupBox6.Controls.Add(Me.Label13)
        Me.GroupBox6.Controls.Add(Me.radDonotUpdate)
        Me.GroupBox6.Controls.Add(Me.radUpdateAllLegend)
        Me.GroupBox6.Controls.Add(Me.Label12)
        Me.GroupBox6.Controls.Add(Me.Label11)
        Me.GroupBox6.Controls.Add(Me.Label10)
        Me.GroupBox6.Controls.Add(Me.btnColor2)
        Me.GroupBox6.Controls.Add(Me.btnColor1)
        Me.GroupBox6.Controls.Add(Me.Label9)
        Me.GroupBox6.Controls.Add(Me.cboClasses)
        Me.GroupBox6.Controls.Add(Me.chkMap)
        Me.GroupBox6.Location = New System.Drawing.Point(343, 2)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(314, 128)
        Me.GroupBox6.TabIndex = 33
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Map properties"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(136, 101)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(36, 13)
        Me.Label16.TabIndex = 17
        Me.Label16.Text = "Colors"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(219, 86)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(38, 13)
        Me.Label15.TabIndex = 16
        Me.Label15.Text = "Middle"
        '
        'btnColor3
        '
        Me.btnColor3.BackColor = System.Drawing.Color.Yellow
        Me.btnColor3.Location = New System.Drawing.Point(229, 102)
        Me.btnColor3.Name = "btnColor3"
        Me.btnColor3.Size = New System.Drawing.Size(20, 18)
        Me.btnColor3.TabIndex = 15
        Me.btnColor3.UseVisualStyleBackColor = False
        '
        'cboClassMethod
        '
        Me.cboClassMethod.FormattingEnabled = True
        Me.cboClassMethod.Items.AddRange(New Object() {"Equal Interval", "Geometrical Interval", "Quantile", "Natural Breaks (Jenks)"})
        Me.cboClassMethod.Location = New System.Drawing.Point(121, 57)
        Me.cboClassMethod.Name = "cboClassMethod"
        Me.cboClassMethod.Size = New System.Drawing.Size(139, 21)
        Me.cboClassMethod.TabIndex = 14
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(118, 38)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(107, 13)
        Me.Label14.TabIndex = 13
        Me.Label14.Text = "Classification Method"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(6, 57)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(43, 13)
        Me.Label13.TabIndex = 12
        Me.Label13.Text = "Legend"
        '
        'radDonotUpdate
        '
        Me.radDonotUpdate.AutoSize = True
        Me.radDonotUpdate.Location = New System.Drawing.Point(15, 101)
        Me.radDonotUpdate.Name = "radDonotUpdate"
        Me.radDonotUpdate.Size = New System.Drawing.Size(93, 17)
        Me.radDonotUpdate.TabIndex = 11
        Me.radDonotUpdate.Text = "Do not update"
        Me.radDonotUpdate.UseVisualStyleBackColor = True
        '
        'radUpdateAllLegend
        '
        Me.radUpdateAllLegend.AutoSize = True
        Me.radUpdateAllLegend.Checked = True
        Me.radUpdateAllLegend.Location = New System.Drawing.Point(15, 78)
        Me.radUpdateAllLegend.Name = "radUpdateAllLegend"
        Me.radUpdateAllLegend.Size = New System.Drawing.Size(95, 17)
        Me.radUpdateAllLegend.TabIndex = 9
        Me.radUpdateAllLegend.TabStop = True
        Me.radUpdateAllLegend.Text = "Update legend"
        Me.radUpdateAllLegend.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(171, 19)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(109, 13)
        Me.Label12.TabIndex = 8
        Me.Label12.Text = "Color Ramp Definition"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(268, 86)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(26, 13)
        Me.Label11.TabIndex = 6
        Me.Label11.Text = "End"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(182, 86)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(29, 13)
        Me.Label10.TabIndex = 5
        Me.Label10.Text = "Start"
        '
        'btnColor2
        '
        Me.btnColor2.BackColor = System.Drawing.Color.Red
        Me.btnColor2.Location = New System.Drawing.Point(271, 102)
        Me.btnColor2.Name = "btnColor2"
        Me.btnColor2.Size = New System.Drawing.Size(20, 18)
        Me.btnColor2.TabIndex = 4
        Me.btnColor2.UseVisualStyleBackColor = False
        '
        'btnColor1
        '
        Me.btnColor1.BackColor = System.Drawing.Color.LimeGreen
        Me.btnColor1.Location = New System.Drawing.Point(187, 102)
        Me.btnColor1.Name = "btnColor1"
        Me.btnColor1.Size = New System.Drawing.Size(20, 18)
        Me.btnColor1.TabIndex = 3
        Me.btnColor1.UseVisualStyleBackColor = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(264, 38)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(40, 13)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Breaks"
        '
        'cboClasses
        '
        Me.cboClasses.FormattingEnabled = True
        Me.cboClasses.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31", "32"})
        Me.cboClasses.Location = New System.Drawing.Point(266, 57)
        Me.cboClasses.Name = "cboClasses"
        Me.cboClasses.Size = New System.Drawing.Size(42, 21)
        Me.cboClasses.TabIndex = 1
        Me.cboClasses.Text = "4"
        '
        'frmSelectSources
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(668, 746)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox5)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelectSources"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Display Deposition"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class

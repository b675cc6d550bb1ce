<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDSSExport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboTSType As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDSSFile As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblTimeInterval As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblDataSource As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblDataType As System.Windows.Forms.Label
    Friend WithEvents lblsDType As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblUnits As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cboStartDate As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cboEndDate As System.Windows.Forms.ComboBox
    Friend WithEvents chkGenerateGageFile As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDSSExport))
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboTSType = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtDSSFile = New System.Windows.Forms.TextBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblTimeInterval = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.lblDataSource = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.lblDataType = New System.Windows.Forms.Label
        Me.lblsDType = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.lblUnits = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.cboStartDate = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.cboEndDate = New System.Windows.Forms.ComboBox
        Me.chkGenerateGageFile = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 22)
        Me.Label1.Text = "Time series type"
        '
        'cboTSType
        '
        Me.cboTSType.Location = New System.Drawing.Point(136, 11)
        Me.cboTSType.Name = "cboTSType"
        Me.cboTSType.Size = New System.Drawing.Size(240, 24)
        Me.cboTSType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTSType.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 44)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(120, 22)
        Me.Label2.Text = "DSS file"
        '
        'txtDSSFile
        '
        Me.txtDSSFile.Location = New System.Drawing.Point(136, 41)
        Me.txtDSSFile.Name = "txtDSSFile"
        Me.txtDSSFile.Size = New System.Drawing.Size(200, 22)
        Me.txtDSSFile.TabIndex = 2
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(342, 40)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(34, 24)
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(10, 74)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(120, 22)
        Me.Label3.Text = "Time interval"
        '
        'lblTimeInterval
        '
        Me.lblTimeInterval.Location = New System.Drawing.Point(136, 74)
        Me.lblTimeInterval.Name = "lblTimeInterval"
        Me.lblTimeInterval.Size = New System.Drawing.Size(240, 22)
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(10, 98)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 22)
        Me.Label4.Text = "Data source"
        '
        'lblDataSource
        '
        Me.lblDataSource.Location = New System.Drawing.Point(136, 98)
        Me.lblDataSource.Name = "lblDataSource"
        Me.lblDataSource.Size = New System.Drawing.Size(240, 22)
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(10, 122)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 22)
        Me.Label5.Text = "Data type"
        '
        'lblDataType
        '
        Me.lblDataType.Location = New System.Drawing.Point(136, 122)
        Me.lblDataType.Name = "lblDataType"
        Me.lblDataType.Size = New System.Drawing.Size(110, 22)
        '
        'lblsDType
        '
        Me.lblsDType.Location = New System.Drawing.Point(256, 122)
        Me.lblsDType.Name = "lblsDType"
        Me.lblsDType.Size = New System.Drawing.Size(120, 22)
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(10, 146)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(120, 22)
        Me.Label6.Text = "Units"
        '
        'lblUnits
        '
        Me.lblUnits.Location = New System.Drawing.Point(136, 146)
        Me.lblUnits.Name = "lblUnits"
        Me.lblUnits.Size = New System.Drawing.Size(240, 22)
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(10, 174)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(120, 22)
        Me.Label7.Text = "Start date"
        '
        'cboStartDate
        '
        Me.cboStartDate.Location = New System.Drawing.Point(136, 171)
        Me.cboStartDate.Name = "cboStartDate"
        Me.cboStartDate.Size = New System.Drawing.Size(240, 24)
        Me.cboStartDate.TabIndex = 4
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(10, 204)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(120, 22)
        Me.Label8.Text = "End date"
        '
        'cboEndDate
        '
        Me.cboEndDate.Location = New System.Drawing.Point(136, 201)
        Me.cboEndDate.Name = "cboEndDate"
        Me.cboEndDate.Size = New System.Drawing.Size(240, 24)
        Me.cboEndDate.TabIndex = 5
        '
        'chkGenerateGageFile
        '
        Me.chkGenerateGageFile.Location = New System.Drawing.Point(136, 232)
        Me.chkGenerateGageFile.Name = "chkGenerateGageFile"
        Me.chkGenerateGageFile.Size = New System.Drawing.Size(240, 22)
        Me.chkGenerateGageFile.Text = "Generate gage file"
        Me.chkGenerateGageFile.TabIndex = 6
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(116, 264)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(77, 28)
        Me.btnOK.Text = "OK"
        Me.btnOK.TabIndex = 7
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(207, 264)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(77, 28)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.TabIndex = 8
        '
        'frmDSSExport
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(390, 302)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboTSType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtDSSFile)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblTimeInterval)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblDataSource)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lblDataType)
        Me.Controls.Add(Me.lblsDType)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lblUnits)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.cboStartDate)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.cboEndDate)
        Me.Controls.Add(Me.chkGenerateGageFile)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDSSExport"
        Me.Text = "Export to DSS"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

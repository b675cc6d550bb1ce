<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMainFlowPath
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMainFlowPath))
        Me.txtSmallThreshold = New System.Windows.Forms.TextBox
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblSmallThreshold = New System.Windows.Forms.Label
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.lblArea = New System.Windows.Forms.Label
        Me.txtArea = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'txtSmallThreshold
        '
        Me.txtSmallThreshold.Location = New System.Drawing.Point(229, 36)
        Me.txtSmallThreshold.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtSmallThreshold.Name = "txtSmallThreshold"
        Me.txtSmallThreshold.Size = New System.Drawing.Size(100, 22)
        Me.txtSmallThreshold.TabIndex = 0
        Me.txtSmallThreshold.Text = "450"
        Me.txtSmallThreshold.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(40, 146)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(83, 34)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'lblSmallThreshold
        '
        Me.lblSmallThreshold.AutoSize = True
        Me.lblSmallThreshold.Location = New System.Drawing.Point(24, 36)
        Me.lblSmallThreshold.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSmallThreshold.Name = "lblSmallThreshold"
        Me.lblSmallThreshold.Size = New System.Drawing.Size(106, 17)
        Me.lblSmallThreshold.TabIndex = 2
        Me.lblSmallThreshold.Text = "Number of cells"
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(153, 146)
        Me.cmdHelp.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(83, 34)
        Me.cmdHelp.TabIndex = 3
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(267, 146)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(83, 34)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblArea
        '
        Me.lblArea.AutoSize = True
        Me.lblArea.Location = New System.Drawing.Point(24, 79)
        Me.lblArea.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblArea.Name = "lblArea"
        Me.lblArea.Size = New System.Drawing.Size(118, 17)
        Me.lblArea.TabIndex = 5
        Me.lblArea.Text = "Area (square km)"
        '
        'txtArea
        '
        Me.txtArea.Location = New System.Drawing.Point(231, 79)
        Me.txtArea.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtArea.Name = "txtArea"
        Me.txtArea.Size = New System.Drawing.Size(97, 22)
        Me.txtArea.TabIndex = 6
        Me.txtArea.Text = "0.01"
        Me.txtArea.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'frmMainFlowPath
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(389, 191)
        Me.Controls.Add(Me.txtArea)
        Me.Controls.Add(Me.lblArea)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.lblSmallThreshold)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtSmallThreshold)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMainFlowPath"
        Me.Text = "Small Stream Threshold"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSmallThreshold As System.Windows.Forms.TextBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblSmallThreshold As System.Windows.Forms.Label
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblArea As System.Windows.Forms.Label
    Friend WithEvents txtArea As System.Windows.Forms.TextBox

End Class

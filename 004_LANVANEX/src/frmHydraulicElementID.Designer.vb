Partial Class frmHydraulicElementID
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lstSubElements As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkOverwrite As System.Windows.Forms.CheckBox
    Friend WithEvents txtHEP As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmHydraulicElementID))
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lstSubElements = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtHEP = New System.Windows.Forms.TextBox()
        Me.chkOverwrite = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(216, 334)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(50, 21)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(120, 334)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(47, 21)
        Me.btnHelp.TabIndex = 7
        Me.btnHelp.Text = "Help"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(32, 334)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(47, 21)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(280, 45)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Select Subelement tables for assigning HydroID/JunctionID/HydroEdgeID"
        '
        'lstSubElements
        '
        Me.lstSubElements.Location = New System.Drawing.Point(16, 64)
        Me.lstSubElements.Name = "lstSubElements"
        Me.lstSubElements.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstSubElements.Size = New System.Drawing.Size(264, 121)
        Me.lstSubElements.TabIndex = 10
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(13, 225)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(267, 35)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Hydraulic Element Point layer for assigning SubElementID/JunctionID/HydroEdgeID"
        '
        'txtHEP
        '
        Me.txtHEP.Enabled = False
        Me.txtHEP.Location = New System.Drawing.Point(16, 263)
        Me.txtHEP.Name = "txtHEP"
        Me.txtHEP.Size = New System.Drawing.Size(264, 20)
        Me.txtHEP.TabIndex = 13
        '
        'chkOverwrite
        '
        Me.chkOverwrite.AutoSize = True
        Me.chkOverwrite.Location = New System.Drawing.Point(16, 289)
        Me.chkOverwrite.Name = "chkOverwrite"
        Me.chkOverwrite.Size = New System.Drawing.Size(71, 17)
        Me.chkOverwrite.TabIndex = 14
        Me.chkOverwrite.Text = "Overwrite"
        Me.chkOverwrite.UseVisualStyleBackColor = True
        '
        'frmHydraulicElementID
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(349, 428)
        Me.Controls.Add(Me.chkOverwrite)
        Me.Controls.Add(Me.txtHEP)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lstSubElements)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmHydraulicElementID"
        Me.Text = "Assign SubElementID"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

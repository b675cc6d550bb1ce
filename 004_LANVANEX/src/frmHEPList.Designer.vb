Partial Class frmHEPList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Windows Form Designer generated code "
    Friend WithEvents cboHEP As System.Windows.Forms.ComboBox
    Private components As System.ComponentModel.IContainer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cboHEP = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cboHEP
        '
        Me.cboHEP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboHEP.Location = New System.Drawing.Point(16, 8)
        Me.cboHEP.Name = "cboHEP"
        Me.cboHEP.Size = New System.Drawing.Size(108, 21)
        Me.cboHEP.TabIndex = 0
        '
        'frmHEPList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(132, 38)
        Me.Controls.Add(Me.cboHEP)
        Me.Name = "frmHEPList"
        Me.Text = "HEP List"
        Me.ResumeLayout(False)

    End Sub
#End Region

End Class

''' <summary>
''' The database connection dialog, written from its callers (DBSetup, GroupUngroup, PreprocessDeposition,
''' StudyAreaIntersect, GenerateDepositionChart, BatchDeposition): the connection string is typed or chosen
''' in cboConnString. OK stores it as the ConnectionString parameter of the MiviBex function; Cancel sets
''' m_cancel. The callers read cboConnString.Text and m_cancel after ShowDialog.
''' </summary>
Public Class frmConnection
    Inherits System.Windows.Forms.Form
    Public m_cancel As Boolean = True
    Friend WithEvents cboConnString As New ComboBox With {.Name = "cboConnString", .Location = New Point(12, 28), .Width = 460}
    Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(316, 60), .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(397, 60), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Set Database Connection"
        ClientSize = New Size(484, 94)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Controls.Add(New Label With {.Text = "SQL Connection string:", .Location = New Point(12, 8), .AutoSize = True})
        Controls.AddRange({cboConnString, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        Dim s As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), ApConfigIXDEZO.K_EPAXMLFUNCTIONNAME, ApConfigIXDEZO.K_EPAXMLCONNECTIONSTRING, "")
        If s <> "" Then cboConnString.Items.Add(s)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        m_cancel = False
        ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), ApConfigIXDEZO.K_EPAXMLFUNCTIONNAME, ApConfigIXDEZO.K_EPAXMLCONNECTIONSTRING, Trim(cboConnString.Text))
    End Sub
End Class

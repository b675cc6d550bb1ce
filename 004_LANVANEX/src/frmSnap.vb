''' <summary>
''' Dialog of Snap HydroJunctions: the snap tolerance (map units) in txtSnap. Written from its caller
''' SnapJunctions.SnapJunctionsWk (no copy of it was in the project). OK only hides the form so the
''' text stays readable; Cancel also clears FRM_SNAP, which the caller reads as cancelled.
''' </summary>
Public Class frmSnap
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblSnap As New Label With {.Name = "lblSnap", .Text = "Snap tolerance (map units):", .Location = New Drawing.Point(12, 15), .AutoSize = True}
    Friend WithEvents txtSnap As New TextBox With {.Name = "txtSnap", .Location = New Drawing.Point(170, 12), .Width = 90}
    Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK", .Location = New Drawing.Point(104, 45)}
    Friend WithEvents btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Drawing.Point(185, 45)}

    Public Sub New()
        MyBase.New()
        Text = "Snap HydroJunctions"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Drawing.Size(275, 80)
        Controls.AddRange(New Control() {lblSnap, txtSnap, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ApConfigLANVANEX.FRM_SNAP = Nothing
        Me.Hide()
    End Sub
End Class

' Dialog that collects a sink prescreening area threshold; OK hides it only for numeric text,
' while Cancel also clears the shared ApConfigHydro.FRM_PRESCREEN reference before hiding.
Imports ESRI.ArcGIS.ArcCatalog
Imports System.Windows.Forms
Public Class frmSinkPreScreen
    Inherits System.Windows.Forms.Form

    'the prescreening dialog is the Cell area threhold for delineating sinks
#Region " Windows Form Designer generated code "

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigHydro.FRM_PRESCREEN = Nothing
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Text such as "250" or "1.5e3" passes, but blank or "abc" fails and keeps the dialog
        ' open.
        If IsNumeric(txtPreScreenArea.Text) Then
            Me.Hide()
        Else
            MsgBox("Enter a numeric value for area threshold in data units")
        End If

    End Sub

#End Region


End Class

' Dialog for choosing sink selection criteria (depth, area, volume and drainage area), each
' enabled by its own check box. OK checks only the ticked criteria, stops at the first non-numeric
' one with a message, and otherwise clears bCancel and hides. Cancel clears
' ApConfigHydro.FRM_SINKLSELECTION and hides, leaving bCancel True.
Imports ESRI.ArcGIS.ArcCatalog
Imports System.Windows.Forms
Public Class frmSinkSelection
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Starts True, so any close other than a fully valid OK leaves the dialog marked as cancelled.
    ''' </summary>
    Public bCancel As Boolean = True
    Private m_helptopic As String = "::/ARCHYDRO_rtf/Sink_Selection"

#Region " Windows Form Designer generated code"

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath() & ApConfig.helpFileName, m_helptopic)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigHydro.FRM_SINKLSELECTION = Nothing
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' An unticked criterion is skipped, so its text box may hold anything.
        If chkDepth.Checked Then
            If Not IsNumeric(txtDepth.Text) Then
                MsgBox("Enter a numeric value for depth and try again.")
                Exit Sub
            End If
        End If

        If chkArea.Checked Then
            If Not IsNumeric(txtArea.Text) Then
                MsgBox("Enter a numeric value for area and try again.")
                Exit Sub
            End If
        End If

        If chkVolume.Checked Then
            If Not IsNumeric(txtVolume.Text) Then
                MsgBox("Enter a numeric value for volume and try again.")
                Exit Sub
            End If
        End If

        If chkDrainageArea.Checked Then
            If Not IsNumeric(txtDrainageArea.Text) Then
                MsgBox("Enter a numeric value for drainage area and try again.")
                Exit Sub
            End If
        End If
        ' Reached only when every ticked criterion holds numeric text.
        bCancel = False
        Me.Hide()
    End Sub


#End Region

End Class

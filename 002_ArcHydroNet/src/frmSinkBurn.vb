Imports System.Windows.Forms
Public Class frmSinkBurn
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Stays True unless OK is pressed, so Cancel or closing the window reads as cancelled.
    ''' </summary>
    Public bCancel As Boolean = True

    ''' <summary>
    ''' The fill field choices are the lake fields the caller allows, in its order.
    ''' </summary>
    Public Sub New(ByVal showFields As ArrayList)
        MyBase.New()
        InitializeComponent()
        For Each sField As String In showFields
            cboFillField.Items.Add(sField)
        Next
        If cboFillField.Items.Count > 0 Then cboFillField.SelectedIndex = 0
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigHydro.FRM_SINKBURN = Nothing
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bCancel = False
        Me.Hide()
    End Sub

End Class

' Collects batch deposition settings from the user and reports whether they were accepted. The
' Browse button fills the output path from a folder picker, and OK accepts only a non-empty path
' to a folder that already exists. Only an accepted OK sets m_cancel to False before closing, so
' any other way of closing leaves it True. The CheckedChanged handlers enable or disable the
' controls that depend on each option.
Imports System.IO

Public Class frmBatchDeposition

    ''' <summary>
    ''' Starts True, and only btnOK_Click sets it to False, after both directory checks pass; Cancel
    ''' or closing the window leaves it True.
    ''' </summary>
    Public m_cancel As Boolean = True
    ''' <summary>
    ''' Passed to OpenHelpFile as the topic to open inside the help file.
    ''' </summary>
    Private m_helptopic As String = "::/ARCHYDRO_rtf/Batch_Deposition"

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click

        Try

            Me.FolderBrowserDialog1.Description = "Select export directory"
            Me.FolderBrowserDialog1.ShowDialog()
            ' The dialog's result is not checked; the text box changes only when SelectedPath is
            ' non-empty, so an empty path keeps the previous entry.
            If FolderBrowserDialog1.SelectedPath <> "" Then
                Me.txtOutputPath.Text = FolderBrowserDialog1.SelectedPath
            End If
            ' The tooltip repeats the whole path and is refreshed even when the path did not
            ' change.
            ToolTip1.SetToolTip(txtOutputPath, txtOutputPath.Text)
        Catch ex As Exception

        Finally

        End Try

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim pOutputWorkspace As String, pDirWorkspace As DirectoryInfo

        Try

            pOutputWorkspace = Me.txtOutputPath.Text

            ' An empty path is rejected here, before it reaches DirectoryInfo.
            If pOutputWorkspace = "" Then

                MsgBox("You need to specify an Output Directory.", , "Batch Deposition")

                Exit Sub

            End If

            ' Exists is False for a missing folder, and nothing is created, so the user must pick
            ' a folder that already exists.
            pDirWorkspace = New DirectoryInfo(pOutputWorkspace)
            If Not (pDirWorkspace.Exists) Then

                MsgBox("The specified Output Directory does not exist. Please select a valid export location.", , "Batch Deposition")
                Exit Sub

            End If

            'if ok button clicked proceed

            m_cancel = False
            ' m_cancel has just been cleared, so this close marks the dialog as accepted.
            Me.Close()

        Catch ex As Exception
            ' Errors such as invalid path characters from the DirectoryInfo constructor end up
            ' here, and m_cancel stays True.
            MsgBox("Onclick error: " & ex.ToString)
            Exit Sub
        End Try

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' The help file path is the application path joined to the configured help file name, and
        ' m_helptopic selects the page.
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigG.getAppPath & ApConfig.helpFileName, m_helptopic)
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' m_cancel is left at True, so the caller sees the dialog as cancelled.
        Me.Close()
    End Sub

    Private Sub lblFileType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFileType.Click

    End Sub

    Private Sub checkResultTableOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkResultTableOnly.CheckedChanged

        ' Result-table-only output turns off the three group boxes and the file type choice;
        ' unchecking turns them back on.
        If checkResultTableOnly.Checked Then
            Me.GroupBox3.Enabled = False
            Me.GroupBox4.Enabled = False
            Me.GroupBox5.Enabled = False
            Me.lblFileType.Enabled = False
            Me.cboFileType.Enabled = False
        Else
            Me.GroupBox3.Enabled = True
            Me.GroupBox4.Enabled = True
            Me.GroupBox5.Enabled = True
            Me.lblFileType.Enabled = True
            Me.cboFileType.Enabled = True
        End If

    End Sub

    Private Sub checkZoomToFeature_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkZoomToFeature.CheckedChanged
        ' The expansion factor and both zoom modes can be edited only while zooming to the feature
        ' is on.
        If Me.checkZoomToFeature.Checked Then
            Me.lblExtentFactor.Enabled = True
            Me.txtExpansionFactor.Enabled = True
            Me.radZoomtoExtentFeature.Enabled = True
            Me.radZoomToFeature.Enabled = True
        Else
            Me.lblExtentFactor.Enabled = False
            Me.txtExpansionFactor.Enabled = False
            Me.radZoomtoExtentFeature.Enabled = False
            Me.radZoomToFeature.Enabled = False
        End If
    End Sub

    Private Sub checkAddPieChart_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkAddPieChart.CheckedChanged
        ' The pie chart anchor bounds, header option and legend width fields can be edited only
        ' while a pie chart is being added.
        If Me.checkAddPieChart.Checked Then
            Me.CheckUsePieChartHeaders.Enabled = True
            Me.lblAnchor.Enabled = True
            Me.txtPieChartXMax.Enabled = True
            Me.txtPieChartXMin.Enabled = True
            Me.txtPieChartYMax.Enabled = True
            Me.txtPieChartYMin.Enabled = True
            Me.lblXMax.Enabled = True
            Me.lblXMin.Enabled = True
            Me.lblYMax.Enabled = True
            Me.lblYMin.Enabled = True
            Me.lblLegendMaxWidth.Enabled = True
            Me.lblLegendMinWidth.Enabled = True
            Me.lblLegend.Enabled = True
            Me.txtLegendMaxWidth.Enabled = True
            Me.txtLegendMinWidth.Enabled = True

        Else
            Me.CheckUsePieChartHeaders.Enabled = False
            Me.lblAnchor.Enabled = False
            Me.txtPieChartXMax.Enabled = False
            Me.txtPieChartXMin.Enabled = False
            Me.txtPieChartYMax.Enabled = False
            Me.txtPieChartYMin.Enabled = False
            Me.lblXMax.Enabled = False
            Me.lblXMin.Enabled = False
            Me.lblYMax.Enabled = False
            Me.lblYMin.Enabled = False
            Me.lblLegendMaxWidth.Enabled = False
            Me.lblLegendMinWidth.Enabled = False
            Me.lblLegend.Enabled = False
            Me.txtLegendMaxWidth.Enabled = False
            Me.txtLegendMinWidth.Enabled = False
        End If
    End Sub
End Class

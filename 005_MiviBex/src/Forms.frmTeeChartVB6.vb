' Hosts a TeeChart control, tChartDeposition, whose first series is treated as a pie. Callers fill
' it through SetValues, which replaces every point with values and labels taken pairwise from two
' lists and then sets the header and subheader. The form's buttons work on that same chart. Export
' writes it to a file whose format comes from the save dialog's filter choice, Edit opens the
' chart editor, and Cancel closes the form. Errors are handled differently in each place. Failures
' while loading points reach the caller, failures while setting titles are silently dropped, and
' export failures are shown in a message box.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports vb = Microsoft.VisualBasic
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports System.Windows.Forms
Imports TeeChart

Public Class frmTeeChartVB6

    ''' <summary>
    ''' Pass values and texts to series
    ''' </summary>
    ''' <param name="arrayValues">Values</param>
    ''' <param name="arrayText">Titles</param>
    ''' <param name="headerTitle">Chart Header Title</param>
    ''' <param name="subHeaderTitle">Chart SubHeader Title</param>
    ''' <remarks></remarks>
    Public Sub SetValues(ByVal arrayValues As ArrayList, ByVal arrayText As ArrayList, ByVal headerTitle As String, ByVal subHeaderTitle As String)

        ' The outer Try only rethrows, so errors from clearing the series or adding points
        ' propagate to the caller.
        Try

                Dim ctr As Long

            'Clear series and set new values
            tChartDeposition.Series(0).Clear()

            ' Each index i adds one point with value arrayValues(i) and label arrayText(i).
            ' arrayText therefore needs at least as many entries as arrayValues, and any extra
            ' labels are ignored. An empty arrayValues leaves the series empty.
            For ctr = 0 To arrayValues.Count - 1
                ' The third argument is the same fixed value for every point.
                tChartDeposition.Series(0).Add(arrayValues(ctr), arrayText(ctr), Convert.ToUInt32(536870912))
            Next

            ' Errors in this block are swallowed, so the points already added stay on the chart
            ' even if the title or pie settings fail.
            Try
                    With tChartDeposition.Header
                        .Text.ControlDefault(0) = headerTitle
                    End With
                    With tChartDeposition.SubHeader
                        .Text.ControlDefault(0) = subHeaderTitle
                    End With

                    ' If series 0 is not a pie, the resulting error skips the Show and Refresh
                    ' calls below and is discarded by the inner Catch.
                    tChartDeposition.Series(0).asPie.AutoMarkPosition = True

                Me.tChartDeposition.Show()
                Me.tChartDeposition.Refresh()

            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' A bare Throw keeps the original stack trace.
            Throw

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Export chart
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click

        Try


            ' The order of these entries defines FilterIndex 1 to 9 in the Select below.
            ' Reordering or adding entries requires changing the cases to match.
            SaveFileDialog1.Filter = "Images (*.bmp)|*.bmp|Images(*.jpg)|*.jpg|Images(*.wmf)|*.wmf|Images(*.emf)|*.emf|Images (*.gif)|*.gif|Images (*.png)|*.png|Images (*.pcx)|*.pcx|Images (*.eps)|*.eps|Images (*.pdf)|*.pdf"

            ' Cancelling the dialog ends the method without exporting anything.
            If SaveFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub

            With SaveFileDialog1

                .Filter = "Images (*.bmp)|*.bmp|Images(*.jpg)|*.jpg|Images(*.wmf)|*.wmf|Images(*.emf)|*.emf|Images (*.gif)|*.gif|Images (*.png)|*.png|Images (*.pcx)|*.pcx|Images (*.eps)|*.eps|Images (*.pdf)|*.pdf"

                If .FileName = "" Then Exit Sub
                ' FilterIndex counts from 1. For example, choosing "Images (*.png)" gives 6 and a
                ' PNG export.
                Select Case .FilterIndex
                    Case 1
                        tChartDeposition.Export.asBMP.SaveToFile(.FileName)
                    Case 2
                        tChartDeposition.Export.asJPEG.SaveToFile(.FileName)
                    Case 3
                        ' Cases 3 and 4 use the same metafile exporter and differ only in this
                        ' flag: False writes WMF and True writes EMF.
                        tChartDeposition.Export.asMetafile.Enhanced = False
                        tChartDeposition.Export.asMetafile.SaveToFile(.FileName)
                    Case 4
                        tChartDeposition.Export.asMetafile.Enhanced = True
                        tChartDeposition.Export.asMetafile.SaveToFile(.FileName)
                        'save as GIF
                    Case 5
                        tChartDeposition.Export.asGIF.SaveToFile(.FileName)
                        'save as PNG
                    Case 6
                        tChartDeposition.Export.asPNG.SaveToFile(.FileName)
                        'save as PCX
                    Case 7
                        tChartDeposition.Export.asPCX.SaveToFile(.FileName)
                        'save as EPS
                    Case 8
                        tChartDeposition.Export.asEPS.SaveToFile(.FileName)
                        'save as PDF
                    Case 9
                        tChartDeposition.Export.asPDF.SaveToFile(.FileName)
                    ' Any other index writes no file.
                    Case Else
                End Select
            End With

        Catch ex As Exception
            ' Export errors are reported to the user and not rethrown.
            MessageBox.Show(ex.Message)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Close Form that hosts the Chart
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Open its editors
    ''' </summary>
    ''' <param name="sender">Button</param>
    ''' <param name="e">Event</param>
    ''' <remarks></remarks>
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click

        'Display Chart Editor
        tChartDeposition.ShowEditor(0)

    End Sub
End Class

' Plots parallel value and label lists as a TeeChart pie, largest slice first, then sets titles
' and shows the chart. SetValues copies the values into a Double array, has SortByValue build an
' index order over it, and adds each value with its label to the first series in that order. Both
' lists must line up by position, since one sorted index picks both a value and its label.
Imports Steema.TeeChart.Tools
Public Class frmTeeChartPro3
    Public Sub SetValues(ByVal arrayValues As ArrayList, ByVal arrayText As ArrayList, ByVal headerTitle As String, ByVal subHeaderTitle As String, ByVal subHeaderrange As String)
        Try
            Dim i As Long, indexLocal As String
            Dim j As Long, val As Double, strLocal As String
            Dim arr() As Double, n As Long, sortedIdx() As Long

            Try
                TChartDeposition.Series(0).Clear()
                ' With an empty list, n is -1: nothing is sorted or added, and the chart is shown
                ' empty with its titles.
                n = arrayValues.Count - 1
                ReDim sortedIdx(0 To n)
                ReDim arr(0 To n)
                For j = 0 To n
                    ' CDbl fails on an entry that cannot be converted to a number, and the outer
                    ' handler rethrows that failure.
                    arr(j) = CDbl(arrayValues(j))
                Next j

                ' An Asc of -1 makes the sort descending.
                If n >= 0 Then Call SortByValue(arr, sortedIdx, n + 1, -1)
                indexLocal = ""
                For i = 0 To arrayValues.Count - 1
                    ' arrayText needs at least as many entries as arrayValues.
                    strLocal = arrayText(sortedIdx(i))
                    val = arr(sortedIdx(i))
                    TChartDeposition.Series(0).Add(val, strLocal)
                    indexLocal = indexLocal + vbCrLf + CStr(val) + ", " + strLocal
                Next i
                Try
                    With TChartDeposition
                        .Panel.Color = Color.White
                        With .Header
                            .Text = headerTitle
                            .AdjustFrame = True
                            .Alignment = StringAlignment.Center
                            .Color = Color.Yellow
                            .Gradient.StartColor = Color.Yellow
                            .Gradient.EndColor = Color.White
                        End With
                        With .SubHeader
                            .Visible = True
                            .Alignment = StringAlignment.Far
                            .Color = Color.Black
                            ' A non-empty range goes on a second subheader line under the title.
                            If subHeaderrange <> "" Then
                                .Text = subHeaderTitle + vbCrLf + subHeaderrange
                            Else
                                .Text = subHeaderTitle
                            End If
                        End With
                        With Pie1.Marks
                            'definite style
                            .Style = 0

                        End With

                        Pie1.AutoMarkPosition = True
                        .Show()
                        .Refresh()
                    End With
                Catch get_e_pr As System.Exception
                    ' A failure while styling or showing the chart stops here and does not reach
                    ' the caller.
                    Dim e As System.Exception
                    e = get_e_pr
                End Try
            Catch get_e_pr As System.Exception
                Dim e As System.Exception
                e = get_e_pr
                ' Throw passes the original exception on with its stack trace.
                Throw
            End Try
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Insertion sort that reorders indices, not values. Callers see the filled srtIndex because
    ''' arrays are references. Multiplying by Asc flips the comparison, so values 3, 5, 1 with Asc
    ''' -1 give indices 1, 0, 2, which is 5, 3, 1.
    ''' </summary>
    Sub SortByValue(ByVal inValue() As Double, ByVal srtIndex() As Long, ByVal n As Long, ByVal Asc As Integer)
        Dim i As Long, j As Long
        'n: nrows
        srtIndex(0) = 0
        For i = 1 To n - 1
            For j = i To 1 Step -1
                ' The strict comparison shifts equal values aside, so a later duplicate lands
                ' before an earlier one.
                If Asc * inValue(srtIndex(j - 1)) < Asc * inValue(i) Then
                    Exit For
                End If
                srtIndex(j) = srtIndex(j - 1)
            Next j
            ' When the inner loop runs to its end, j is 0, so element i goes to the front.
            srtIndex(j) = i
        Next i
    End Sub
End Class

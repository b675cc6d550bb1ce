' Test helper: answers the modal dialogs a call shows, in order (each step gets the next dialog);
' a dialog past the steps is closed as cancelled. Texts holds each dialog's title and message.
Imports System.Windows.Forms

Public Class DialogDriver
    Private ReadOnly mSteps As New Queue(Of Action(Of Form))
    Private ReadOnly mHandled As New HashSet(Of Form)
    Public ReadOnly Texts As New List(Of String)

    Public Sub New(ParamArray steps As Action(Of Form)())
        For Each s As Action(Of Form) In steps
            mSteps.Enqueue(s)
        Next
    End Sub

    Public Function Run(Of R)(ByVal [call] As Func(Of R)) As R
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, AddressOf Tick
        timer.Start()
        Try
            Return [call]()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
    End Function

    Public Sub Run(ByVal [call] As Action)
        Run(Function()
                [call]()
                Return True
            End Function)
    End Sub

    Private mStuck As Integer

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim frm As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
        If frm Is Nothing Then Return
        If Not mHandled.Contains(frm) Then
            mHandled.Add(frm)
            mStuck = 0
            Texts.Add(frm.Text & ": " & MessageOf(frm))
            If mSteps.Count > 0 Then
                ' Run after this tick: a dialog the step opens must not block the timer.
                frm.BeginInvoke(mSteps.Dequeue(), frm)
                Return
            End If
        End If
        ' A dialog past the steps, or one that stays open after its answer, is cancelled.
        mStuck += 1
        If mSteps.Count = 0 OrElse mStuck > 20 Then
            mStuck = 0
            Dim b As Button = AllControls(frm).OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = "Cancel")
            If b Is Nothing Then b = AllControls(frm).OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = "OK")
            If b IsNot Nothing Then frm.BeginInvoke(New Action(AddressOf b.PerformClick)) Else frm.BeginInvoke(New Action(AddressOf frm.Close))
        End If
    End Sub

    ''' <summary>A message box's message (Mono keeps it in the form's msgbox_text field), else "".</summary>
    Private Shared Function MessageOf(ByVal frm As Form) As String
        Dim f As Reflection.FieldInfo = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return If(f Is Nothing, "", CStr(f.GetValue(frm)))
    End Function

    ''' <summary>A step that clicks the dialog's button showing that text.</summary>
    Public Shared Function Click(ByVal sButton As String) As Action(Of Form)
        Return Sub(frm)
                   Dim b As Button = AllControls(frm).OfType(Of Button)().First(Function(x) x.Text.Replace("&", "") = sButton)
                   b.PerformClick()
               End Sub
    End Function

    Public Shared Function AllControls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function
End Class

' Stand-in for the Microsoft Script Control COM library (MSScriptControl.ScriptControl), which can't
' be had here (README: stubs). Eval hands the expression on to System.Data's expression engine
' (DataTable.Compute), which evaluates the arithmetic of a VBScript expression such as "100 * 0.0929".
Namespace MSScriptControl
    Public Class ScriptControl
        Public Property Language As String = "VBScript"

        Public Function Eval(ByVal Expression As String) As Object
            Dim r As Object = New System.Data.DataTable().Compute(Expression, "")
            If TypeOf r Is Decimal Then Return CDbl(r)
            Return r
        End Function
    End Class
End Namespace

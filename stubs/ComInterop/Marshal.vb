' Stand-in for the one member of System.Runtime.InteropServices.Marshal that the code calls.
' There is no COM on this machine: every ArcObjects object here is a plain .NET object of the
' stand-in, and Mono's Marshal.ReleaseComObject throws for any object that is not a COM object.
' This file is compiled into each part (a type in the project's own source is preferred over the
' framework's) so that releasing a reference does what it does for a released COM object: nothing
' more is held, and the count of references left, 0, is returned.
Namespace Global.System.Runtime.InteropServices
    Friend NotInheritable Class Marshal
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            If o Is Nothing Then Throw New ArgumentException("Value cannot be null.", "o")
            Return 0
        End Function
    End Class
End Namespace

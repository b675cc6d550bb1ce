' Stand-in for the string and file-name helpers of the ApFramework9 library (ApUtilsGen.pUtilsSup),
' part of the framework replacement (README: stubs).
Namespace ApFramework9
    Public Class ApUtilsSup
        ''' <summary>Splits s at any of the characters of sTokens into arr (empty parts dropped); returns the count.</summary>
        Public Function StringParser(ByVal s As String, ByVal sTokens As String, ByRef arr() As String) As Integer
            arr = If(s, "").Split(sTokens.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Return arr.Length
        End Function

        ''' <summary>True when the last parts of two names (after the last dot or separator) are the same, ignoring case.</summary>
        Public Function HasSameBaseName(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(BaseName(a), BaseName(b), StringComparison.OrdinalIgnoreCase)
        End Function
        Private Shared Function BaseName(ByVal s As String) As String
            s = If(s, "").Trim.TrimEnd("\"c, "/"c)
            Return s.Substring(s.LastIndexOfAny({"\"c, "/"c, "."c}) + 1)
        End Function

        ''' <summary>True when the name has none of the prohibited characters.</summary>
        Public Function FileNameOk(ByVal sName As String, Optional ByVal sProhibited As String = "\/:*?""<>|") As Boolean
            Return If(sName, "").IndexOfAny(sProhibited.ToCharArray()) < 0
        End Function

        Public Function StringReplaceChars(ByVal s As String, ByVal sFind As String, ByVal sReplace As String) As String
            Return If(s, "").Replace(sFind, sReplace)
        End Function

        ''' <summary>Replaces each of the characters of sChars with sReplace.</summary>
        Public Function StringReplaceCharsIndiv(ByVal s As String, ByVal sChars As String, ByVal sReplace As String) As String
            s = If(s, "")
            For Each c As Char In sChars
                s = s.Replace(c.ToString(), sReplace)
            Next
            Return s
        End Function

        Public Function ReturnTempPath() As String
            Return IO.Path.GetTempPath()
        End Function
    End Class
End Namespace

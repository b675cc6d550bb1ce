' Maps key strings to parameters and adds three lookups that scan the entries in enumeration order
' and return the first whose name, template value or runtime value equals the trimmed search text,
' ignoring case; no match or any exception gives Nothing.
Imports System.Collections.Generic

Public Class ApParams : Inherits Dictionary(Of String, ApParam)

    Public Function GetApParamByName(ByVal sName As String) As ApParam
        Dim cParamRes As ApParam = Nothing
        Try
            ' Only the search text is trimmed; stored values are compared untrimmed.
            sName = sName.Trim.ToUpper
            For Each apParamKey As String In Me.Keys
                Dim cAp As ApParam = Me(apParamKey)
                ' An entry whose Name is Nothing throws here, ending the whole search with
                ' Nothing.
                If cAp.Name.ToUpper = sName Then
                    cParamRes = cAp
                    Exit For
                End If
            Next
        Catch
            cParamRes = Nothing
        End Try
        Return (cParamRes)
    End Function

    Public Function GetApParamByTemplateValue(ByVal sName As String) As ApParam
        Dim cParamRes As ApParam = Nothing
        Try
            sName = sName.Trim.ToUpper
            For Each apParamKey As String In Me.Keys

                Dim cAp As ApParam = Me(apParamKey)
                If cAp.TemplateValue.ToUpper = sName Then
                    cParamRes = cAp
                    Exit For
                End If
            Next

        Catch
            cParamRes = Nothing
        End Try
        Return (cParamRes)
    End Function

    Public Function GetApParamByRuntimeValue(ByVal sName As String) As ApParam
        Dim cParamRes As ApParam = Nothing
        Try
            sName = sName.Trim.ToUpper
            For Each apParamKey As String In Me.Keys

                Dim cAp As ApParam = Me(apParamKey)
                ' Entries without a runtime value are skipped instead of ending the search.
                If cAp.RuntimeValue IsNot Nothing AndAlso cAp.RuntimeValue.ToUpper = sName Then
                    cParamRes = cAp
                    Exit For
                End If
            Next

        Catch
            cParamRes = Nothing
        End Try
        Return (cParamRes)
    End Function
End Class

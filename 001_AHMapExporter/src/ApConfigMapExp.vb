' Holds the item and key-value separators used to split parameter strings, and starts the
' ArcObjects Basic licence once per process through a shared flag and object.
Imports ESRI.ArcGIS.esriSystem

Public Class ApConfigMapExp : Inherits ApConfigBasic
    Public Const K_ItemSep As String = "|"
    Public Const K_KVSep As String = ";"

    Public Shared AOInitialized As Boolean = False
    Private Shared pAO As IAoInitialize

    Public Shared Function InitializeAO() As Boolean
        Dim bRes As Boolean = True
        Try
            ' A failed attempt leaves the flag False, so the next call tries to initialize again.
            If (Not AOInitialized) OrElse (pAO Is Nothing) Then
                pAO = New AoInitialize
                pAO.Initialize(esriLicenseProductCode.esriLicenseProductCodeBasic)
                AOInitialized = True

            End If
            bRes = True
        Catch ex As Exception
            bRes = False
            AOInitialized = bRes
        End Try
        Return bRes
    End Function


End Class

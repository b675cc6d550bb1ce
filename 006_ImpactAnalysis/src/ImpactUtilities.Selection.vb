Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Partial Public Class ImpactUtilities

    '/// <summary>
    '/// Returns a feature where the field value is equal to the given value.
    '/// </summary>
    '/// <param name="featLayer">Layer to search in</param>
    '/// <param name="fieldName">Field to look in</param>
    '/// <param name="fieldValue">Value to look for</param>
    '/// <returns>IFeature if found, null otherwise</returns>
    Public Shared Function SelectFeatureFromLayer(ByVal featLayer As IFeatureLayer, _
    ByVal fieldName As String, ByVal fieldValue As Object) As Object
        ' The cursor is declared outside Try so that Finally can release it on every path.
        Dim pCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing

        Try
            If featLayer Is Nothing Then
                MsgBox("Failed to get layer!", MsgBoxStyle.OkOnly, "Impact Analysis")
                Return Nothing
            End If

            Dim pFeature As IFeature
            Dim queryFilter As IQueryFilter = New QueryFilter
            'check if fields are nothing
            If IsDBNull(fieldValue) Then
                ' A comparison with "= NULL" matches no rows in SQL, so DBNull needs the "is null"
                ' form.
                queryFilter.WhereClause = fieldName & " is null"
            Else
                ' The value is inserted exactly as written. For example, field HUC_ID with value
                ' 42 gives "HUC_ID = 42".
                queryFilter.WhereClause = fieldName & " = " & fieldValue
            End If

            ' With a non-recycling cursor, the returned feature stays valid after the cursor is
            ' released in Finally.
            pCursor = featLayer.Search(queryFilter, False)
            ' Only the first match is returned. If nothing matches, NextFeature gives Nothing.
            pFeature = pCursor.NextFeature
            Return pFeature
        Catch ex As Exception
            MsgBox("SelectFeatureFromLayer: " & ex.ToString)
            Return Nothing
        Finally
            If Not pCursor Is Nothing Then
                ' This frees the cursor and its database resources right away, even when an error
                ' occurred.
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    '/// <summary>
    '/// Returns a row where the field value is equal to the given value.
    '/// </summary>
    '/// <param name="pTable">table to search in</param>
    '/// <param name="fieldName">Field to look in</param>
    '/// <param name="fieldValue">Value to look for</param>
    '/// <returns>IRow if found, null otherwise</returns>
    Public Shared Function SelectRowFromTable(ByVal pTable As ITable, _
    ByVal fieldName As String, ByVal fieldValue As Object) As Object
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

        Try
            If pTable Is Nothing Then
                MsgBox("Failed to get layer!", MsgBoxStyle.OkOnly, "Impact Analysis")
                Return Nothing
            End If

            Dim queryFilter As IQueryFilter = New QueryFilter
            'check if fields are nothing
            If IsDBNull(fieldValue) Then
                ' A comparison with "= NULL" matches no rows in SQL, so DBNull needs the "is null"
                ' form.
                queryFilter.WhereClause = fieldName & " is null"
            Else
                queryFilter.WhereClause = fieldName & " = " & fieldValue
            End If

            ' With a non-recycling cursor, the returned row stays valid after the cursor is
            ' released.
            pCursor = pTable.Search(queryFilter, False)
            Dim pRow As IRow = pCursor.NextRow
            Return pRow
        Catch ex As Exception
            ' Errors are shown in a message box and Nothing is returned.
            MsgBox("SelectRowFromTable: " & ex.ToString)
            Return Nothing
        Finally
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    '/// <summary>
    '/// Refresh a given map's table of contents
    '/// </summary>
    '/// <param name="m_MXDoc">Map document</param>
    '/// <param name="m_Map">Map to refresh</param>
    Public Shared Sub RefreshTOC(ByVal m_MXDoc As IMxDocument, ByVal m_Map As IMap)
        Try
            Dim pContentsView As IContentsView = m_MXDoc.CurrentContentsView
            ' The table of contents and the map display are refreshed separately. Any error in
            ' either is ignored.
            pContentsView.Refresh(m_Map)

            m_MXDoc.ActiveView.Refresh()
        Catch ex As Exception
        End Try
    End Sub

End Class

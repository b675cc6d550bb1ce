' Part of the ArcObjects stand-in (README: stubs), added for part 005: the table of a feature layer
' with a join shown (IDisplayRelationshipClass), as the layer's ITable gives it.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase
    Partial Public Class MemRelationshipClass
        ''' <summary>The left outer join of the origin's rows (their object ids and fields kept) with the
        ''' destination's fields: each row takes the first destination row whose key equals its own, nulls
        ''' when none (an inner join leaves that row out). A destination field whose name the origin has is
        ''' named table.field. Built in memory when asked, so it shows the rows as they are then.</summary>
        Friend Function JoinedTable(ByVal bInner As Boolean) As ITable
            Dim origin As ITable = CType(mOrigin, ITable), dest As ITable = CType(mDest, ITable)
            Dim fields As IFieldsEdit = CType(CType(origin.Fields, IClone).Clone(), IFieldsEdit)
            Dim destIndex As New List(Of Integer)
            For i As Integer = 0 To dest.Fields.FieldCount - 1
                Dim f As IField = dest.Fields.Field(i)
                If f.Type = esriFieldType.esriFieldTypeOID OrElse f.Type = esriFieldType.esriFieldTypeGeometry Then Continue For
                Dim c As IFieldEdit = CType(CType(f, IClone).Clone(), IFieldEdit)
                If origin.FindField(f.Name) >= 0 Then c.Name_2 = CType(mDest, IDataset).Name & "." & f.Name
                fields.AddField(c)
                destIndex.Add(i)
            Next
            ' Keys compare by their text, so an integer key meets the same number read as a long or a double.
            Dim KeyOf As Func(Of Object, String) = Function(v) If(v Is Nothing OrElse IsDBNull(v), Nothing, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
            Dim related As New Dictionary(Of String, IRow)
            Dim iDestKey As Integer = dest.FindField(mDestKey)
            Dim cur As ICursor = dest.Search(Nothing, False)
            Dim r As IRow = cur.NextRow()
            While r IsNot Nothing
                Dim k As String = KeyOf(r.Value(iDestKey))
                If k IsNot Nothing AndAlso Not related.ContainsKey(k) Then related(k) = r
                r = cur.NextRow()
            End While
            Dim joined As New MemTable(MemWorkspace.Open("in_memory/joins", esriWorkspaceType.esriLocalDatabaseWorkspace, Nothing), mOrigin.AliasName, fields)
            Dim nOrigin As Integer = origin.Fields.FieldCount, iKey As Integer = origin.FindField(mOriginKey)
            cur = origin.Search(Nothing, False)
            r = cur.NextRow()
            While r IsNot Nothing
                Dim jr As MemRow = joined.NewRow()
                For i As Integer = 0 To nOrigin - 1
                    jr.Values(i) = r.Value(i)
                Next
                Dim d As IRow = Nothing
                Dim k As String = KeyOf(r.Value(iKey))
                If k IsNot Nothing AndAlso related.TryGetValue(k, d) Then
                    For j As Integer = 0 To destIndex.Count - 1
                        jr.Values(nOrigin + j) = d.Value(destIndex(j))
                    Next
                ElseIf bInner Then
                    r = cur.NextRow()
                    Continue While
                End If
                jr.mOID = r.OID
                joined.StoreRow(jr)
                r = cur.NextRow()
            End While
            Return joined
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Partial Public Class FeatureLayer
        ''' <summary>The table of the join the layer shows; Nothing without one.</summary>
        Private Function JoinedTable() As ESRI.ArcGIS.Geodatabase.ITable
            Dim rc As ESRI.ArcGIS.Geodatabase.MemRelationshipClass = TryCast(mRelClass, ESRI.ArcGIS.Geodatabase.MemRelationshipClass)
            Return If(rc Is Nothing, Nothing, rc.JoinedTable(mJoinType = esriJoinType.esriLeftInnerJoin))
        End Function
    End Class
End Namespace

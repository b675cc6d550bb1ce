' Part of the ArcObjects stand-in (README: stubs): a feature layer is also the table of its
' feature class (ITable), as the host's feature layer is; every call goes to the feature class, or to
' the table of the join the layer shows (JoinFor005.vb).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto
    Partial Public Class FeatureLayer
        Implements ITable

        Private ReadOnly Property Table As ITable
            Get
                Return If(JoinedTable(), CType(FeatureClass, ITable))
            End Get
        End Property
        Private ReadOnly Property TableFields As IFields Implements IClass.Fields
            Get
                Return Table.Fields
            End Get
        End Property
        Private Function TableFindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return Table.FindField(Name)
        End Function
        Private Sub TableAddField(ByVal Field As IField) Implements IClass.AddField
            Table.AddField(Field)
        End Sub
        Private Sub TableDeleteField(ByVal Field As IField) Implements IClass.DeleteField
            Table.DeleteField(Field)
        End Sub
        Private ReadOnly Property TableHasOID As Boolean Implements IClass.HasOID
            Get
                Return Table.HasOID
            End Get
        End Property
        Private ReadOnly Property TableOIDFieldName As String Implements IClass.OIDFieldName
            Get
                Return Table.OIDFieldName
            End Get
        End Property
        Private ReadOnly Property TableCLSID As UID Implements IClass.CLSID
            Get
                Return Table.CLSID
            End Get
        End Property
        Private ReadOnly Property TableEXTCLSID As UID Implements IClass.EXTCLSID
            Get
                Return Table.EXTCLSID
            End Get
        End Property
        Private Function TableCreateRow() As IRow Implements ITable.CreateRow
            Return Table.CreateRow()
        End Function
        Private Function TableGetRow(ByVal OID As Integer) As IRow Implements ITable.GetRow
            Return Table.GetRow(OID)
        End Function
        Private Function TableCreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Return Table.CreateRowBuffer()
        End Function
        Private Function TableSearch(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return Table.Search(QueryFilter, Recycling)
        End Function
        Private Function TableUpdate(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Update
            Return Table.Update(QueryFilter, Recycling)
        End Function
        Private Function TableInsert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            Return Table.Insert(useBuffering)
        End Function
        Private Function TableRowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Table.RowCount(QueryFilter)
        End Function
        Private Sub TableDeleteSearchedRows(ByVal QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            Table.DeleteSearchedRows(QueryFilter)
        End Sub
        Private Function TableSelect(ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            Return Table.Select(QueryFilter, selType, selOption, selectionContainer)
        End Function
    End Class
End Namespace

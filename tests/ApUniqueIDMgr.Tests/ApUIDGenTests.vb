Imports Xunit
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ApUniqueIDMgr

Public Class ApUIDGenTests
    ''' <summary>A table with text fields (and LASTID as an integer), filled with the given rows.</summary>
    Private Shared Function NewTable(ByVal ws As IFeatureWorkspace, ByVal name As String, ByVal fieldNames As String(), ParamArray rows As Object()()) As ITable
        ' Only a field named LASTID gets a type set here; every other name keeps the type a new
        ' Field starts with.
        Dim flds As IFieldsEdit = New Fields
        For Each s As String In fieldNames
            Dim f As IFieldEdit = New Field
            f.Name_2 = s
            If s = "LASTID" Then f.Type_2 = esriFieldType.esriFieldTypeInteger
            flds.AddField(f)
        Next
        ' The table is created with no instance or extension class IDs and an empty configuration
        ' keyword.
        Dim t As ITable = ws.CreateTable(name, flds, Nothing, Nothing, "")
        For Each r As Object() In rows
            Dim row As IRow = t.CreateRow()
            For i As Integer = 0 To r.Length - 1
                ' Each value is matched by its position to the field name at the same index. A row
                ' shorter than fieldNames leaves the remaining fields unset, and a longer row
                ' throws when it indexes past fieldNames.
                row.Value(t.FindField(fieldNames(i))) = r(i)
            Next
            row.Store()
        Next
        Return t
    End Function

    ''' <summary>A geodatabase with the counter table, the layer key table and the layers CATCHMENT and POINTS.</summary>
    Private Shared Function NewGeodatabase(ByRef catchment As ITable, ByRef counters As ITable) As IFeatureWorkspace
        ' A new GUID in the file name gives every call its own personal geodatabase, so the tests
        ' never share or reuse counters.
        Dim ws As IFeatureWorkspace = CType(New AccessWorkspaceFactory().OpenFromFile("/data/uid_" & Guid.NewGuid().ToString("N") & ".mdb", 0), IFeatureWorkspace)
        ' The counters start at 100 for HYDROID and at 500 for OTHERS. The tests check their IDs
        ' and the stored LASTID against these two numbers.
        counters = NewTable(ws, "APUNIQUEID", {"IDNAME", "LASTID"}, New Object() {"HYDROID", 100}, New Object() {"OTHERS", 500})
        ' This row maps the layer name CATCHMENT to the counter HYDROID and names HYDROID as its
        ' ID field.
        NewTable(ws, "LAYERKEYTABLE", {"LAYERNAME", "LAYERKEY", "IDFLDNAME"}, New Object() {"CATCHMENT", "HYDROID", "HYDROID"})
        catchment = NewTable(ws, "Catchment", {"NAME"})
        Return ws
    End Function

    Private Shared Function LastID(ByVal counters As ITable, ByVal idName As String) As Integer
        ' The counter row is looked up by IDNAME, and LASTID is read from the first match. If no
        ' row matches, NextRow returns Nothing and reading Value throws.
        Dim q As IQueryFilter = New QueryFilter With {.WhereClause = "IDNAME = '" & idName & "'"}
        Return CInt(counters.Search(q, False).NextRow().Value(counters.FindField("LASTID")))
    End Function

    <Fact>
    Public Sub GetUniqueIDs_ByProgID_GivesConsecutiveIDs_AndStoresTheCounter()
        Dim catchment As ITable = Nothing, counters As ITable = Nothing
        NewGeodatabase(catchment, counters)
        ' The generator is created by its ProgID through COM activation, where the other tests use
        ' New. The cast also checks that the registered class implements IApUIDGen.
        Dim gen As IApUIDGen = CType(CreateObject("ApUniqueIDMgr.ApUIDGen"), IApUIDGen)
        Dim ids() As Double = Nothing

        ' The counter starts at 100, so asking for three IDs fills ids with 101, 102 and 103, and
        ' the last one, 103, is returned.
        Dim last As Double = gen.GetUniqueIDs("Catchment", catchment, 3, ids, "HYDROID", "", "")

        Assert.Equal(103.0, last)
        Assert.Equal({101.0, 102.0, 103.0}, ids)
        ' The counter table itself must hold the last ID handed out, so the next call continues
        ' from 103.
        Assert.Equal(103, LastID(counters, "HYDROID"))
        ' A name qualified with a dot finds the same layer key.
        Assert.Equal(104.0, gen.GetUniqueID("owner.CATCHMENT", catchment))
    End Sub

    <Fact>
    Public Sub GetNextID_NameWithoutCounter_DrawsFromOthers()
        Dim catchment As ITable = Nothing, counters As ITable = Nothing
        Dim ws As IFeatureWorkspace = NewGeodatabase(catchment, counters)
        Dim ids() As Integer = Nothing

        ' MARINEID has no row of its own in APUNIQUEID. The two IDs come from OTHERS instead: it
        ' starts at 500, so they are 501 and 502.
        Dim last As Integer = New ApUIDGen().GetNextID(CType(ws, IWorkspace), "MARINEID", 2, ids)

        Assert.Equal(502, last)
        Assert.Equal({501, 502}, ids)
        Assert.Equal(502, LastID(counters, "OTHERS"))
        ' Drawing from OTHERS must leave the HYDROID counter at its starting value.
        Assert.Equal(100, LastID(counters, "HYDROID"))
    End Sub

    <Fact>
    Public Sub GetUniqueID_WithoutCounterTable_ReturnsMinusOne()
        ' This database gets only the Catchment table, with no APUNIQUEID or LAYERKEYTABLE, so the
        ' generator has no counter to draw from.
        Dim ws As IFeatureWorkspace = CType(New AccessWorkspaceFactory().OpenFromFile("/data/empty_" & Guid.NewGuid().ToString("N") & ".mdb", 0), IFeatureWorkspace)
        Dim t As ITable = NewTable(ws, "Catchment", {"NAME"})
        Assert.Equal(-1.0, New ApUIDGen().GetUniqueID("Catchment", t))
    End Sub

    <Fact>
    Public Sub UniqueIDs_LoadsTheShippedConfig_AndSavesIt()
        ' GetSupportedUIDs needs no workspace, so the ID definitions come from configuration and
        ' not from a geodatabase.
        Dim ids As UniqueIDs = New ApUIDGen().GetSupportedUIDs()
        Assert.NotNull(ids.GetUniqueIDByFieldName("HYDROID"))
        Dim sXml As String = ids.ToXMLDoc().OuterXml
        Dim reloaded As New UniqueIDs
        ' The XML written by ToXMLDoc must load back into an empty UniqueIDs, and LoadXMLString
        ' reports success as True.
        Assert.True(reloaded.LoadXMLString(sXml))
        Assert.Equal("HYDROID", reloaded.GetUniqueIDByFieldName("HYDROID").IDName)
    End Sub
End Class

Imports Xunit
Imports ApUniqueIDMgr

''' <summary>Part 003's database branch (a connection string and a provider name) on the same PostgreSQL database.</summary>
Public Class UniqueIDDatabaseTests
    <Fact>
    Public Sub GetUniqueIDs_OnPostgreSQL_GivesConsecutiveIDsFromTheLayersCounter()
        ResetDatabase()
        ' With a connection string and the Npgsql provider name, the generator keeps its counter
        ' in the database's APUNIQUEID table.
        Dim gen As IApUIDGen = New ApUIDGen
        Dim first() As Double = Nothing, second() As Double = Nothing

        Dim last1 As Double = gen.GetUniqueIDs("Catchment", Nothing, 3, first, "HYDROID", ConnectionString, "Npgsql")
        ' The second call continues from the stored last ID. Three IDs give 1 to 3, two more give
        ' 4 and 5, and the call returns the last one handed out, 5.
        Dim last2 As Double = gen.GetUniqueIDs("Catchment", Nothing, 2, second, "HYDROID", ConnectionString, "Npgsql")

        Assert.Equal({1.0, 2.0, 3.0}, first)
        Assert.Equal({4.0, 5.0}, second)
        Assert.Equal(5.0, last2)
        Assert.Equal({"HYDROID|5", "OTHERS|0"}, Rows("SELECT IDNAME, LASTID FROM APUNIQUEID ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub GetNextID_TwoClientsAtOnce_GetDistinctIDs()
        ResetDatabase()
        Dim ids As New Concurrent.ConcurrentBag(Of Integer)
        Dim client As Action = Sub()
                                   Dim gen As IApUIDGen = New ApUIDGen
                                   For n As Integer = 1 To 50
                                       ids.Add(gen.GetNextID("HYDROID", 1, ConnectionString, "Npgsql"))
                                   Next
                               End Sub

        ' Two clients take 50 IDs each at the same time. Getting exactly 1 to 100 with no repeat
        ' shows that no increment of the counter is lost between them.
        Threading.Tasks.Task.WaitAll(Threading.Tasks.Task.Run(client), Threading.Tasks.Task.Run(client))

        Assert.Equal(Enumerable.Range(1, 100), ids.OrderBy(Function(i) i))
        ' OTHERS stays 0, since only the HYDROID row's counter moves.
        Assert.Equal({"HYDROID|100", "OTHERS|0"}, Rows("SELECT IDNAME, LASTID FROM APUNIQUEID ORDER BY 1"))
    End Sub
End Class

Imports Xunit
Imports ApUniqueIDMgr

''' <summary>Part 003's database branch (a connection string and a provider name) on the same PostgreSQL database.</summary>
Public Class UniqueIDDatabaseTests
    <Fact>
    Public Sub GetUniqueIDs_OnPostgreSQL_GivesConsecutiveIDsFromTheLayersCounter()
        ResetDatabase()
        Dim gen As IApUIDGen = New ApUIDGen
        Dim first() As Double = Nothing, second() As Double = Nothing

        Dim last1 As Double = gen.GetUniqueIDs("Catchment", Nothing, 3, first, "HYDROID", ConnectionString, "Npgsql")
        Dim last2 As Double = gen.GetUniqueIDs("Catchment", Nothing, 2, second, "HYDROID", ConnectionString, "Npgsql")

        Assert.Equal({1.0, 2.0, 3.0}, first)
        Assert.Equal({4.0, 5.0}, second)
        Assert.Equal(5.0, last2)
        Assert.Equal({"HYDROID|5", "OTHERS|0"}, Rows("SELECT IDNAME, LASTID FROM APUNIQUEID ORDER BY 1"))
    End Sub
End Class

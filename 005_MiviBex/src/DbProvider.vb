Imports System.Data.Common

''' <summary>
''' The database provider of the jobs' connections, chosen by the connection string: a string that names an
''' OLE DB Provider is opened through OleDb, any other (Host=...;Database=...) through Npgsql, PostgreSQL's
''' ADO.NET provider.
''' </summary>
Partial Public Class ApConfigIXDEZO
    Public Shared Function DbFactory(ByVal connectionString As String) As DbProviderFactory
        Dim b As New DbConnectionStringBuilder
        Try
            b.ConnectionString = connectionString
        Catch ex As ArgumentException
        End Try
        If b.ContainsKey("Provider") Then Return System.Data.OleDb.OleDbFactory.Instance
        Return Npgsql.NpgsqlFactory.Instance
    End Function

    ''' <summary>A new, closed connection on the string, of the provider the string chooses.</summary>
    Public Shared Function NewConnection(ByVal connectionString As String) As DbConnection
        Dim c As DbConnection = DbFactory(connectionString).CreateConnection()
        c.ConnectionString = connectionString
        Return c
    End Function

    ''' <summary>A command of the connection's provider with this SQL text.</summary>
    Public Shared Function NewCommand(ByVal sql As String, ByVal connection As DbConnection) As DbCommand
        Dim c As DbCommand = connection.CreateCommand()
        c.CommandText = sql
        Return c
    End Function
End Class

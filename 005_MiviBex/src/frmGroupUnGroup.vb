Imports System.Data.Common

''' <summary>
''' The Group/Ungroup Sources dialog, written from its caller (GroupUngroup) and the tables it works on:
''' GroupName (GROUP_ID, GROUP_NAME) and GroupIDRef (GROUP_ID, SOURCE_ID), read and written through the
''' stored queries of EPASQLString (SelectSources, SelectGroups, ComputeGroupIDMax, CheckGroupName,
''' InsertGroupName, InsertGroupIDRef, DeleteFromGroupIDRef, DeleteFromGroupName), which take their values
''' as parameters. Group makes a new group of the sources selected in the list; Ungroup deletes the
''' selected groups. The connection is the MiviBex ConnectionString the caller has just opened and saved.
''' </summary>
Public Class frmGroupUnGroup
    Inherits System.Windows.Forms.Form
    Private m_connection As DbConnection
    Private ReadOnly m_sourceIDs As New SortedList
    Private ReadOnly m_groupIDs As New SortedList
    Friend WithEvents lbSources As New ListBox With {.Name = "lbSources", .Location = New Point(12, 28), .Size = New Size(220, 240), .SelectionMode = SelectionMode.MultiExtended}
    Friend WithEvents lbGroups As New ListBox With {.Name = "lbGroups", .Location = New Point(252, 28), .Size = New Size(220, 200), .SelectionMode = SelectionMode.MultiExtended}
    Friend WithEvents txtGroupName As New TextBox With {.Name = "txtGroupName", .Location = New Point(252, 248), .Width = 220}
    Friend WithEvents btnGroup As New Button With {.Name = "btnGroup", .Text = "Group", .Location = New Point(12, 284)}
    Friend WithEvents btnUngroup As New Button With {.Name = "btnUngroup", .Text = "Ungroup", .Location = New Point(93, 284)}
    Friend WithEvents btnClose As New Button With {.Name = "btnClose", .Text = "Close", .Location = New Point(397, 284), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Group/Ungroup Sources"
        ClientSize = New Size(484, 318)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Controls.Add(New Label With {.Text = "Sources:", .Location = New Point(12, 8), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Groups:", .Location = New Point(252, 8), .AutoSize = True})
        Controls.Add(New Label With {.Text = "New group name:", .Location = New Point(252, 232), .AutoSize = True})
        Controls.AddRange({lbSources, lbGroups, txtGroupName, btnGroup, btnUngroup, btnClose})
        CancelButton = btnClose
    End Sub

    ''' <summary>A command of the stored query of that tag, with the values as its parameters (@Name, value, ...).</summary>
    Private Function Query(ByVal tag As String, ByVal ParamArray nameValues() As Object) As DbCommand
        Dim sql As String = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, tag)
        If sql = "" Then Throw New ApplicationException("SQL query string " & tag & " is not defined in EPASQLString table in ArcHydro Schema Database!")
        Dim cmd As DbCommand = ApConfigIXDEZO.NewCommand(sql, m_connection)
        For i As Integer = 0 To nameValues.Length - 2 Step 2
            Dim p As DbParameter = cmd.CreateParameter()
            p.ParameterName = nameValues(i)
            p.Value = nameValues(i + 1)
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    ''' <summary>Fills a list box with the (id, name) rows of a stored query, keeping name to id.</summary>
    Private Sub Fill(ByVal lb As ListBox, ByVal ids As SortedList, ByVal tag As String)
        lb.Items.Clear()
        ids.Clear()
        Using reader As DbDataReader = Query(tag).ExecuteReader()
            Do While reader.Read
                Dim name As String = Trim(CStr(reader.GetValue(1)))
                If Not ids.ContainsKey(name) Then
                    ids.Add(name, CLng(reader.GetValue(0)))
                    lb.Items.Add(name)
                End If
            Loop
        End Using
    End Sub

    Private Sub frmGroupUnGroup_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            m_connection = ApConfigIXDEZO.NewConnection(ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), ApConfigIXDEZO.K_EPAXMLFUNCTIONNAME, ApConfigIXDEZO.K_EPAXMLCONNECTIONSTRING))
            m_connection.Open()
            Fill(lbSources, m_sourceIDs, ApConfigIXDEZO.K_QUERY_SOURCE)
            Fill(lbGroups, m_groupIDs, ApConfigIXDEZO.K_QUERY_GROUPS)
        Catch ex As Exception
            ApConfigG.ShowMsg(ex.Message, MsgBoxStyle.Exclamation, Text)
        End Try
    End Sub

    Private Sub btnGroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGroup.Click
        Try
            Dim name As String = Trim(txtGroupName.Text)
            If name = "" OrElse lbSources.SelectedItems.Count = 0 Then
                ApConfigG.ShowMsg("Select the sources and type the name of the new group.", MsgBoxStyle.Information, Text)
                Return
            End If
            If CLng(Query(ApConfigIXDEZO.K_QUERY_CHECKGROUPNAME, "GroupName", name).ExecuteScalar()) > 0 Then
                ApConfigG.ShowMsg("The group " & name & " exists already.", MsgBoxStyle.Information, Text)
                Return
            End If
            Dim id As Long = CLng(Query(ApConfigIXDEZO.K_QUERY_COMPUTEGROUPIDMAX).ExecuteScalar()) + 1
            Query(ApConfigIXDEZO.K_QUERY_INSERTGROUPNAME, "GroupID", id, "GroupName", name).ExecuteNonQuery()
            For Each source As String In lbSources.SelectedItems
                Query(ApConfigIXDEZO.K_QUERY_INSERTGROUPIDREF, "GroupID", id, "SourceID", m_sourceIDs(source)).ExecuteNonQuery()
            Next
            txtGroupName.Text = ""
            Fill(lbGroups, m_groupIDs, ApConfigIXDEZO.K_QUERY_GROUPS)
        Catch ex As Exception
            ApConfigG.ShowMsg(ex.Message, MsgBoxStyle.Exclamation, Text)
        End Try
    End Sub

    Private Sub btnUngroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUngroup.Click
        Try
            For Each group As String In lbGroups.SelectedItems
                Query(ApConfigIXDEZO.K_QUERY_DELETEGROUPIDREF, "GroupID", m_groupIDs(group)).ExecuteNonQuery()
                Query(ApConfigIXDEZO.K_QUERY_DELETEGROUPNAME, "GroupID", m_groupIDs(group)).ExecuteNonQuery()
            Next
            Fill(lbGroups, m_groupIDs, ApConfigIXDEZO.K_QUERY_GROUPS)
        Catch ex As Exception
            ApConfigG.ShowMsg(ex.Message, MsgBoxStyle.Exclamation, Text)
        End Try
    End Sub

    ''' <summary>The connection is closed and the shared form cleared, so the next click builds the lists anew.</summary>
    Private Sub frmGroupUnGroup_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If m_connection IsNot Nothing Then m_connection.Close()
        ApConfigIXDEZO.frmGroupUnGroup = Nothing
    End Sub
End Class

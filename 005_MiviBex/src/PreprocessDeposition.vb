' Provides an ArcMap command that rebuilds deposition total and fraction tables in a database by
' running SQL text stored in a query table. The constructor sets captions, OnCreate keeps the
' ArcMap application and builds the help path, and OnClick does the work. OnClick reads six query
' entries and a cell-area parameter, opens one connection (falling back to a dialog), then runs
' the drop, boundary-select and compute steps in that order on it. Boundary source IDs read by the
' select step are spliced into both compute queries as a parenthesised list, so the select has to
' run before either compute step. A connection string that opens is written back to the
' configuration for the next run.
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Imports ESRI.ArcGIS.DataSourcesGDB

''' <summary>
''' Summary description for PreprocessDeposition.
''' </summary>
<ComClass(PreprocessDeposition.ClassId, PreprocessDeposition.InterfaceId, PreprocessDeposition.EventsId)> _
Public Class PreprocessDeposition
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "Class Constants"
    ''' <summary>
    ''' These three GUIDs give the COM class, interface and events their identities through the
    ''' ComClass attribute; changing any of them makes the command a different COM class to anything
    ''' that already refers to it.
    ''' </summary>
    Public Const ClassId As String = "7F3853B8-CF12-46FA-A07F-AB7848409AF2"
    Public Const InterfaceId As String = "4D6C92CA-2A65-4278-81D2-71C1130C075B"
    Public Const EventsId As String = "C7ED89D0-24E7-4E1D-B325-142A554A101F"
#End Region

    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application, and read by OnClick for the
    ''' document, status bar and configuration.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Dim m_apConfigIXDEZO As ApConfigIXDEZO
    ''' <summary>
    ''' Starts as the caption and is rewritten in OnCreate into a path inside the help file.
    ''' </summary>
    Private m_helpTopic As String
    '------------------------------------------------------------------------------------------------

#Region "Utility Class Registration"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap commands
    ''' category, where ArcMap looks for commands; Unreg removes that entry.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
    '------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()

        Try
            ' The caption is also used as the title of every message box OnClick shows and as the
            ' seed for the help topic.
            m_caption = "Preprocess Deposition"
            m_category = "MiviBex" 'localizable text
            m_message = "Preprocess Deposition" 'localizable text
            m_toolTip = "Preprocess Deposition" 'localizable text 
            m_name = "PreprocessDeposition" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

            m_helpTopic = m_caption

            ' The help ID is set together with m_helpFile in OnCreate.
            m_helpID = 215
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub

    '------------------------------------------------------------------------------------------------
    Overrides Sub OnCreate(ByVal hook As Object)

        Try
            ' Any other kind of hook leaves m_app, m_doc and the help file unset.
            If TypeOf hook Is IMxApplication Then


                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName

                ' Worked example: the caption "Preprocess Deposition" is trimmed and its spaces
                ' replaced, giving "::/ARCHYDRO_rtf/Preprocess_Deposition".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If

        Catch ex As Exception
            ApConfigG.ShowMsg(ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally

        End Try
    End Sub

    '------------------------------------------------------------------------------------------------
    Overrides Sub OnClick()

        Dim comd As DbCommand 'set command
        Dim cn As DbConnection
        Dim strConnection As String
        Dim tblSQLQueryString As ITable
        Dim strDropTotal As String
        Dim strDropFraction As String
        Dim strComputeTotal As String
        Dim strComputeFraction1 As String
        Dim strComputeFraction2 As String
        Dim strComputeFraction As String
        Dim strSelectBdry As String
        Dim strCellAreaKm2 As String
        Dim lngRows As Long
        ' Counts rows read from the boundary query; zero marks the first row, which opens the list
        ' with "(".
        Dim iBdryID As Long
        Dim strBdryIDString As String
        ' Collects the full exception text of each failed compute step, so the second step still
        ' runs after the first one fails and both errors are reported together.
        Dim strErrMessageAll As String

        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursor
            ' The same cursor is re-applied before each long step below.
            m_mouseCursor.SetCursor(2)
            '-------------------------------------------------------------------------------------
            'get the connection to the database
            strConnection = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "ConnectionString", "")

            ' Every query is looked up by key in the same table; an empty result for a required
            ' key stops the command before any connection is opened.
            tblSQLQueryString = ApConfigIXDEZO.SQLQueryTable
            strDropTotal = ApConfigIXDEZO.GetSQLQuery(tblSQLQueryString, "DropTotal")
            If strDropTotal = "" Then
                ApConfigG.ShowMessage("SQL query string to drop deposition total table is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub
            End If
            strDropFraction = ApConfigIXDEZO.GetSQLQuery(tblSQLQueryString, "DropFraction")
            If strDropFraction = "" Then
                ApConfigG.ShowMessage("SQL query string to drop deposition fraction table is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub
            End If
            strComputeTotal = ApConfigIXDEZO.GetSQLQuery(tblSQLQueryString, "ComputeTotal")
            If strComputeTotal = "" Then
                ApConfigG.ShowMessage("SQL query string to compute total deposition is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub
            End If

            strCellAreaKm2 = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "CellAreaKm2", "")
            ' A missing or non-numeric parameter falls back to 144; for example, "abc" becomes
            ' "144".
            If Not IsNumeric(strCellAreaKm2) Then
                '144 = 12km x 12 km 
                strCellAreaKm2 = 144
            End If

            ' Each occurrence of the token CellArea in the query text becomes the area string, so
            ' "Dep * CellArea" with the default turns into "Dep * 144".
            strComputeTotal = strComputeTotal.Replace("CellArea", strCellAreaKm2)

            strComputeFraction1 = ApConfigIXDEZO.GetSQLQuery(tblSQLQueryString, "ComputeFraction1")
            strComputeFraction2 = ApConfigIXDEZO.GetSQLQuery(tblSQLQueryString, "ComputeFraction2")
            strComputeFraction = strComputeFraction1 & " " & strComputeFraction2
            ' Only the joined text is checked, so either half may be empty alone; when both are
            ' empty the join is a single space, which trims to "".
            If Trim(strComputeFraction) = "" Then
                ApConfigG.ShowMessage("SQL query string to compute fraction is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub
            End If

            strComputeFraction = strComputeFraction.Replace("CellArea", strCellAreaKm2)

            strSelectBdry = ApConfigIXDEZO.GetSQLQuery(tblSQLQueryString, "SelectBoundaries")
            If strSelectBdry = "" Then
                ApConfigG.ShowMessage("SQL query string to query boundary sources is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub
            End If

            m_mouseCursor.SetCursor(2)
            ' First attempt uses the stored connection string; if Open throws, the user can enter
            ' another string in the dialog, which is tried once.
            cn = ApConfigIXDEZO.NewConnection(strConnection)

            Try
                m_app.StatusBar.Message(0) = "Trying to connect to database using connection string..."
                cn.Open()
            Catch ex As Exception
                Dim frmCon As New frmConnection
                ApConfigIXDEZO.FrmConnection = frmCon
                ApConfigIXDEZO.FrmConnection.ShowDialog()
                ' Cancelling the dialog clears the shared form reference and ends the command
                ' without an error message.
                If ApConfigIXDEZO.FrmConnection Is Nothing Then
                    ApConfigG.ShowMsg("SQL Connection string to the database is not defined in the XML!", vbOKOnly, m_caption, False, -1L)
                    Exit Sub
                ElseIf ApConfigIXDEZO.FrmConnection.m_cancel Then
                    ApConfigIXDEZO.FrmConnection = Nothing
                    Exit Sub
                End If
                Try
                    ' The string is taken from the dialog's combo box text, whether typed or
                    ' picked.
                    strConnection = frmCon.cboConnString.Text
                    cn = ApConfigIXDEZO.NewConnection(strConnection)
                    m_app.StatusBar.Message(0) = "Trying to connect to database using connection string..."
                    cn.Open()
                Catch ex2 As Exception
                    ApConfigG.ShowMsg("Could not open connection string:" & vbCrLf & strConnection, MsgBoxStyle.Exclamation, Me.m_caption, False, -1L)
                    Exit Sub
                End Try
            End Try

            ' Reached only after an Open succeeds, so only a string that connected is saved.
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "ConnectionString", strConnection, "")

            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Execute queries..."
            'execute drop total
            comd = ApConfigIXDEZO.NewCommand(strDropTotal, cn)
            comd.CommandTimeout = 0 'no time out
            ' Any error from the drop is ignored and execution goes on, so the compute steps run
            ' whether or not the table existed.
            Try
                lngRows = comd.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            'execute drop fraction
            comd = ApConfigIXDEZO.NewCommand(strDropFraction, cn)
            comd.CommandTimeout = 0 'no time out
            Try
                lngRows = comd.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            'execute select boundary, strSelectBdry
            Dim drDeposition As DbDataReader
            Dim dataValue As Object
            m_mouseCursor.SetCursor(2)
            'execute select bdry
            comd = ApConfigIXDEZO.NewCommand(strSelectBdry, cn)
            comd.CommandTimeout = 0 'no time out
            ' Unlike the other steps, a failure here is rethrown to the outer handler, which shows
            ' the message and skips both compute steps.
            Try
                drDeposition = comd.ExecuteReader()

                While drDeposition.Read
                    ' Only the first column is used; with IDs 5, 7 and 9 the loop builds "(5,7,9"
                    ' and the closing bracket is added after the loop.
                    dataValue = drDeposition.GetValue(0)
                    If iBdryID = 0 Then
                        strBdryIDString = "(" & dataValue
                    Else
                        strBdryIDString = strBdryIDString & "," & dataValue
                    End If
                    iBdryID = iBdryID + 1
                End While
                drDeposition.Close()
            Catch ex As Exception
                Throw
            End Try

            ' With no rows the list stays empty and neither compute query gets an ID filter.
            If strBdryIDString = "" Then
                'no boundaries to be edited.
            Else
                strBdryIDString = strBdryIDString & ")"
            End If

            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing total deposition from all unique sources..."

            ' The token BoundaryIDString in the total query takes the ID list, e.g. "WHERE
            ' Source_ID NOT IN (5,7,9)", which leaves those sources out of the total.
            strComputeTotal = strComputeTotal.Replace("BoundaryIDString", strBdryIDString)
            If strBdryIDString = "" Then
                strComputeTotal = strComputeTotal.Replace("WHERE Source_ID NOT IN ", "") 'take total value based on all source boundaries
            End If

            comd = ApConfigIXDEZO.NewCommand(strComputeTotal, cn)
            comd.CommandTimeout = 0 'no time out
            Try
                lngRows = comd.ExecuteNonQuery()
            Catch ex As Exception
                If strErrMessageAll = "" Then
                    strErrMessageAll = ex.ToString()
                Else
                    strErrMessageAll = strErrMessageAll & vbCrLf & ex.ToString()
                End If
            End Try

            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing deposition fraction for all unique sources..."

            ' The list is appended at the end rather than substituted, so the stored fraction text
            ' has to end just where the list belongs.
            strComputeFraction = strComputeFraction & " " & strBdryIDString

            If strBdryIDString = "" Then
                ' Without boundaries the trailing filter phrase is removed, so the fraction covers
                ' every source.
                strComputeFraction = strComputeFraction.Replace("AND ModelResult.Source_ID NOT IN ", "")
            End If
            Try
                comd = ApConfigIXDEZO.NewCommand(strComputeFraction, cn)
                comd.CommandTimeout = 0 'no time out
                lngRows = comd.ExecuteNonQuery()
            Catch ex As Exception
                If strErrMessageAll = "" Then
                    strErrMessageAll = ex.ToString()
                Else
                    strErrMessageAll = strErrMessageAll & vbCrLf & ex.ToString()
                End If
            End Try
            ' Both compute steps report here; an empty error text means both ran without an
            ' exception.
            If strErrMessageAll = "" Then
                MsgBox("Preprocess Deposition operation successfully completed.", vbOKOnly, m_caption)
            Else
                MsgBox(strErrMessageAll, vbOKOnly, m_caption)
            End If

        Catch ex As Exception
            ApConfigG.ShowMsg(ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally
            ' The connection is closed only if it is still open, which covers the early exits
            ' taken after it was opened.
            If Not comd Is Nothing Then
                comd = Nothing
            End If
            If (Not cn Is Nothing) Then
                If (cn.State = ConnectionState.Open) Then
                    cn.Close()
                    cn = Nothing
                End If
            End If
        End Try
    End Sub

    '------------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' enable all the time so if for example you add data to the project, loading the toolbars to add functionality
            ' the button becomes enabled
            Return True
        End Get
    End Property

    '------------------------------------------------------------------------------------------------
    Private Sub DisplayTotalWp(ByVal silent As Integer)


    End Sub

End Class

' ArcMap command that checks the database connection and then opens the form for grouping and
' ungrouping sources. OnCreate keeps the application and document from the hook and builds an
' ApConfigIXDEZO for them. OnClick reads the stored connection string and tests it by opening and
' closing a connection. If that fails, it falls back to frmConnection so the user can enter
' another string. A working string is written back to the configuration, and only then is the
' shared frmGroupUnGroup on ApConfigIXDEZO created if needed and shown modally, so OnClick depends
' on OnCreate having set m_app.
Imports System
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility.BaseClasses

''' <summary>
''' The ComClass attribute exposes the class to COM with the three GUIDs below, and Reg and Unreg
''' add it to and remove it from the ArcMap command category when the assembly is registered or
''' unregistered.
''' </summary>
<ComClass(GroupUngroup.ClassId, GroupUngroup.InterfaceId, GroupUngroup.EventsId)> _
Public Class GroupUngroup
    Inherits BaseCommand 'implements ICommand, ITool, IToolControl

#Region "COM GUIDs"
    Public Const ClassId As String = "eeff5ddb-bb99-4a1e-b1d5-d0cdbe24a22e"
    Public Const InterfaceId As String = "7a0c2592-4636-4ae4-8793-bbda7daf75b9"
    Public Const EventsId As String = "20824201-ac55-4cce-ae96-a1cf7b71a6c0"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Constructor and OnCreate"
    ''' <summary>
    ''' Document-related fields are first filled in OnCreate and are read again on each click.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigIXDEZO As ApConfigIXDEZO

    Private m_helpTopic As String

    '''/// <summary>
    '''///  Command class constructor
    '''/// </summary>
    Public Sub New()
        Try
            m_caption = "Group/Ungroup Sources"
            m_category = "MiviBex" 'localizable text 
            m_message = "Group/Ungroup Sources"
            m_toolTip = "Group/Ungroup Sources"
            m_name = "GroupUngroupSources" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")  
            ' The help topic starts as the caption and is replaced by a folder path in OnCreate
            ' when the hook is ArcMap.
            m_helpTopic = m_caption
            m_helpID = 218
        Catch ex As System.Exception
            MsgBox("GroupUngroupSources construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try

    End Sub
    '''/// <summary>
    '''/// Overriden Class Constructor
    '''/// </summary>
    '''/// <param name="hook"></param>
    '''/// <remarks></remarks>
    '''/// 
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            'is the Hook an Application Object
            If TypeOf hook Is IMxApplication Then
                'yes, so assign the app var...
                m_app = DirectCast(hook, IApplication)
                m_doc = DirectCast(m_app.Document, IMxDocument)
                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "::/ARCHYDRO_rtf/Group_Ungroup_Sources" 'if you want to goto the topic folder path
            End If
        Catch ex As Exception

            ApConfigG.ShowMsg("GroupUngroupSources creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
#End Region

#Region "Overriden Class Methods"
    ''' <summary>
    ''' Group/Ungroup Sources Form for Stream Network Aggregation Type: Manual
    ''' </summary>
    '''<remarks></remarks>
    Public Overrides Sub OnClick()
        Try


            ' Document, focus map and active view are read again here, so the command acts on the
            ' map that is in focus at click time; if OnCreate never set m_app, this throws and the
            ' outer Catch reports it.
            m_doc = DirectCast(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = DirectCast(m_map, IActiveView)
            m_mouseCursor = New MouseCursor

            Dim workspace As DbConnection
            Dim connStr As String


            ' The last connection string that opened is kept in the configuration as the MiviBex
            ' ConnectionString parameter, and it is tried first.
            connStr = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "ConnectionString")

            m_mouseCursor.SetCursor(2)

            workspace = ApConfigIXDEZO.NewConnection(connStr)

            ' The first attempt uses the stored string, and any failure to open falls through to
            ' the connection dialog.
            Try
                m_app.StatusBar.Message(0) = "Trying to connect to database using connection string..."
                workspace.Open()

            Catch connException As Exception

                ' A fresh dialog is built on each failure, and because ShowDialog is modal, the
                ' checks below run only after it closes.
                ApConfigIXDEZO.frmConnection = New frmConnection

                ApConfigIXDEZO.frmConnection.ShowDialog()
                If ApConfigIXDEZO.frmConnection Is Nothing Then
                    ApConfigG.ShowMsg("SQL Connection string to the database is not defined in the XML!", , m_caption)
                    Return
                End If

                ' On cancel, the dialog reference is cleared and the click ends without saving
                ' anything or opening the group form.
                If ApConfigIXDEZO.frmConnection.m_cancel Then
                    ApConfigIXDEZO.frmConnection = Nothing
                    Return
                End If

                Try
                    ' The user's choice in the combo box replaces connStr, so both the retry and
                    ' the later save use it; a second failure ends the click and shows that
                    ' string.
                    connStr = ApConfigIXDEZO.frmConnection.cboConnString.Text
                    workspace = ApConfigIXDEZO.NewConnection(connStr)
                    m_app.StatusBar.Message(0) = "Trying to connect to database using connection string..."

                    workspace.Open()

                Catch connException2 As Exception

                    ApConfigG.ShowMsg("Could not open connection string:" & vbCrLf & connStr, MsgBoxStyle.Exclamation, m_caption)
                    Return
                End Try
            End Try

            ' This is reached only after an Open succeeded, so only a string that opened is saved
            ' and tried first on the next click. The connection is closed right away because it
            ' served only as a test, and no connection object is passed to the form here.
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "ConnectionString", connStr)
            workspace.Close()

            ' The form lives in a shared ApConfigIXDEZO field, so one instance is reused across
            ' clicks for as long as the field stays set.
            If ApConfigIXDEZO.frmGroupUnGroup Is Nothing Then
                'Initiate a new instance of the form.

                ApConfigIXDEZO.frmGroupUnGroup = New frmGroupUnGroup()
            End If
            ApConfigIXDEZO.frmGroupUnGroup.ShowDialog()
            If ApConfigIXDEZO.frmGroupUnGroup Is Nothing Then Return


        Catch ex As Exception
            ' Clearing the shared form on any error makes the next click build a new instance
            ' instead of reusing the old one.
            ApConfigIXDEZO.frmGroupUnGroup = Nothing
            ApConfigG.ShowMsg("GroupUngroupSources activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")

        Finally
        End Try

    End Sub
    ''' <summary>
    ''' The command is always available, whatever the state of the map or document.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region
End Class

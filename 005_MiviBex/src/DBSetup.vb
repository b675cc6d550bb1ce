Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ApFramework9
Imports System.Runtime.InteropServices
''' <summary>
''' Set Database Connection.
''' </summary>
''' <remarks></remarks>
<ComClass(DBSetup.ClassId, DBSetup.InterfaceId, DBSetup.EventsId)> _
Public Class DBSetup
   Inherits BaseCommand
#Region "COM GUIDs"
    ''' <summary>
    ''' Must stay equal to the Guid attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "834cc339-accc-4558-b1ff-1693a4cb08d0"
    Public Const InterfaceId As String = "bf50855c-d37b-49d4-9827-51d86ab96030"
    Public Const EventsId As String = "fefcd73c-c5fb-4a58-9afa-c844a2e3c905"
#End Region

#Region "class members"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigIXDEZO As ApConfigIXDEZO 'now we have a local version
    Private m_helpTopic As String       'help topic

#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region


    Public Sub New()

        Try
            'base tool
            Me.m_caption = "Set Database Connection"
            Me.m_category = "MiviBex" 'localizable text
            Me.m_message = "Set Database Connection"  'localizable text
            Me.m_toolTip = "Set Database Connection" 'localizable text
            Me.m_name = "SetDBConnection" 'unique id, non-localizable (e.g. "MyCategory_MyTool")
            m_helpTopic = m_caption    'caption
            m_helpID = 219
            Dim assembly As System.Reflection.Assembly = Me.GetType().Assembly
            Me.m_bitmap = New System.Drawing.Bitmap(assembly.GetManifestResourceStream("MiviBex.database_connection_with_check.bmp"))

        Catch ex As Exception
            MsgBox("ApTool construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            'create application data type only if process comtext is running ARCMAP
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then

                Me.m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)
                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                ' For example, "Set Database Connection" becomes
                ' "::/ARCHYDRO_rtf/Set_Database_Connection".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("Set connection creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    Public Overrides Sub OnClick()

        Try
            ' m_app is only set when OnCreate received an ArcMap hook; otherwise this throws and
            ' the handler reports the failure.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursor

            SetupConnectionString(m_caption)
        Catch ex As Exception
            ApConfigG.ShowMsg("Setup connection activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property


    Public Function SetupConnectionString(ByVal title As String) As Long

        Dim pConnection As String, curCOM As frmConnection

        Try
            'get database connection string
            pConnection = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "ConnectionString", "")

            ' The form lives in a shared field of ApConfigIXDEZO, so it is created here only
            ' when that field is empty. The Finally block clears the field on every exit,
            ' including errors, so each click builds a new form.
            If ApConfigIXDEZO.frmConnection Is Nothing Then
                curCOM = New frmConnection
                ApConfigIXDEZO.frmConnection = curCOM
            End If
            ' The dialog opens prefilled with the ConnectionString parameter of the MiviBex
            ' function node in the configuration.
            ApConfigIXDEZO.frmConnection.cboConnString.Text = pConnection
            ApConfigIXDEZO.frmConnection.ShowDialog()

            ' The field was set just above, so this branch is reached only if it was cleared while
            ' the dialog was open.
            If ApConfigIXDEZO.frmConnection Is Nothing Then
                MsgBox("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, Me.m_caption)
            ElseIf ApConfigIXDEZO.frmConnection.m_cancel = True Then
                ApConfigIXDEZO.frmConnection = Nothing
            End If


        Catch ex As Exception
            ApConfigG.ShowMsg("Setup connection failure: " + ex.Message, MsgBoxStyle.Exclamation, title, False, -1)
        Finally
            'leave this as nothing so that it will reload everytime

            ApConfigIXDEZO.frmConnection = Nothing
        End Try
    End Function

End Class

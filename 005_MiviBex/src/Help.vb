' ArcMap command that opens the help file at the About IXDEZO Aggregator topic. OnCreate builds
' the topic path from a fixed title and stores it with the help file name. OnClick passes both to
' the program manager's OpenHelpFile, so OnClick depends on OnCreate having run with an ArcMap
' hook.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Carto


''' <summary>
''' Registered as a COM class with the GUIDs below, and placed in the ArcMap command category by Reg
''' and Unreg.
''' </summary>
<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help
    Inherits BaseCommand 'implements ICommand, ITool, IToolControl

#Region "COM GUIDs"
    Public Const ClassId As String = "5e96be68-f53e-4c04-acc0-cd62a1cc0c1a"
    Public Const InterfaceId As String = "67dba60d-871d-4fd9-a357-bba710fe26b4"
    Public Const EventsId As String = "a030b381-a98b-44d9-8bcb-418c5c7ae7fd"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Required for ArcGIS Component Category Registrar support
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'Required for ArcGIS Component Category Registrar support
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Constructor and OnCreate"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigIXDEZO As ApConfigIXDEZO

    Private m_helpTopic As String
    Public Sub New()

        Try
            m_caption = "Help"
            m_category = "MiviBex"
            m_message = "Help"
            m_toolTip = "Help"
            m_name = "Help"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = DirectCast(hook, IApplication)
                m_doc = DirectCast(m_app.Document, IMxDocument)
                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName

                m_helpTopic = "About IXDEZO Aggregator"
                ' IIf falls back to the caption "Help" when the title is empty, so the topic path
                ' always has a name; with the fixed title set just above, the fallback is not
                ' taken.
                m_helpTopic = CStr(IIf(m_helpTopic = "", m_caption, m_helpTopic))
                ' Trimmed, spaces become underscores and the folder prefix is added: "About IXDEZO
                ' Aggregator" becomes "::/ARCHYDRO_rtf/About_IXDEZO_Aggregator".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

                m_helpID = 174
            End If

        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
#End Region

#Region "Overriden Class Methods"
    Public Overrides Sub OnClick()
        Try
            Try
                ' The file path is the application folder joined directly to the help file name,
                ' so it is valid only if getAppPath ends in a separator; m_helpTopic is still
                ' Nothing here if OnCreate did not get an ArcMap hook.
                ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigG.getAppPath() & ApConfig.helpFileName, m_helpTopic)
            Catch ex As Exception
                ' An exception whose message equals the ApCancel code, compared as text without
                ' regard to case, is treated as the user cancelling and nothing is shown; any
                ' other message is shown as information.
                If StrComp(ex.Message, CStr(ApFramework9.ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End Try
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Help is always enabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region
End Class

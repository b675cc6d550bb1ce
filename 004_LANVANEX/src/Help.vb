' Provides a Help command that opens the application's compiled help file at a fixed topic. The
' registration hooks add it to the ArcMap command category, and the constructor sets the display
' texts. OnCreate resolves the help file name and topic path once, when hosted in ArcMap. OnClick
' then opens the file from the application folder using that stored topic.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.COMClasses
Imports ApplicationMaker

Imports System
Imports System.IO
Imports System.Runtime.InteropServices

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Constants
Imports Microsoft.VisualBasic.FileIO.FileSystem


<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "EEEAB7A7-7EFB-446A-A17F-5AFA2A6B6D16"
    Public Const InterfaceId As String = "DD86C085-E282-4F78-A68C-047DF63460DB"
    Public Const EventsId As String = "9C6D6401-CFAE-4709-8471-EA82D8AC7546"
#End Region

    ''' <summary>
    ''' Called during COM registration so the command is listed under the ArcMap commands category;
    ''' Unreg removes it again.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView

    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    Private m_helpTopic As String

    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Help"
            m_category = "LANVANEX"
            m_message = "Help"
            m_toolTip = "Help"
            m_name = "Help"
            m_helpID = 194
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try

            ' Only an ArcMap host is handled; under any other host these fields stay unset and
            ' m_helpTopic remains Nothing.
            If TypeOf (hook) Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")

                m_helpFile = ApConfig.helpFileName

                m_helpTopic = "About Connectivity"

                ' Falls back to the caption when no topic is given, so an empty topic would become
                ' Help.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Builds the path inside the help file, for example About Connectivity becomes
                ' ::/ARCHYDRO_rtf/About_Connectivity.
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1)
        End Try


    End Sub


    Public Overrides Sub OnClick()
        Try
            Dim strApplicationPath As String
            strApplicationPath = ApConfigG.getAppPath()
            m_utilsGen.OpenHelpFile(0, strApplicationPath & ApConfig.helpFileName, m_helpTopic)
        Catch ex As Exception
            ' A cancel arrives as an exception whose message is the ApCancel code as text; the
            ' case-insensitive comparison suppresses that case and shows every other message.
            If StrComp(ex.Message, CStr(ApFramework9.ApErrorCode.ApCancel), vbTextCompare) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, m_caption)
        Finally
            'raised when the user cancels out of the Open File dialog... no need to notify the user
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

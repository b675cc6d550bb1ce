' Adds an ArcMap Help command to the ImpactAnalysis category that opens the help file at the
' Impact Analysis tools topic. OnCreate stores the application and document, sets up the
' configuration wrapper and builds the topic path. OnClick then opens the help file found under
' the application path at that topic, so OnCreate must already have run with an ArcMap hook.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ApFramework9

#End Region

<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help : Inherits BaseCommand   'AH Command


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration to list the class among ArcMap commands; Unreg reverses it.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register
        MxCommands.Register(regKey)


    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister
        MxCommands.Unregister(regKey)

    End Sub

#End Region

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed GUIDs for the ComClass attribute, identifying this command's COM class, interface and
    ''' events.
    ''' </summary>
    Public Const ClassId As String = "afa9885d-3035-4139-ad76-48cf6b99442c"
    Public Const InterfaceId As String = "40ef87af-ce0a-4dff-af80-1296300a66a2"
    Public Const EventsId As String = "3b22e26c-9487-4983-bd15-602ea6d70cfa"
#End Region

#Region "Class Constructor"
    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Help"
            m_category = "ImpactAnalysis" 'localizable text 
            m_message = "Help"
            m_toolTip = "Help"
            m_name = "Help"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigImpact As ApConfigImpact    ''class wraps general ap parameter configurtion
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String

#Region "Overides"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ' Hooks that are not ArcMap are ignored, which leaves m_helpTopic as Nothing when
            ' OnClick runs.
            If TypeOf hook Is IMxApplication Then
                'Initialize the private application variable
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                '' Class wraps general ap parameter configurtion
                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")

                'Get the help file
                m_helpFile = ApConfig.helpFileName 'get the help file

                m_helpTopic = "About Impact Analysis Tools"
                ' Falls back to the caption only when the topic is empty. Here "About Impact
                ' Analysis Tools" becomes "::/ARCHYDRO_rtf/About_Impact_Analysis_Tools".
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 241

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()

        Try

            ' The file path is built by joining the application path and the configured help file
            ' name directly, with no separator added between them.
            m_utilsGen.OpenHelpFile(0, ApConfigBasic.getAppPath() & ApConfig.helpFileName, m_helpTopic)

        Catch ex As Exception
            ' A cancel is recognised by its message and ends silently; any other error is shown in
            ' an information box.
            If StrComp(ex.Message, ESRI.ArcGIS.SystemUI.esriExceptionType.esriExceptionCancel, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
            Exit Sub
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Help is always available, because no document or selection state is checked.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

End Class

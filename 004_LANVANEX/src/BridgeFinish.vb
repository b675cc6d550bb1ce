' An ArcMap command that marks the current bridge capture as finished by setting shared flags on
' ApConfigLANVANEX. It does no other work and shows no prompt. It pairs with the Cancel command:
' each click sets its own flag and clears the other, so the two are not both True after either
' click. ArcMap loads it through the COM category registration and passes its hook to OnCreate
' before clicks arrive.
Imports System.Runtime.InteropServices

<ComClass(BridgeFinish.ClassId, BridgeFinish.InterfaceId, BridgeFinish.EventsId)> _
Public Class BridgeFinish
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "441f4c16-3cf5-4be4-92bc-b45fbd89c084"
    Public Const InterfaceId As String = "96b73f9a-5146-4580-9869-7df02c22eb44"
    Public Const EventsId As String = "71d5b795-dc43-4015-92d0-8280da3993e0"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration to list the class among ArcMap commands.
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

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument 
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeView As ESRI.ArcGIS.Carto.IActiveView
    Private m_mouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' Created in OnCreate; the flags are set through the type name, not this instance.
    ''' </summary>
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    Private m_helpTopic As String

    public Sub New()
        MyBase.New
        ' Sets the caption and category ArcMap reads. The "LANVANEX" category places it next to
        ' Cancel.
        Try
            m_caption = "Finish"
            m_category = "LANVANEX"
            m_message = "Finish"
            m_toolTip = "Finish"
            m_name = "Finish"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap hook fills these fields. OnClick works without them.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "Bridge Finish"
                ' Keeps "Bridge Finish" and uses the caption only when the topic is empty.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If

        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Setting finish and clearing cancel together keeps the pair consistent. For example,
            ' after Cancel then Finish, finish is True and cancel is False.
            ApConfigLANVANEX.BOOL_BRIDGE_FINISH=true
            ApConfigLANVANEX.BOOL_BRIDGE_CANCEL=false    
        Catch ex As Exception
            ' Errors whose text equals the ApCancel code are suppressed as a user cancel. Any
            ' other error is shown.
            If StrComp(ex.Message,CStr(ApFramework9.ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message,MsgBoxStyle.Information,m_caption)
            End If
        Finally
        End Try
    End Sub
    
    ''' <summary>
    ''' Returns True, so the command stays enabled whatever the map state.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
	    Get
		    Return True
	    End Get
    End Property
End Class

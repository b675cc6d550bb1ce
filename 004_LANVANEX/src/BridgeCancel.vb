' An ArcMap command that, after a yes/no prompt, marks the current bridge capture as cancelled by
' setting shared flags on ApConfigLANVANEX. It does no editing itself; other code reads
' BOOL_BRIDGE_CANCEL and BOOL_BRIDGE_FINISH. The COM registration functions put the class in the
' ArcMap commands category so ArcMap can list it. ArcMap calls OnCreate with its application hook
' before any click.
Imports System.Runtime.InteropServices

<ComClass(BridgeCancel.ClassId, BridgeCancel.InterfaceId, BridgeCancel.EventsId)> _
Public Class BridgeCancel
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "8a014974-7a48-4087-924b-0b04c9ecd5e4"
    Public Const InterfaceId As String = "1db93d73-61ac-4f65-a51d-492a591393a4"
    Public Const EventsId As String = "4a8e2ec5-298f-470d-beff-3bb519b22ecf"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class key to the ArcMap commands
    ''' category.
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
    ''' Built in OnCreate; OnClick reaches the flags through the type name, not through this
    ''' instance.
    ''' </summary>
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    Private m_helpTopic As String

    public Sub New()
        MyBase.New
        ' Fills the BaseCommand fields ArcMap shows. The shared category groups this command with
        ' Finish.
        Try
            m_caption = "Cancel"
            m_category = "LANVANEX"
            m_message = "Cancel"
            m_toolTip = "Cancel"
            m_name = "Cancel"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Fields are set only when the hook is ArcMap. Otherwise they stay Nothing, which
            ' OnClick does not depend on.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "Bridge Cancel"
                ' IIf falls back to the caption only if the topic is empty, so here it stays
                ' "Bridge Cancel".
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If

        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Both answers clear the finish flag, so after any click finish is False. Only Yes
            ' sets cancel to True.
            If MsgBox("Digitized HEPs will be deleted. Do you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ApConfigLANVANEX.BOOL_BRIDGE_CANCEL=true
                ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False
            else
                ApConfigLANVANEX.BOOL_BRIDGE_CANCEL=false
                ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False
            end if
        Catch ex As Exception
            ' A message equal to the ApCancel code as text, compared without case, counts as a
            ' user cancel and stays silent. Any other error is shown under the caption.
            If StrComp(ex.Message,CStr(ApFramework9.ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message,MsgBoxStyle.Information,m_caption)
            End If
        Finally
        End Try
    End Sub
    
    ''' <summary>
    ''' Returns True in every state, so the button can be clicked even with no map loaded.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
	    Get
		    Return True
	    End Get
    End Property
End Class

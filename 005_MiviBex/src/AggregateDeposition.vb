' An ArcMap command that, when clicked, checks that the current document is saved and then shows a
' message with its caption and class name. OnCreate stores the application and document from the
' hook and builds an ApConfigIXDEZO for it. OnClick relies on that stored application, re-reads
' the document and focus map on every click, and only proceeds past the save check. Each entry
' point shows its own failures in a message instead of letting them escape.
Imports System.Runtime.InteropServices


Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto


''' <summary>
''' The three GUID constants below feed this attribute, so changing any of them registers the
''' command as a different COM class.
''' </summary>
<ComClass(AggregateDeposition.ClassId, AggregateDeposition.InterfaceId, AggregateDeposition.EventsId)> _
Public Class AggregateDeposition
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "15FEB4F6-C098-4F9D-B09A-E19903B07276"
    Public Const InterfaceId As String = "1FC5973E-886C-466E-84A2-0B13D9372F35"
    Public Const EventsId As String = "327E9E44-574D-4089-B36D-7E6657724304"
#End Region

#Region "Class constructor"
    ''' <summary>
    ''' BaseCommand supplies the command's caption, category, message, tooltip and name to ArcMap
    ''' through these fields.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try

            MyBase.m_caption = "Aggregate Deposition"
            MyBase.m_category = "MiviBex"
            MyBase.m_message = "Aggregate Deposition"
            MyBase.m_toolTip = "Aggregate Deposition"
            MyBase.m_name = "AggregateDeposition"

        Catch ex As Exception
            MsgBox("AggregateDeposition construction failure: " + ex.Message, vbExclamation, "Warning")
        Finally
        End Try
    End Sub
#End Region

#Region "Private data members"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_apConfigIXDEZO As ApConfigIXDEZO
#End Region

#Region "Handle registration"
    ''' <summary>
    ''' Registers the command in the ArcMap commands category so it appears under the MiviBex
    ''' category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Undoes Reg when the assembly is unregistered from COM.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Overridden Class Methods"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application hook sets the fields; any other hook leaves them Nothing.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("AggregateDeposition creation failure: " + ex.Message, vbExclamation, "Warning", False, -1L)
        Finally
        End Try

    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Re-read on each click because the open document or its focus map may have changed
            ' since OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' A False result ends the click before the message below is shown.
            If Not CType(ApConfig.apProgMgr, ApFramework9._ApProgWorkMgr).pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip) Then Exit Sub

            ' For example, it shows "Aggregate Deposition" with the namespace-qualified class name
            ' on the next line.
            ApConfigG.ShowMsg(m_caption & vbCrLf & Me.GetType.ToString, MsgBoxStyle.OkOnly, "", False, -1L)


        Catch ex As Exception
            ApConfigG.ShowMsg("AggregateDeposition activation failure: " + ex.Message, vbExclamation, "Warning", False, -1L)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The command stays enabled whatever the document's state; the save check happens only on
    ''' click.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            Return True

        End Get
    End Property
#End Region

End Class

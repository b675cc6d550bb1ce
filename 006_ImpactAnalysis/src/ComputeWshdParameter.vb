' Provides an ArcMap command that characterizes an impact watershed by passing configured
' watershed-level fields to a global parameter routine. OnCreate binds the command to the ArcMap
' application and builds its help topic. OnClick refreshes the map references, requires a saved
' document, reads the ActiveNode attribute from the ImpactAnalysis configuration and loads the
' WshParams field set before calling ComputeWshdParamsWp. ComputeWshdParamsWk builds its
' configuration path from the same ActiveNode value, so OnClick must run first to set
' m_activenode. All configuration is read through the shared ApConfig.apProgMgr XML manager.
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ApFramework9
Imports ApUniqueIDMgr

Imports ADODB
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports System.IO.Path



<ComClass(ComputeWshdParameter.ClassId, ComputeWshdParameter.InterfaceId, ComputeWshdParameter.EventsId)> _
Partial Public Class ComputeWshdParameter
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand
    ''' <summary>
    ''' Watershed parameter fields, reloaded on each click from the WshParams ApFields node of the
    ''' active dataset.
    ''' </summary>
    Private m_paramApFields As ApFields
    ''' <summary>
    ''' TagName of the active ApFunctionDataset, read from the ActiveNode attribute in OnClick and
    ''' reused by ComputeWshdParamsWk; it stays Nothing until a click has read it.
    ''' </summary>
    Private m_activenode As String

#Region "COM GUIDs"
    Public Const ClassId As String = "e2a086cf-a188-4fb6-860b-4281c00201dc"
    Public Const InterfaceId As String = "cd326517-40c5-4b0d-afda-e67f143c64d9"
    Public Const EventsId As String = "756552e7-e527-456c-9845-f4ffd2c23bb4"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration; MxCommands adds the class to the ArcMap commands component
    ''' category so ArcMap can list it, and Unreg removes it again.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register and unregister the Tool 
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigImpact As ApConfigImpact

    Private m_utilsGen As New ApUtilsGen


    Private m_helpTopic As String

    ''' <summary>
    ''' Only the display strings are set here; an exception inside the Try is shown in a message box
    ''' instead of being thrown.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try

            m_caption = "Characterize Impact Watershed"
            m_category = "ImpactAnalysis"  'localizable text
            m_message = "Characterize Impact Watershed"
            m_toolTip = "Characterize Impact Watershed"
            m_name = "CharacterizeImpactWatershed"

        Catch ex As Exception

            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            ' Setup runs only for an ArcMap application hook; for any other hook m_app stays
            ' Nothing and no help data is set.
            If TypeOf (hook) Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")

                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "Characterize Impact Watershed"
                ' An empty topic falls back to the caption before formatting.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Spaces become underscores inside the compiled help path, e.g. "Characterize
                ' Impact Watershed" gives "::/ARCHYDRO_rtf/Characterize_Impact_Watershed".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 244
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()

        Try

            ' The map, active view and cursor are refreshed on every click so the command follows
            ' whichever document and focus map are current.
            If Not m_app.Document Is Nothing And m_app Is Nothing = False Then
                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_activeView = m_map
                m_mouseCursor = New MouseCursor


                Dim blnSavedDoc As Boolean
                blnSavedDoc = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip, False)

                ' The command stops here unless the saved-document check returns True.
                If blnSavedDoc = False Then
                    Exit Sub
                End If

                Dim sXPath1 As String
                sXPath1 = "FrameworkConfig/" & ApConfig.configNodeName & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"
                Dim xmlnode As MSXML2.IXMLDOMNode
                xmlnode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sXPath1)
                ' ActiveNode holds the TagName of the ApFunctionDataset whose settings this click
                ' uses.
                m_activenode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(xmlnode, "ActiveNode")
                'Get all Watershed level parameters
                'Use the active ApFunctionDataset as the setup
                Dim sFieldsPath As String
                ' With ActiveNode "X", this path selects ApFunctionDataset[@TagName='X'] and then
                ' its WshParams ApFields element.
                sFieldsPath = "FrameworkConfig/" & ApConfig.configNodeName & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='WshParams']/ApFields[@TagName='ApFields']"
                Dim inNode As MSXML2.IXMLDOMNode
                inNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sFieldsPath)
                If inNode IsNot Nothing Then
                    m_paramApFields = ApConfig.apProgMgr.GetApFields(inNode)
                Else
                    ' Without that node there are no fields to compute, so the command tells the
                    ' user and stops.
                    MsgBox("WshParams node not defined under ApFunctions!")
                    Exit Sub
                End If
                ' ComputeWshdParamsWp is called with 0 only after m_activenode and m_paramApFields
                ' are both set.
                Call ComputeWshdParamsWp(0)

            End If

        Catch ex As Exception
            ' A cancellation arrives as an exception whose message equals ApErrorCode.ApCancel
            ' (compared case-insensitively); it ends the command silently, while any other error
            ' is shown.
            If StrComp(ex.Message, ApErrorCode.ApCancel, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try

    End Sub

    'Reports whether or not the command is enabled
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is enabled in every state; OnClick makes its own checks.
            Return True
        End Get
    End Property


    '''<summary>process </summary>
    ''' <param name="apLayers">Input apLayers containing points feature layer</param>
    ''' <param name="title">Title/caption of the operation </param>
    ''' <param name="cApFields">output Apfields in ApFields</param>
    ''' <returns>a string value to be written into usage table or log file</returns>
    ''' <remarks></remarks>
    Public Function ComputeWshdParamsWk(ByVal apLayers As ApLayers, ByVal title As String, ByVal cApFields As ApFields) As String

        Dim iRec As Integer
        Dim msg As String

        ' Errors are caught and returned as text rather than thrown, so the caller always gets a
        ' string for its usage table or log.
        Try

            ' GlobalPointDelineation node is under ImpactConditions in xml
            Dim sFieldsPath As String
            ' Depends on m_activenode having been set by OnClick; the point data path is read from
            ' the GlobalPointDelineation function of that dataset.
            sFieldsPath = "FrameworkConfig/" & ApConfig.configNodeName _
                                & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" _
                                & (m_activenode) & "']" _
                                & "/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
            Dim inNode As MSXML2.IXMLDOMNode
            Dim sPointDataPath As String

            ' When the DataPath node is missing, an empty path is passed on.
            sPointDataPath = ""
            inNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sFieldsPath)
            'Handle < and > in data path properly
            If inNode IsNot Nothing Then
                sPointDataPath = inNode.text
            End If
            Dim clsGlobalWshParam As ArcHydroTools9.clsGlobalParameter
            clsGlobalWshParam = New ArcHydroTools9.clsGlobalParameter
            ' The computation is delegated to clsGlobalParameter together with the program
            ' manager, the configuration node, the current map and the application, using the
            ' ImpactConditions section.
            iRec = clsGlobalWshParam.GlobalParameterWk(ApConfig.apProgMgr, apLayers, ApConfig.configNodeName, title, True, Nothing, cApFields, sPointDataPath, _
                                                       m_map, m_app, "ImpactConditions", True)

            ' This text is returned whenever GlobalParameterWk completes without throwing.
            msg = "Characterize Impact Watershed successfully completed!"

            ComputeWshdParamsWk = msg
            Exit Function

        Catch ex As Exception
            msg = ex.ToString
            ComputeWshdParamsWk = msg
            Exit Function
        End Try

    End Function

End Class

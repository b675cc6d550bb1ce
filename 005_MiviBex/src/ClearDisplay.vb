Imports System.Linq
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ApFramework9
Imports System.Runtime.InteropServices
''' <summary>
''' ClearDisplay: removes the joins from the model grid layer and resets its renderer
''' </summary>
<ComClass(ClearDisplay.ClassId, ClearDisplay.InterfaceId, ClearDisplay.EventsId)> _
Public Class ClearDisplay
   Inherits BaseCommand
#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities for the class, its interface and its events, passed to the ComClass
    ''' attribute; changing them makes ArcMap treat this as a different command.
    ''' </summary>
    Public Const ClassId As String = "1F98BA87-F1B4-4A13-BE15-5EDAE93854DC"
    Public Const InterfaceId As String = "F69BDDEA-C8A6-41CF-B997-E4662232DD49"
    Public Const EventsId As String = "A9B41E37-948E-4C02-87B7-1E28A5F70192"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs at COM registration and adds the class to the ArcMap commands category so it can be
    ''' placed on a toolbar.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Runs at COM unregistration and removes the class from the ArcMap commands category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "class members"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Created in OnCreate only when the hook is ArcMap; ClearJoinWk calls it to strip the joins.
    ''' </summary>
    Private m_apConfigIXDEZO As ApConfigIXDEZO 'now we have a local version
    Private m_helpTopic As String       'help topic
#End Region

    Public Sub New()
        Try
            'base tool
            Me.m_caption = "Clear Display"
            Me.m_category = "MiviBex" 'localizable text
            Me.m_message = "Clear Display"  'localizable text
            Me.m_toolTip = "Clear Display" 'localizable text
            Me.m_name = "ClearDisplay" 'unique id, non-localizable (e.g. "MyCategory_MyTool")
            ' Starts as the caption; OnCreate turns it into a path inside the help file, e.g.
            ' "Clear Display" becomes "::/ARCHYDRO_rtf/Clear_Display".
            m_helpTopic = m_caption
            Dim assembly As System.Reflection.Assembly = Me.GetType().Assembly
            ' If the embedded bitmap cannot be loaded, the exception is caught below and the
            ' command is still built, just without its icon.
            Me.m_bitmap = New System.Drawing.Bitmap(assembly.GetManifestResourceStream("MiviBex.ArcView_switch_selection.bmp"))
        Catch ex As Exception
            MsgBox("ApTool construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'create application data type only if process comtext is running ARCMAP
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                ' Set only when the hook is ArcMap; otherwise m_app stays Nothing, and OnClick
                ' fails at m_app.Document and reports it through its Catch.
                Me.m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)
                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 175

            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("ClearJoin creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub

    Public Overrides Sub OnClick()

        Try
            ' The document, focus map and view are read again on every click, so the command acts
            ' on whichever map is active at that moment.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursor
            ' Passing 0 means not silent, so a message returned by the worker is shown to the
            ' user.
            ClearJoinWp(0)

        Catch ex As Exception
            ApConfigG.ShowMsg("ClearJoin activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    '-----------------------------------------------------------------------------
    ' Property: Enabled
    '  Enables or disables command
    ' Parameters: none
    ' Called by: ArcMap
    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    '-----------------------------------------------------------------------------
    ' Name: ClearJoinWp
    ' Description: WP for Join
    ' Parameters: silent - 0 shows the returned message
    ' Returns: nothing
    '
    ' Created:     16-Feb-2010
    '-----------------------------------------------------------------------------
    Private Sub ClearJoinWp(ByVal silent As Integer)

        Dim theMessage As String
        Dim apLayers As ApLayers
        Dim apLayer As ApLayer
        Dim inCol As dCollection
        Dim lResults As Long

        Try

            ' A missing program manager means the framework is not loaded, so the method stops
            ' before building anything that depends on it.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'initialize application layers and collection
            apLayers = New ApLayers
            ' Asks for one feature layer tagged "ModelGrid"; that tag is the key ClearJoinWk later
            ' uses to fetch it from the resolved set.
            apLayer = apLayers.Create("ModelGrid", True, _
                                      ApFramework9.ApLayerType.apFeatureLayer)

            apLayers.Add(apLayer, apLayer.TagName)

            inCol = New dCollection
            ' Each value is keyed by a framework resource string: title, full help file path, help
            ' topic, a verify value of 0, map name and the ArcHydroTools.xml config node, all
            ' handed to GetApLayersByCollection.
            inCol.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            inCol.Add(String.Concat(ApConfigG.getAppPath(), ApConfig.helpFileName), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))

            inCol.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))

            inCol.Add(0, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))

            inCol.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))

            inCol.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))

            'change layer properties based on above 
            inCol = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, inCol)

            ' A Nothing result is turned into an exception so the Catch at the end reports it.
            If IsNothing(inCol) Then
                theMessage = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(theMessage)
            End If

            ' Item 0 holds the resolved layers; when it is Nothing, item 1 carries the ApError
            ' that explains why.
            apLayers = inCol.GetValue(0)
            If IsNothing(apLayers) Then
                Dim apError As ApFramework9.ApError = inCol.GetValue(1)

                If Not apError Is Nothing Then
                    theMessage = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel ends the method quietly; any other error puts its text in
                    ' front of the message and is thrown.
                    If apError.Number <> ApErrorCode.ApCancel Then
                        theMessage = apError.toString & " " & theMessage
                        Throw New ApplicationException(theMessage)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' Layers that resolve to an empty set are treated as a failure, the same as a
                ' missing result.
                If apLayers.Count = 0 Then
                    theMessage = "Problem with input layers," & "Operation cancelled!"
                    Throw New ApplicationException(theMessage)
                End If

                ' theMessage is passed ByRef and set only when the worker catches an error; a
                ' message never assigned compares equal to "" in VB, so no box appears after a
                ' clean run.
                lResults = ClearJoinWk(apLayers, m_caption, theMessage)

                If silent = 0 Then
                    If theMessage <> "" Then
                        MsgBox(theMessage, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Every exception raised above, including the ApplicationExceptions thrown here, ends
            ' in this information box.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        End Try

    End Sub

    ''' <summary>
    ''' Fetches the ModelGrid layer by tag, removes all its joins, reapplies the ModelGrid.lyr
    ''' renderer, then updates the contents and redraws. Any error goes into msgReturn instead of
    ''' being thrown.
    ''' </summary>
    Public Function ClearJoinWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long

        Dim apLayer As ApLayer
        Dim ipFLayer As IFeatureLayer
        Try
            Try
                apLayer = apLayers.GetApLayerByTagName("ModelGrid")
                ipFLayer = apLayer.pLayer
                m_apConfigIXDEZO.RemoveAllJoinsLayer(ipFLayer)  'remove join layer at zero
                ApConfigIXDEZO.setLayerRenderer(ipFLayer, ApConfig.appPath & "ModelGrid.lyr", Nothing, "")

                ' The table of contents is updated first and the map view is then refreshed, so
                ' both show the reset layer.
                m_doc.UpdateContents()
                m_activeView.Refresh()
            Catch ex As Exception
                ' ToString includes the exception type and stack trace, and ClearJoinWp shows that
                ' whole text.
                msgReturn = ex.ToString
            End Try

        Finally

        End Try

    End Function

End Class

' Adds an ArcMap command that charts and maps deposition for the selected study area features from
' a database. OnCreate keeps the application hook, and OnCreate must run before OnClick. OnClick
' opens m_connection, asking for a connection string if the configured one fails, and calls
' PlotDepositionWp. PlotDepositionWp resolves the study area, model grid and chart value table
' through the framework and then calls PlotDepositionWk. PlotDepositionWk runs a chain of named
' SQL queries to rebuild intermediate tables and fills a source selection form, keeping the shared
' SortedList fields and ApConfigIXDEZO.frmSelectSources. It sums values per source, group,
' boundary and "Other sources", then optionally shows a chart and re-renders the grid layer joined
' to the map table, and its Finally closes m_connection and discards the form.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Utility.CATIDs

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor

Imports ESRI.ArcGIS.Utility
Imports ApFramework9

''' <summary>
''' Exposes the class to COM under the three GUID constants below, so the host application can
''' create the command by class identity and reach its interfaces.
''' </summary>
<ComClass(GenerateDepositionChart.ClassId, GenerateDepositionChart.InterfaceId, GenerateDepositionChart.EventsId)> _
Public Class GenerateDepositionChart
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "1D183ADF-4EBB-4622-AA63-12C91E7959E1"
    Public Const InterfaceId As String = "6F1EE008-BCE2-4736-9B6F-6082C8BA7E04"
    Public Const EventsId As String = "7013050A-D43E-40AF-9C61-9F57AFC2AF6A"
#End Region

#Region "Component Category Registration"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and places the class in the ArcMap command
    ''' category, so it appears in the host's command list.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Runs on COM unregistration and reverses Reg, removing the class from the ArcMap command
    ''' category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.

    Private m_app As IApplication
    ''' <summary>
    ''' Read again from m_app on every click, because the user may have opened another document
    ''' since OnCreate.
    ''' </summary>
    Private m_doc As IMxDocument
    ''' <summary>
    ''' The focus map at click time; its Name is passed to the layer lookup, and it is used when the
    ''' grid layer's selection is reassigned after mapping.
    ''' </summary>
    Private m_map As IMap
    ''' <summary>
    ''' Set from the same map object, since the map also serves as an active view.
    ''' </summary>
    Private m_activeView As IActiveView
    ''' <summary>
    ''' Cursor helper created per click; PlotDepositionWk sets it during the long database and
    ''' mapping steps.
    ''' </summary>
    Private m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Helper bound to the application in OnCreate; PlotDepositionWk calls it for joining the grid
    ''' layer to a table, setting the class breaks renderer and reassigning the selection.
    ''' </summary>
    Private m_apConfigIXDEZO As ApConfigIXDEZO
    ''' <summary>
    ''' Starts as the caption and is turned into a compiled help path in OnCreate; it is passed on
    ''' to the layer lookup as the help topic.
    ''' </summary>
    Dim m_helpTopic As String
    ''' <summary>
    ''' Opened in OnClick and used by every query in PlotDepositionWk and GetBoundaryRange;
    ''' whichever Finally runs first closes it and sets it to Nothing, so each click opens a new
    ''' connection.
    ''' </summary>
    Dim m_connection As DbConnection

    ''' <summary>
    ''' Source description to source ID (Long); looks up the IDs of the sources the user picked by
    ''' their displayed text. SortedList.Add throws on a duplicate key, so two sources with the same
    ''' description stop the load.
    ''' </summary>
    Dim m_sourceValueList As New SortedList
    ''' <summary>
    ''' Source ID (Long) to description; keys are Long, so lookups must pass CLng values, because
    ''' the default comparer cannot compare a boxed Long with a boxed Integer.
    ''' </summary>
    Dim m_sourceDescList As New SortedList
    ''' <summary>
    ''' Boundary description to boundary ID, filled from the boundary query alongside the boundary
    ''' combo box.
    ''' </summary>
    Dim m_bndValueList As New SortedList
    ''' <summary>
    ''' Boundary ID to description, handed to the selection form.
    ''' </summary>
    Dim m_bndDescList As New SortedList
    ''' <summary>
    ''' Group name to group ID (Long), used to turn selected group names into IDs.
    ''' </summary>
    Dim m_groupValueList As New SortedList
    ''' <summary>
    ''' Group ID (Long) to group name; gives the category text of group rows in the chart value
    ''' table and the chart legend.
    ''' </summary>
    Dim m_groupDescList As New SortedList
    ''' <summary>
    ''' Group ID (Long) to a SortedList whose keys are the Long source IDs in that group, so
    ''' membership is a ContainsKey test.
    ''' </summary>
    Dim m_groupSourceIDRef As New SortedList

    ''' <summary>
    ''' COM creation needs this parameterless constructor; it only sets the base command's display
    ''' text, help ID and icon.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' A failure here, such as a missing embedded bitmap, is reported in a message box, and the
        ' command is still created without that property set.
        Try
            m_caption = "Display Deposition"   'localizable text
            m_category = "MiviBex"  'localizable text. 
            m_message = "Display Deposition"
            m_toolTip = "Display Deposition"   'localizable text
            m_name = "DisplayDeposition" 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

            m_helpID = 217
            ' The help topic starts as the caption text; OnCreate turns it into a path inside the
            ' help file.
            m_helpTopic = m_caption

            m_bitmap = New Bitmap(Me.GetType(). _
                Assembly.GetManifestResourceStream("MiviBex.AggregatorIcon1.bmp"))
        Catch ex As System.Exception
            MsgBox("ApTool construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Called by the host with its application object. Setup happens only when the hook is the
    ''' ArcMap application; otherwise m_app stays Nothing, and the first OnClick fails inside its
    ''' Try and reports an activation failure.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf (hook) Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                ' The helper instance is created once per command and reused by every later run.
                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                ' Falls back to the caption when no topic was set.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Spaces become underscores under a fixed folder prefix, e.g. "Display Deposition"
                ' becomes "::/ARCHYDRO_rtf/Display_Deposition".
                m_helpTopic = "::/ARCHYDRO_rtf/" + Replace(Trim(m_helpTopic), " ", "_")
            End If

        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Entry point when the user clicks the command: it refreshes document state, requires a saved
    ''' document, opens m_connection and hands over to PlotDepositionWp.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim bOK As Boolean

        Try
            ' Document, map and view are read again on each click, so a run works on the map that
            ' currently has focus.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursorClass

            ' The user is asked to save first; a False result ends the click with no further work.
            bOK = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bOK = False Then Exit Sub

            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            ' The connection string comes from the "MiviBex" section of the framework
            ' configuration.
            Dim sqlConnection As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "ConnectionString")
            m_connection = ApConfigIXDEZO.NewConnection(sqlConnection)
            ' A failed open is not fatal: the connection dialog gives the user a second chance to
            ' supply a working string.
            Try
                m_connection.Open()
            Catch ex As Exception
                ' The dialog is shown only when no connection dialog is already registered in the
                ' shared reference; otherwise execution continues to PlotDepositionWp with the
                ' connection as it is.
                If ApConfigIXDEZO.frmConnection Is Nothing Then
                    Dim frmConnection As New frmConnection
                    ApConfigIXDEZO.frmConnection = frmConnection
                    ApConfigIXDEZO.frmConnection.ShowDialog()
                    ' The shared reference is tested again after ShowDialog, because it can be
                    ' cleared while the dialog is open; in that case the string counts as
                    ' undefined.
                    If ApConfigIXDEZO.frmConnection Is Nothing Then
                        MsgBox("SQL Connection string to the database is not defined in the XML!", vbOKOnly, m_caption)
                        Exit Sub
                    ElseIf ApConfigIXDEZO.frmConnection.m_cancel = True Then
                        ' Cancel clears the shared reference, so the next failed open shows the
                        ' dialog again.
                        ApConfigIXDEZO.frmConnection = Nothing
                        Exit Sub
                    Else
                        ' The typed or chosen string is trimmed and the shared reference cleared
                        ' before the string is tried.
                        sqlConnection = Trim(ApConfigIXDEZO.frmConnection.cboConnString.Text)
                        ApConfigIXDEZO.frmConnection = Nothing
                        If sqlConnection = "" Then
                            MsgBox("SQL Connection string to the database is not defined.", vbOKOnly, m_caption)
                            Exit Sub
                        End If
                        m_connection = ApConfigIXDEZO.NewConnection(sqlConnection)
                        ' This second Open is not guarded here; a failure goes to the outer Catch
                        ' and is reported as an activation failure.
                        m_connection.Open()
                    End If
                End If

            End Try

            ' Zero means not silent, so any summary message returned by PlotDepositionWk is shown
            ' to the user.
            PlotDepositionWp(0)


        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand activation failure: " + ex.Message, MsgBoxStyle.Exclamation, m_caption, False, -1)
        Finally
            ' PlotDepositionWk normally closes and clears the connection in its own Finally; this
            ' covers exits before or outside it.
            If Not m_connection Is Nothing Then
                If m_connection.State = ConnectionState.Open Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Describes the inputs the run needs, lets the framework resolve them against the current map,
    ''' and then calls PlotDepositionWk. A silent value of zero shows the returned message. Failures
    ''' are caught and shown in a message box.
    ''' </summary>
    Private Function PlotDepositionWp(ByVal silent As Integer) As Long

        Try
            Dim cellIDField As ApField
            Dim layerFields As ApFields
            Dim inputLayers As ApLayers
            Dim inputLayer As ApLayer
            Dim valueField As ApField

            ' Every later step calls the framework's program manager, so the run stops early when
            ' the framework is not loaded.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Function
            End If


            inputLayers = New ApLayers
            ' A layer tagged "StudyArea" is required; its selected features define the area to
            ' summarise.
            inputLayer = inputLayers.Create("StudyArea", -1)
            inputLayers.Add(inputLayer, inputLayer.TagName)

            ' The model grid layer is required, and CELL_ID must exist on it as an integer field,
            ' because the deposition map table is joined on it.
            inputLayer = inputLayers.Create("ModelGrid", -1)
            inputLayers.Add(inputLayer, inputLayer.TagName)

            layerFields = inputLayer.Fields
            cellIDField = layerFields.Create("CELL_ID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(cellIDField, cellIDField.TagName)

            ' The chart value table is declared as a table layer that must be appended to; the run
            ' later deletes and rewrites its rows.
            inputLayer = inputLayers.Create("GraphValues", False, ApLayerType.apTableLayer, ApLayerCreation.apMustAppendToTable, Nothing, esriGeometryType.esriGeometryPoint)

            inputLayers.Add(inputLayer, inputLayer.TagName)

            layerFields = inputLayer.Fields
            ' The category text field is added when absent, with a length of 255.
            valueField = layerFields.Create("SOURCE_NAME", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeString, , , 255)
            layerFields.Add(valueField, valueField.TagName)

            ' The numeric value field is added as a double when absent.
            valueField = layerFields.Create("CELL_VALUE", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, , , , 10)
            layerFields.Add(valueField, valueField.TagName)

            ' The collection carries run settings keyed by framework resource strings, as the
            ' framework's layer lookup expects.
            Dim dCol As New dCollection
            dCol.Add(Me.m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle)) 'qi0 Application Name
            dCol.Add(ApConfigG.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName)) 'qi1 Help File Name
            dCol.Add(Me.m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic)) 'qi2 Help Topic
            dCol.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify)) 'qi5 Ask for Domain selection
            dCol.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName)) 'qi31 MapName
            dCol.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName)) 'qi33 configNodeName

            ' The framework resolves the declared layers, possibly by asking the user, and returns
            ' a collection holding the resolved layers at index 0 and an error at index 1.
            dCol = ApConfig.apProgMgr.GetApLayersByCollection(inputLayers, dCol)

            ' A Nothing collection is turned into an exception so the Catch below reports it.
            If dCol Is Nothing Then
                Dim errMsg As String = "Problem with input themes.  Operation cancelled!"
                Dim ex As New ApplicationException(errMsg)
                Throw ex
            End If

            ' Nothing at index 0 means no layers were resolved. A user cancel ends quietly, a
            ' missing error object ends quietly too, and any other error is reported with its
            ' text.
            inputLayers = dCol.GetValue(0)
            If inputLayers Is Nothing Then
                Dim layerError As ApError = dCol.GetValue(1)
                If layerError Is Nothing Then Exit Function
                Dim errMsg As String = "Problem with input themes.  Operation cancelled!"
                If layerError.Number <> ApErrorCode.ApCancel Then
                    errMsg = layerError.toString & " " & errMsg
                    Dim ex As New ApplicationException(errMsg)
                    Throw ex
                Else
                    Exit Function
                End If
            End If

            ' An empty resolved set is also treated as a problem with the inputs.
            If inputLayers.Count = 0 Then
                Dim errMsg As String = "Problem with input layers,Operation cancelled!"
                Dim ex As New ApplicationException(errMsg)
                Throw ex
            End If
            Dim msgReturn As String
            ' msgReturn is filled ByRef; it stays empty on cancels and on steps that already
            ' showed their own message, so nothing more is shown then.
            Dim t As Long = PlotDepositionWk(inputLayers, Me.m_caption, msgReturn)
            If silent = 0 Then
                If msgReturn <> "" Then
                    MsgBox(msgReturn, MsgBoxStyle.Information, Me.m_caption)
                End If
            End If

        Catch ex As Exception
            ' Every exception in the preparation is shown with a fixed title.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Runs the whole calculation on m_connection, which must already be open. It checks that the
    ''' study area has been intersected with the grid and collects the selected study area IDs. It
    ''' loads the named queries and fills or shows the source selection form, then rebuilds the
    ''' intermediate tables. Deposition is written per source, group, boundary and "Other sources"
    ''' into the chart value table, and the chart and grid rendering are built from it. Messages
    ''' meant for the caller go to msgReturn. The Finally always closes the connection and clears
    ''' the shared form.
    ''' </summary>
    Public Function PlotDepositionWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long

        Dim areaIDString As String
        Dim pFCur As IFeatureCursor
        Dim pCellFCur As IFeatureCursor
        Dim sourceCellCursor As IFeatureCursor
        Dim cellCursor As ICursor
        Dim cmd As DbCommand
        Dim aFeature As IFeature
        Dim cellID As Integer
        Dim cellAreaString As String
        Dim sourceIDString As String
        Dim pSFC As IFeatureClass
        Dim pAreaLayer As IFeatureLayer
        Dim areaSourceIDs As New ArrayList
        Dim validSourceIDs As New ArrayList

        Dim pCellLayer As IFeatureLayer
        Dim intersectTable As String

        Try
            Dim apLayerStudyArea As ApLayer
            Dim apLayerCellGrid As ApLayer
            Dim pCellFC As IFeatureClass
            Dim cellField As ApField
            Dim pFS As IFeatureSelection
            Dim pDS As IDataset
            Dim depositionValue As Object
            Dim groupDescList As SortedList
            Dim valueHashTable As Hashtable
            Dim i As Integer
            Dim apLayerValueData As ApLayer
            Dim pFieldsValueData As ApFields
            Dim valueField As ApField
            Dim categoryField As ApField
            Dim sql As String
            Dim reader As DbDataReader
            Dim pTableDouble As ITable
            Dim OIDString As String
            Dim area As Long
            Dim pSFC2 As ISelectionSet
            Dim cellAreaKm2 As String
            Dim domainArea As Double
            Dim getBoundaryRangeSQL As String
            Dim getBoundaryIDSQL As String
            Dim getBoundaryIDString As String
            Dim getBoundaryIDStringSQL As String
            Dim getDepositionChartSQL As String
            Dim getDepositionMapSQL As String
            Dim getCellDepositionSQL As String
            Dim getSumDepositionDomainSQL As String
            Dim getDepositionSourcesSQL As String
            Dim selectedBoundarySQL As String
            Dim getBoundaryDepositionSQL As String
            Dim getTotalDepositionSQL As String
            Dim groupSQL As String
            Dim countBytes As Long
            Dim pFLayer As IFeatureLayer
            Dim groupID As Object
            Dim groupName As String
            Dim getMaxDepositionSQL As String
            Dim getMinDepositionSQL As String
            Dim firstCell As Boolean
            Dim sumSelected As Double
            Dim sumDomain As Double
            Dim sliceSources As Integer
            Dim sliceDomain As Integer
            Dim dirDepositionLeg As ArrayList
            Dim groupNameHashTable As Hashtable
            Dim nullHashTable As Hashtable
            Dim sql2 As String
            Dim sql3 As String
            Dim pTableDirDeposition As ITable
            Dim assignCellName As Boolean
            Dim otherValue As Double
            Dim cellValue As Object
            Dim allSourceIDString As String
            Dim groupSourceIDList As SortedList
            Dim cFeature As IFeature
            Dim pFeatureClassSearch As IQueryFilter2
            Dim cellDepositionSOI As Double
            Dim tTable As ITable
            Dim tQueryFilter As IQueryFilter
            Dim groupCursor As ICursor
            Dim sfeature As IRow
            Dim sourceVal As Object
            Dim dirDepositionDouble As ArrayList
            Dim effSOI As Double
            Dim minValue As Double
            Dim maxValue As Double
            Dim min As Double
            Dim max As Double
            Dim m_frmTeeChartPro As frmTeeChartPro3
            Dim boundarySQL As String
            Dim cellIDString As String
            Dim chartTitle As String
            Dim unitString As String
            Dim msgPost As String
            Dim rangeMsg As String
            Dim sourceStr As String
            Dim domainStr As String
            Dim boundaryName As String
            Dim cmd1 As DbCommand
            Dim count As Integer
            Dim classMethod As String
            Dim classes As String
            Dim rampStartColor As ESRI.ArcGIS.Display.IRgbColor
            Dim rampEndColor As ESRI.ArcGIS.Display.IRgbColor
            Dim defaultClasses As Integer
            Dim connProps As IPropertySet
            Dim workspace As IWorkspace
            Dim featureWorkspace As IFeatureWorkspace
            Dim workspaceFactory As IWorkspaceFactory
            Dim relationFeatureClass As IFeatureLayer
            Dim relationTable As ITable
            Dim relateClass As IRelationshipClass
            Dim intersectString As String
            Dim cellStartColor As ESRI.ArcGIS.Display.IRgbColor


            ' Field indexes must be refreshed against the actual feature classes and table before
            ' any .index or .Name value is used below.
            apLayerStudyArea = apLayers.GetApLayerByTagName("StudyArea")
            pAreaLayer = apLayerStudyArea.pLayer
            pSFC = pAreaLayer.FeatureClass
            apLayerStudyArea.Fields.UpdateFieldsIndex2(pSFC)
            apLayerCellGrid = apLayers.GetApLayerByTagName("ModelGrid")
            pCellLayer = apLayerCellGrid.pLayer
            pCellFC = pCellLayer.FeatureClass
            apLayerCellGrid.Fields.UpdateFieldsIndex2(pCellFC)
            cellField = apLayerCellGrid.Fields.GetApFieldByTagName("CELL_ID")
            apLayerValueData = apLayers.GetApLayerByTagName("GraphValues")
            tTable = apLayerValueData.pTable
            apLayerValueData.Fields.UpdateFieldsIndex2(tTable)
            valueField = apLayerValueData.Fields.GetApFieldByTagName("CELL_VALUE")
            categoryField = apLayerValueData.Fields.GetApFieldByTagName("SOURCE_NAME")

            pDS = pSFC
            ' The intersect table is named after the study area dataset with "_INT" appended, e.g.
            ' dataset "StudyArea" gives "StudyArea_INT". Opening a reader on it only probes that
            ' the table exists.
            intersectTable = pDS.Name & "_INT"
            intersectString = "select * from " & intersectTable
            Try
                cmd = ApConfigIXDEZO.NewCommand(intersectString, m_connection)
                ' A CommandTimeout of 0 lets the command run without a time limit; every command
                ' here sets it, because the deposition queries can be long.
                cmd.CommandTimeout = 0
                reader = cmd.ExecuteReader
                reader.Close()
            Catch ex As Exception
                ApConfigG.ShowMessage("You need to run the function Intersect Study Area first.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End Try
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Getting the selection from the area layer"
            pFS = pAreaLayer
            ' The study area's current selection is the input; with nothing selected the run ends,
            ' and the reason is returned to the caller in msgReturn.
            pSFC2 = pFS.SelectionSet
            area = pSFC2.Count
            If area = 0 Then
                msgReturn = "There are no selected features in layer " + apLayerStudyArea.Name() + "." + vbCrLf + "Please select at least one feature and try again."
                Exit Function
            Else
                m_app.StatusBar.Message(0) = "Getting the selection from the grid layer"
            End If

            ' A non-recycling cursor over the selected features; each feature's object ID is
            ' treated as an area ID in the intersect table.
            pSFC2.Search(Nothing, False, pFCur)
            aFeature = pFCur.NextFeature
            i = 0
            Do Until aFeature Is Nothing
                cellID = aFeature.OID


                ' Each selected feature must already have rows in the intersect table; the first
                ' one without rows stops the run with an example ID in the message.
                sql = "select count(*) from " & intersectTable & " where AREA_ID =" & cellID
                cmd = ApConfigIXDEZO.NewCommand(sql, m_connection)
                cmd.CommandTimeout = 0
                count = cmd.ExecuteScalar
                If count = 0 Then
                    ApConfigG.ShowMessage("You need to run the function Intersect Study Area first for the selected study area feature(s) (e.g. OID=" & cellID & ").", m_caption, _
                        MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                        CType(0, MessageBoxOptions), False)
                    Exit Function
                End If

                ' Builds a parenthesised ID list for SQL IN clauses, e.g. selected IDs 3 and 7
                ' give "(3" then "(3,7" and, after the loop, "(3,7)".
                If i = 0 Then
                    areaIDString = "(" & aFeature.OID
                Else
                    areaIDString = areaIDString & "," & cellID
                End If

                i = i + 1
                aFeature = pFCur.NextFeature
            Loop
            areaIDString = areaIDString & ")"
            If Not pFCur Is Nothing Then
                ' The cursor is released explicitly, so the COM object does not hold resources
                ' until garbage collection.
                Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If

            valueHashTable = New Hashtable
            nullHashTable = New Hashtable

            Dim cellIDs As String
            Dim sourceCount As Integer
            Dim relID As Long

            ' Every query is read by name from the configured query table, and an empty result
            ' means the row is missing; each check below shows a message and stops before any
            ' table is changed.
            sql = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "SelectSources")
            If sql = "" Then
                ApConfigG.ShowMessage("SQL query string to select sources is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            sql2 = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "SelectBoundaries")
            If sql2 = "" Then
                ApConfigG.ShowMessage("SQL query string to select boundaries is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            getBoundaryRangeSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "SelectModelBoundaries")
            If getBoundaryRangeSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to select moldel boundaries is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If

            ' The deposition set statement is stored in two parts and joined with a space; the
            ' cell ID list is appended later.
            getDepositionChartSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "DepositionSet1") & " " & ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "DepositionSet2")
            If getDepositionChartSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to create depositionset table for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            getTotalDepositionSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "DepositionSum1")
            If getTotalDepositionSQL = "" Then
                ApConfigG.ShowMessage("SQL query string1 to create sum for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            getBoundaryIDStringSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "DepositionSum2")
            If getBoundaryIDStringSQL = "" Then
                ApConfigG.ShowMessage("SQL query string2 to create sum for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                                    CType(0, MessageBoxOptions), False)
                Exit Function

            End If

            ' Lists and the form are built only when no selection form is cached. The Finally at
            ' the end of this function clears the shared form, so a later run normally reloads
            ' everything from the database.
            If ApConfigIXDEZO.frmSelectSources Is Nothing Then
                ' The lists are cleared first because SortedList.Add throws on keys left over from
                ' an earlier load.
                m_sourceValueList.Clear()
                m_sourceDescList.Clear()
                m_bndValueList.Clear()
                m_bndDescList.Clear()
                m_groupValueList.Clear()
                m_groupDescList.Clear()
                m_groupSourceIDRef.Clear()
                Dim frm As New frmSelectSources
                Dim id As Object
                Dim desc As String

                cmd = ApConfigIXDEZO.NewCommand(sql, m_connection)
                cmd.CommandTimeout = 0
                i = 0
                Try
                    ' Source rows give the ID in column 0 and the description in column 1; rows
                    ' with a null in either are skipped, and any error, including duplicate keys,
                    ' ends the run with the exception text in msgReturn.
                    reader = cmd.ExecuteReader

                    Do While reader.Read
                        id = reader.GetValue(0)
                        desc = Trim(reader.GetValue(1).ToString)

                        If Not IsDBNull(id) And Not reader.IsDBNull(1) Then
                            m_sourceValueList.Add(CStr(desc), CLng(id))
                            m_sourceDescList.Add(CLng(id), CStr(desc))
                            frm.lbContributors.Items.Add(desc)
                            frm.lbDomain.Items.Add(desc)
                            ' Each source is selected by default in the domain list; i counts only
                            ' added rows, so it always matches the new item's list index.
                            frm.lbDomain.SetSelected(i, True)
                            i = i + 1
                        End If

                    Loop
                    reader.Close()

                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                End Try
                cmd = ApConfigIXDEZO.NewCommand(sql2, m_connection)
                cmd.CommandTimeout = 0
                Try
                    reader = cmd.ExecuteReader
                    Do While reader.Read
                        id = reader.GetValue(0)
                        ' Boundary rows are not checked for nulls; the combo box gets the raw
                        ' column value, while the lists use the trimmed text.
                        desc = Trim(reader.GetValue(1))
                        frm.cboBndSource.Items.Add(reader.GetValue(1))
                        m_bndValueList.Add(CStr(desc), CLng(id))
                        m_bndDescList.Add(CLng(id), CStr(desc))
                    Loop
                    reader.Close()
                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                End Try

                ' The group query is fixed text rather than a named query, and a failure is
                ' ignored, which leaves the group lists empty.
                groupSQL = "SELECT GROUP_ID, GROUP_NAME FROM GroupName"

                cmd = ApConfigIXDEZO.NewCommand(groupSQL, m_connection)
                cmd.CommandTimeout = 0

                Try
                    reader = cmd.ExecuteReader

                    Do While reader.Read
                        id = reader.GetValue(0)  ' Group id
                        groupName = Trim(reader.GetValue(1))
                        m_groupValueList.Add(CStr(Trim(groupName)), CLng(id))
                        m_groupDescList.Add(CLng(id), CStr(Trim(groupName)))
                        frm.lbGroupsSources.Items.Add(groupName)
                        frm.lbGroupsDomain.Items.Add(groupName)
                    Loop
                    reader.Close()
                Catch ex As Exception
                End Try


                Dim groupID2 As String
                ' For each group name, in sorted order, the member source IDs are read. A group
                ' whose query fails is left out of m_groupSourceIDRef without any message.
                For Each groupID2 In m_groupValueList.Keys
                    id = m_groupValueList.Item(groupID2)
                    Dim groupSourceID As Object

                    Dim groupSourceIDSQL As String = "SELECT SOURCE_ID FROM GroupIDRef WHERE GROUP_ID = " & id  ' Group id

                    Dim sRcmd As DbCommand = ApConfigIXDEZO.NewCommand(groupSourceIDSQL, m_connection)
                    Try
                        Dim sReader As DbDataReader = sRcmd.ExecuteReader
                        Dim sourceList As New SortedList
                        Do While (sReader.Read)
                            groupSourceID = sReader.GetValue(0)  ' Source id
                            ' Member IDs are stored as Long keys, so later ContainsKey calls with
                            ' a Long source ID match.
                            sourceList.Add(CLng(Trim(groupSourceID)), CLng(groupSourceID))
                        Loop
                        sReader.Close()
                        ' The group is keyed by its Long ID, the same type m_groupValueList
                        ' returns, so lookups by the selected group's ID succeed.
                        m_groupSourceIDRef.Add(CLng(Trim(id)), sourceList)
                    Catch ex As Exception

                    End Try

                Next
                ' The form is cached in the shared reference and receives the same list objects,
                ' so both sides see one set of data.
                ApConfigIXDEZO.frmSelectSources = frm
                ApConfigIXDEZO.frmSelectSources.m_sourceDescList = m_sourceDescList
                ApConfigIXDEZO.frmSelectSources.m_sourceValueList = m_sourceValueList
                ApConfigIXDEZO.frmSelectSources.m_bndDescList = m_bndDescList
                ApConfigIXDEZO.frmSelectSources.m_groupValueList = m_groupValueList
                ApConfigIXDEZO.frmSelectSources.m_groupSourceIDRef = m_groupSourceIDRef
            End If

            ' The chart title box is reset to the configured header every time the dialog is
            ' shown.
            Dim headerStr As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "Header")
            ApConfigIXDEZO.frmSelectSources.txtChartTitle.Text = headerStr


            ' Modal dialog; a cleared reference or m_bCancel ends the run with an empty message,
            ' so the caller shows nothing.
            ApConfigIXDEZO.frmSelectSources.ShowDialog()
            If ApConfigIXDEZO.frmSelectSources Is Nothing Then
                msgReturn = ""
                Exit Function
            End If
            If ApConfigIXDEZO.frmSelectSources.m_bCancel Then
                msgReturn = ""
                Exit Function
            End If

            getBoundaryIDSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "SelectCellIDs")
            If getBoundaryIDSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to select CellIDs for charting is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            ' The placeholder "TableName" becomes the intersect table, and the area ID list is
            ' appended, e.g. "... StudyArea_INT ... (3,7)".
            getBoundaryIDSQL = getBoundaryIDSQL.Replace("TableName", intersectTable) & " " & areaIDString
            i = 0
            Try

                cmd = ApConfigIXDEZO.NewCommand(getBoundaryIDSQL, m_connection)
                cmd.CommandTimeout = 0
                reader = cmd.ExecuteReader
                Dim bIDValue As Object
                ' The returned cell IDs are joined into a second parenthesised list the same way;
                ' read errors are ignored, so the list holds whatever was read before the failure.
                Do While reader.Read
                    bIDValue = reader.GetValue(0)
                    If i = 0 Then
                        cellIDString = "(" & bIDValue
                    Else
                        cellIDString = cellIDString & "," & bIDValue
                    End If

                    i = i + 1

                Loop
                reader.Close()
            Catch ex As Exception

            End Try
            cellIDString = cellIDString & ")"
            m_app.StatusBar.Message(0) = "Compute domain area..."
            ' Cell area in square kilometres comes from configuration, and a non-numeric value
            ' falls back to 144; it is later multiplied into the domain area and substituted as
            ' text into the "CellArea" placeholders.
            cellAreaKm2 = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "CellAreaKm2")
            If Not IsNumeric(cellAreaKm2) Then
                cellAreaKm2 = 144
            End If

            ' The old area fraction table is dropped first; errors are ignored so a first run,
            ' with no table yet, continues.
            getBoundaryIDSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "DropAreaFraction")
            If getBoundaryIDSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to drop AreaFraction table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If

            Try
                cmd = ApConfigIXDEZO.NewCommand(getBoundaryIDSQL, m_connection)
                cmd.CommandTimeout = 0
                countBytes = cmd.ExecuteNonQuery

            Catch ex As Exception

            End Try

            getBoundaryIDSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeAreaFraction")
            If getBoundaryIDSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to create AreaFraction table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            ' The area fraction query needs both the intersect table name and the selected area ID
            ' list substituted for its placeholders.
            getBoundaryIDSQL = getBoundaryIDSQL.Replace("TableName", intersectTable)
            getBoundaryIDSQL = getBoundaryIDSQL.Replace("AreaIDString", areaIDString)
            Try
                cmd = ApConfigIXDEZO.NewCommand(getBoundaryIDSQL, m_connection)
                cmd.CommandTimeout = 0
                countBytes = cmd.ExecuteNonQuery

            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function

            End Try

            ' The domain area query returns a single number that is scaled by the cell area, e.g.
            ' 2.5 with the default 144 gives 360 square kilometres for the summary text.
            getMaxDepositionSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDomainArea")
            If getMaxDepositionSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to compute the sum of domain area is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If

            Try
                cmd = ApConfigIXDEZO.NewCommand(getMaxDepositionSQL, m_connection)
                cmd.CommandTimeout = 0
                ' A null or non-numeric scalar fails this conversion, goes to the Catch, and the
                ' run ends with the exception text.
                domainArea = cmd.ExecuteScalar
                If IsNumeric(domainArea) Then
                    domainArea = domainArea * CDbl(cellAreaKm2)
                Else
                    msgReturn = "Domain area is not numeric."
                    Exit Function
                End If

            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function

            End Try


            m_app.StatusBar.Message(0) = "Populate table DepositionSet..."
            ' clean up
            Dim dropDepositionSetString As String = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "DropDepositionSet")
            If dropDepositionSetString = "" Then
                ApConfigG.ShowMessage("SQL query string to drop DepositionSet table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            Try
                cmd = ApConfigIXDEZO.NewCommand(dropDepositionSetString, m_connection)
                cmd.CommandTimeout = 0
                countBytes = cmd.ExecuteNonQuery
            Catch ex As Exception
            End Try

            ' The cell ID list is appended to the deposition set statement, restricting it to
            ' cells inside the selected areas.
            getDepositionChartSQL = getDepositionChartSQL & " " & cellIDString

            Try
                cmd = ApConfigIXDEZO.NewCommand(getDepositionChartSQL, m_connection)
                cmd.CommandTimeout = 0
                countBytes = cmd.ExecuteNonQuery

            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function

            End Try
            ' The chart and map tables are dropped before the chart table is computed; the map
            ' table is rebuilt later by the sources or total query.
            Dim dropDepositionChartString As String = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "DropDepositionChart")
            If dropDepositionChartString = "" Then
                ApConfigG.ShowMessage("SQL query string to drop DepositionChart table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            Try
                cmd = ApConfigIXDEZO.NewCommand(dropDepositionChartString, m_connection)
                cmd.CommandTimeout = 0
                countBytes = cmd.ExecuteNonQuery
            Catch ex As Exception
            End Try

            Dim dropDepositionMapString As String = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "DropDepositionMap")
            If dropDepositionMapString = "" Then
                ApConfigG.ShowMessage("SQL query string to drop DepositionMap table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If

            Try
                cmd = ApConfigIXDEZO.NewCommand(dropDepositionMapString, m_connection)
                cmd.CommandTimeout = 0
                countBytes = cmd.ExecuteNonQuery
            Catch ex As Exception
            End Try
            m_app.StatusBar.Message(0) = "Populate table DepositionChart..."
            getDepositionMapSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDepositionChart")
            If getDepositionMapSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to compute DepositionChart table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            Try
                cmd = ApConfigIXDEZO.NewCommand(getDepositionMapSQL, m_connection)
                cmd.CommandTimeout = 0
                countBytes = cmd.ExecuteNonQuery


            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function

            End Try

            ' From here the chart value table is filled from the per-source totals.
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Plotting total deposition from selected sources"

            sumDomain = 0
            ' getSum of the selected sources and the surrounding boundaries we can use hashtable for these purposes

            If ApConfigIXDEZO.frmSelectSources.radSlice.Checked Then
                For i = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.Items.Count - 1
                    ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SetSelected(i, False)
                Next
                For i = 0 To ApConfigIXDEZO.frmSelectSources.lbContributors.Items.Count - 1
                    ApConfigIXDEZO.frmSelectSources.lbContributors.SetSelected(i, True)
                Next
            End If
            ' Builds the selected source ID list through m_sourceValueList, e.g. two selected
            ' sources with IDs 4 and 9 give "(4,9)".
            For i = 0 To ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems.Count - 1
                sourceVal = m_sourceValueList.Item(ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems(i))
                If i = 0 Then
                    allSourceIDString = "(" & sourceVal
                Else
                    allSourceIDString = allSourceIDString & "," & sourceVal
                End If
            Next
            allSourceIDString = allSourceIDString & ")"
            Dim domainIDString As String
            ' The domain list is built the same way; it defines which sources count toward the
            ' domain total when the domain is not sliced.
            For i = 0 To ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems.Count - 1
                sourceVal = m_sourceValueList.Item(ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems(i))
                If i = 0 Then
                    domainIDString = "(" & sourceVal
                Else
                    domainIDString = domainIDString & "," & sourceVal
                End If
            Next
            domainIDString = domainIDString & ")"

            dirDepositionDouble = New ArrayList
            dirDepositionLeg = New ArrayList

            ' sliceSources caps how many rows of the ordered total query are charted: the number
            ' of selected contributors, or the slice count typed in the combo box; non-numeric
            ' text throws and ends the run through the outer Catch.
            If ApConfigIXDEZO.frmSelectSources.radContributors.Checked Then
                sliceSources = ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems.Count
            Else
                sliceSources = ApConfigIXDEZO.frmSelectSources.cboSlicesSources.Text
            End If


            ' sliceDomain is the number of leading rows summed into the domain total; zero means
            ' the domain total comes from its own query further down.
            If ApConfigIXDEZO.frmSelectSources.radSliceDomain.Checked Then
                sliceDomain = ApConfigIXDEZO.frmSelectSources.cboSlicesDomain.Text
            Else
                sliceDomain = 0
            End If

            i = 0
            groupNameHashTable = New Hashtable
            ' Maps each source ID, as text, to its group ID for every selected group, skipping
            ' member IDs not in the source list, so member sources are charted as one group slice.
            For i = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems.Count - 1
                groupID = m_groupValueList.Item(ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems(i)) 'm_groupValueList
                groupSourceIDList = m_groupSourceIDRef.Item(groupID)  ' Get the list of source ids of a given group id
                For Each keyc As Object In groupSourceIDList.Keys
                    Dim selectSourceID As Object = keyc
                    If m_sourceDescList.ContainsKey(selectSourceID) Then
                        ApConfigG.HashtableAddValue(groupNameHashTable, CStr(selectSourceID), groupID, False)
                    End If
                Next

            Next
            i = 0

            ' The total query is assembled as first part, source ID list, then second part; it
            ' returns rows of source ID and value whose order decides which rows fall within the
            ' slice counts.
            getTotalDepositionSQL = getTotalDepositionSQL & " " & allSourceIDString & " " & getBoundaryIDStringSQL
            Dim groupSourceIDHashTable As Hashtable = New Hashtable
            ' The rows of the previous run go: a group row found below must be this run's.
            tTable.DeleteSearchedRows(Nothing)
            Try
                cmd = ApConfigIXDEZO.NewCommand(getTotalDepositionSQL, m_connection)
                cmd.CommandTimeout = 0
                reader = cmd.ExecuteReader

                Do While reader.Read

                    ' Column 0 holds the source ID here; it is converted to Long so it matches the
                    ' Long keys of the source lists.
                    cellValue = reader.GetValue(0)  ' cell Value
                    If IsNumeric(cellValue) Then
                        cellValue = CLng(cellValue)
                    End If

                    sourceVal = reader.GetValue(1)

                    ' Reading stops once the row index is past both limits, e.g. with sliceSources
                    ' 3 and sliceDomain 0 rows 0 to 2 are charted and row 3 ends the loop; with
                    ' sliceDomain 5, rows 3 and 4 only add to sumDomain.
                    If i > sliceSources - 1 And i > sliceDomain - 1 Then
                        Exit Do
                    Else
                        If i <= sliceSources - 1 Then
                            ' the values of group
                            If "" & ApConfigG.HashtableGetValue(groupNameHashTable, CStr(cellValue), Nothing, True) <> "" Then
                                groupID = ApConfigG.HashtableGetValue(groupNameHashTable, CStr(cellValue), Nothing, True)  ' groupNameHashTable contains the key as the source id
                                ' and a value of the group id
                                ' use the groupID as key and the sum of all sources of a specific cell as the value
                                If "" & ApConfigG.HashtableGetValue(groupSourceIDHashTable, CStr(groupID), Nothing, True) <> "" Then
                                    tQueryFilter = New QueryFilter
                                    ' Single quotes in the group name are doubled for the SQL
                                    ' literal, e.g. North's becomes 'North''s'.
                                    tQueryFilter.WhereClause = categoryField.Name & "='" & Replace(CStr(m_groupDescList.Item(CLng(groupID))), "'", "''") & "'"
                                    groupCursor = tTable.Search(tQueryFilter, False)

                                    If Not groupCursor Is Nothing Then
                                        sfeature = groupCursor.NextRow
                                        If Not sfeature Is Nothing Then
                                            ' The existing group row is updated in place, and the
                                            ' running group total is also kept in
                                            ' groupSourceIDHashTable for the legend built after
                                            ' the boundary step.
                                            depositionValue = sourceVal + sfeature.Value(valueField.index)
                                            sfeature.Value(valueField.index) = depositionValue
                                            sfeature.Store()
                                            ' sumSelected totals everything given a slice of its
                                            ' own, so "Other sources" can be the domain total
                                            ' minus this.
                                            sumSelected = sumSelected + sourceVal
                                            ApConfigG.HashtableAddValue(groupSourceIDHashTable, CStr(groupID), depositionValue, True)

                                        End If
                                    End If
                                    If Not groupCursor Is Nothing Then
                                        Marshal.ReleaseComObject(groupCursor)
                                        groupCursor = Nothing
                                    End If

                                Else

                                    ' The first source seen for a group creates its row, with the
                                    ' group name as category.
                                    sfeature = tTable.CreateRow
                                    sfeature.Value(categoryField.index) = "" & m_groupDescList.Item(CLng(groupID))
                                    sfeature.Value(valueField.index) = sourceVal
                                    sfeature.Store()
                                    sumSelected = sumSelected + sourceVal
                                    ApConfigG.HashtableAddValue(groupSourceIDHashTable, CStr(groupID), sourceVal, True)

                                End If
                            Else  ' Individual sources not within a group
                                ' we need to get the description of the source id
                                sfeature = tTable.CreateRow
                                ' Individual sources get their own row and go straight into the
                                ' chart lists; their values are formatted as text with two
                                ' decimals in the current culture.
                                sfeature.Value(categoryField.index) = m_sourceDescList.Item(CLng(cellValue))
                                sfeature.Value(valueField.index) = sourceVal
                                sfeature.Store()
                                dirDepositionDouble.Add(FormatNumber(sourceVal, 2))
                                dirDepositionLeg.Add(m_sourceDescList.Item(CLng(cellValue)))
                                sumSelected = sumSelected + sourceVal
                            End If

                        End If

                        ' Only the first sliceDomain rows count toward the domain total in slice
                        ' mode.
                        If i <= sliceDomain - 1 Then sumDomain = sumDomain + sourceVal
                    End If
                    i = i + 1

                Loop
                reader.Close()
            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function

            End Try

            getSumDepositionDomainSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDepositionDomain")
            If getSumDepositionDomainSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to compute Sum of domain deposition is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            ' When the domain is not sliced, sliceDomain was zero, so the loop added nothing and
            ' the total comes from the domain query over the domain ID list.
            If Not ApConfigIXDEZO.frmSelectSources.radSliceDomain.Checked Then

                getSumDepositionDomainSQL = getSumDepositionDomainSQL & " " & domainIDString

                Try
                    cmd = ApConfigIXDEZO.NewCommand(getSumDepositionDomainSQL, m_connection)
                    cmd.CommandTimeout = 0
                    sumDomain = cmd.ExecuteScalar

                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                End Try

            End If

            ' The boundary chosen in the form; the text "None" skips all boundary handling.
            boundaryName = ApConfigIXDEZO.frmSelectSources.cboBndSource.Text
            getDepositionSourcesSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDepositionSources")
            If getDepositionSourcesSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to compute Sum of selected sources is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            ' The "CellArea" and "SourceIDString" placeholders are replaced with the cell area
            ' text and the selected source ID list.
            getDepositionSourcesSQL = getDepositionSourcesSQL.Replace("CellArea", cellAreaKm2)
            getDepositionSourcesSQL = getDepositionSourcesSQL.Replace("SourceIDString", allSourceIDString)
            selectedBoundarySQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "SelectedBoundary")
            If selectedBoundarySQL = "" Then
                ApConfigG.ShowMessage("SQL query string to select Source ID for selected boundary is not defined in EPASQLString table in ArcHydro Schema Database!", "", _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            ' The boundary name is substituted as a quoted literal, with single quotes doubled.
            selectedBoundarySQL = selectedBoundarySQL.Replace("BoundaryName", boundaryName.Replace("'", "''"))

            getBoundaryDepositionSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDepositionBackGround")
            If getBoundaryDepositionSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to compute deposition from the boundary is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            ' The boundary deposition query is restricted to the selected cells; its "BoundaryID"
            ' placeholder is filled once the ID is known.
            getBoundaryDepositionSQL = getBoundaryDepositionSQL.Replace("CellArea", cellAreaKm2)
            getBoundaryDepositionSQL = getBoundaryDepositionSQL.Replace("CellIDString", cellIDString)
            getTotalDepositionSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDepositionTotal1") & " " & ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDepositionTotal2")
            If getTotalDepositionSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to compute total deposition is not defined in EPASQLString table in ArcHydro Schema Database!", "", _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If
            getTotalDepositionSQL = getTotalDepositionSQL.Replace("CellArea", cellAreaKm2)
            getTotalDepositionSQL = getTotalDepositionSQL.Replace("SourceIDString", allSourceIDString)
            Dim BndId As Object
            ' With no boundary, the placeholder gets -999, BndId keeps that value for the range
            ' lookup, and only the sources statement runs.
            If boundaryName = "None" Then
                BndId = -999
                getBoundaryDepositionSQL = getBoundaryDepositionSQL.Replace("BoundaryID", "-999")
                cmd = ApConfigIXDEZO.NewCommand(getDepositionSourcesSQL, m_connection)
                cmd.CommandTimeout = 0
                Try
                    countBytes = cmd.ExecuteNonQuery
                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                End Try
            Else
                Try
                    cmd = ApConfigIXDEZO.NewCommand(selectedBoundarySQL, m_connection)
                    cmd.CommandTimeout = 0
                    reader = cmd.ExecuteReader
                    ' Only the first row is read; a numeric ID is converted to Long and anything
                    ' else is kept as it was returned.
                    Do While reader.Read
                        BndId = reader.GetValue(0)
                        If Not IsNumeric(BndId) Then
                            Exit Do
                        Else
                            BndId = CLng(BndId)
                            Exit Do
                        End If
                    Loop
                    reader.Close()
                    getBoundaryDepositionSQL = getBoundaryDepositionSQL.Replace("BoundaryID", CStr(BndId))
                    Try
                        cmd = ApConfigIXDEZO.NewCommand(getBoundaryDepositionSQL, m_connection)
                        cmd.CommandTimeout = 0
                        ' The boundary's deposition over the selected cells; a failure is ignored
                        ' and leaves effSOI at 0.
                        effSOI = cmd.ExecuteScalar
                    Catch ex As Exception
                    End Try


                    ' When the boundary's source ID belongs to a selected group, it is mapped to
                    ' that group so its deposition joins the group's slice.
                    For i = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems.Count - 1
                        groupID = m_groupValueList.Item(ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems(i)) 'm_groupValueList
                        groupSourceIDList = m_groupSourceIDRef.Item(groupID)  ' Get the list of source ids of a given group id
                        If groupSourceIDList.ContainsKey(CLng(BndId)) Then
                            ApConfigG.HashtableAddValue(groupNameHashTable, CStr(BndId), groupID, False)
                        End If

                    Next
                    ' Boundary source id is selected create a new row and add the source value
                    ' if the value doesnt exist

                    If "" & ApConfigG.HashtableGetValue(groupNameHashTable, CStr(BndId), Nothing, True) <> "" Then
                        groupID = ApConfigG.HashtableGetValue(groupNameHashTable, CStr(BndId), Nothing, True)
                        If "" & ApConfigG.HashtableGetValue(groupSourceIDHashTable, CStr(groupID), Nothing, True) <> "" Then
                            tQueryFilter = New QueryFilter
                            tQueryFilter.WhereClause = categoryField.Name & "='" & Replace(CStr(m_groupDescList.Item(CLng(groupID))), "'", "''") & "'"
                            groupCursor = tTable.Search(tQueryFilter, False)

                            If Not groupCursor Is Nothing Then
                                sfeature = groupCursor.NextRow
                                If Not sfeature Is Nothing Then
                                    depositionValue = effSOI + sfeature.Value(valueField.index)
                                    sfeature.Value(valueField.index) = depositionValue
                                    sfeature.Store()
                                    sumSelected = sumSelected + effSOI
                                    sumDomain = sumDomain + effSOI
                                    ApConfigG.HashtableAddValue(groupSourceIDHashTable, CStr(groupID), depositionValue, True)

                                End If
                            End If
                            If Not groupCursor Is Nothing Then
                                Marshal.ReleaseComObject(groupCursor)
                                groupCursor = Nothing
                            End If
                        Else

                            sfeature = tTable.CreateRow
                            sfeature.Value(categoryField.index) = "" & m_groupDescList.Item(CLng(groupID))
                            sfeature.Value(valueField.index) = effSOI
                            sfeature.Store()
                            sumSelected = sumSelected + effSOI
                            sumDomain = sumDomain + effSOI
                            ApConfigG.HashtableAddValue(groupSourceIDHashTable, CStr(groupID), effSOI, True)

                        End If
                    Else

                        ' A boundary outside any selected group gets its own row and slice under
                        ' the boundary's name.
                        sfeature = tTable.CreateRow
                        sfeature.Value(categoryField.index) = boundaryName
                        sfeature.Value(valueField.index) = effSOI
                        sfeature.Store()
                        dirDepositionDouble.Add(FormatNumber(effSOI, 2))
                        dirDepositionLeg.Add(boundaryName)
                        sumSelected = sumSelected + effSOI
                        sumDomain = sumDomain + effSOI
                    End If

                    ' The total statement gets the boundary ID and is executed; its failure ends
                    ' the run with the exception text.
                    getTotalDepositionSQL = getTotalDepositionSQL.Replace("BoundaryID", CStr(BndId))
                    cmd = ApConfigIXDEZO.NewCommand(getTotalDepositionSQL, m_connection)
                    cmd.CommandTimeout = 0
                    Try
                        countBytes = cmd.ExecuteNonQuery
                    Catch ex As Exception
                        msgReturn = ex.ToString
                        Exit Function
                    End Try

                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                Finally

                End Try
            End If

            '- Insert values into the Deposition Chart
            For Each keyc As Object In groupSourceIDHashTable.Keys
                sourceVal = ApConfigG.HashtableGetValue(groupSourceIDHashTable, CStr(keyc), Nothing, True)
                dirDepositionDouble.Add(FormatNumber(sourceVal, 2))
                dirDepositionLeg.Add(m_groupDescList.Item(CLng(keyc)))
            Next

            ' Maximum and minimum deposition feed the class breaks renderer; a failed query leaves
            ' the value at 0.
            getMaxDepositionSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDepositionMax")
            If getMaxDepositionSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to compute maximum deposition is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If

            cmd = ApConfigIXDEZO.NewCommand(getMaxDepositionSQL, m_connection)
            cmd.CommandTimeout = 0
            Try
                maxValue = cmd.ExecuteScalar
            Catch ex As Exception

            End Try
            getMinDepositionSQL = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, "ComputeDepositionMin")
            If getMinDepositionSQL = "" Then
                ApConfigG.ShowMessage("SQL query string to compute minimum deposition is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, _
                    CType(0, MessageBoxOptions), False)
                Exit Function
            End If

            cmd = ApConfigIXDEZO.NewCommand(getMinDepositionSQL, m_connection)
            cmd.CommandTimeout = 0
            Try
                minValue = cmd.ExecuteScalar
            Catch ex As Exception

            End Try

            'handle "Other source"
            If sliceSources = ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems.Count Then
                assignCellName = False
            Else
                assignCellName = True
            End If
            ' Handle Other Sources
            If assignCellName Then
                sfeature = tTable.CreateRow
                sfeature.Value(categoryField.index) = "Other sources"
                ' The remainder is the domain total minus everything already charted, so the
                ' slices add up to the domain total.
                sfeature.Value(valueField.index) = sumDomain - sumSelected
                sfeature.Store()
                dirDepositionDouble.Add(FormatNumber(sumDomain - sumSelected, 2))
                dirDepositionLeg.Add("Other sources")
            End If

            If ApConfigIXDEZO.frmSelectSources.chkChart.Checked Then
                chartTitle = ApConfigIXDEZO.frmSelectSources.txtChartTitle.Text
                unitString = ""
                unitString = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "Unit")
                rangeMsg = ""
                ' The boundary range is computed and shown only when the range option is both
                ' enabled and checked; otherwise min and max stay 0 and no range text is added.
                If ApConfigIXDEZO.frmSelectSources.chkRange.Enabled And ApConfigIXDEZO.frmSelectSources.chkRange.Checked Then
                    If ApConfigIXDEZO.frmSelectSources.chkRange.Enabled And ApConfigIXDEZO.frmSelectSources.chkRange.Checked Then
                        GetBoundaryRange(m_connection, getBoundaryRangeSQL, getBoundaryDepositionSQL, CLng(BndId), min, max)
                    End If
                    rangeMsg = "Boundary Range  = " & FormatNumber(min, 2) & " g - " & FormatNumber(max, 2) & " g"
                End If
                ' The summary line under the chart gives the domain total to one decimal and the
                ' area from the domain area query.
                msgPost = "Total mercury = " & FormatNumber(sumDomain, 1) & " g. Total Area  = " & FormatNumber(domainArea, 2) & " Sq km."
                If unitString <> "" Then
                    chartTitle = chartTitle & " (" & unitString & ")"
                End If

                ' The chart form receives the value and legend lists in matching order, plus the
                ' title and both message lines.
                m_frmTeeChartPro = New frmTeeChartPro3
                m_frmTeeChartPro.SetValues(dirDepositionDouble, dirDepositionLeg, chartTitle, msgPost, rangeMsg)
                ' With the percent option, the first series' marks show each slice's share instead
                ' of its value.
                If ApConfigIXDEZO.frmSelectSources.radPct.Checked Then
                    With m_frmTeeChartPro.TChartDeposition.Series(0)
                        .Marks.Style = Steema.TeeChart.Styles.MarksStyles.Percent
                        .PercentFormat = "##.##%"
                    End With
                End If

                ' Shown modelessly, so the chart stays open after this function returns.
                m_frmTeeChartPro.Show()

            End If

            ' Update a map
            If ApConfigIXDEZO.frmSelectSources.chkMap.Checked Then
                ' An OLE DB workspace is opened on the same connection string, so the map table
                ' just built can be opened as a table and joined to the grid layer.
                connProps = New PropertySet
                connProps.SetProperty("CONNECTSTRING", m_connection.ConnectionString)
                workspaceFactory = New OLEDBWorkspaceFactory
                featureWorkspace = workspaceFactory.Open(connProps, 0)
                ' Four classes and natural breaks are the defaults; they change only when the user
                ' asks for the legend to be updated.
                defaultClasses = 4
                classMethod = "Natural Breaks (Jenks)"
                Try
                    relationTable = featureWorkspace.OpenTable("DepositionMap")
                    pDS = relationTable
                    m_mouseCursor.SetCursor(2)
                    m_app.StatusBar.Message(0) = "Joining the grid layer with total deposition from all sources"
                    ' Joins the grid layer's cell field one-to-one to "Cell_ID" in the map table,
                    ' which makes "Total_Value" available for rendering.
                    relateClass = m_apConfigIXDEZO.JoinLayerAndTable(pCellLayer, relationTable, esriRelCardinality.esriRelCardinalityOneToOne, _
                    cellField.Name, "Cell_ID")
                    If ApConfigIXDEZO.frmSelectSources.radUpdateAllLegend.Checked Then

                        ' The three form buttons' background colours give the ramp start, ramp end
                        ' and start cell colours.
                        rampStartColor = ApConfig.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.R, _
                        ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.G, _
                        ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.B)

                        rampEndColor = ApConfig.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.R, _
                        ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.G, _
                        ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.B)

                        cellStartColor = ApConfig.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.R, _
                        ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.G, _
                        ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.B)

                        classMethod = ApConfigIXDEZO.frmSelectSources.cboClassMethod.Text

                        ' The class count is taken only when the combo text is numeric; otherwise
                        ' the default of four stays.
                        If IsNumeric(ApConfigIXDEZO.frmSelectSources.cboClasses.Text) Then
                            defaultClasses = Int(ApConfigIXDEZO.frmSelectSources.cboClasses.Text)
                        End If

                        ' Renders the grid on "Total_Value" between the queried minimum and
                        ' maximum.
                        m_apConfigIXDEZO.SetLayerClassBreaksRenderer(m_doc, pCellLayer, "Total_Value", "Total_Value", maxValue, minValue, classMethod, defaultClasses, esriShapeType.esriShapePolygon, rampStartColor, rampEndColor, cellStartColor)
                    End If

                    ' The grid layer's selection is reassigned, then the table of contents and
                    ' view are refreshed to show the new rendering.
                    m_apConfigIXDEZO.ReAssignSelectionSet(m_map, pCellLayer, Nothing)
                    m_doc.UpdateContents()
                    m_doc.ActiveView.Refresh()

                Catch ex As Exception
                    ' Any mapping failure ends the run here without setting msgReturn.
                    Exit Function


                End Try
            End If

        Catch ex As Exception
            ' Unexpected errors anywhere above return their full exception text to the caller.
            msgReturn = ex.ToString
        Finally
            ' Cursors are released and the connection is closed whatever path was taken; clearing
            ' the shared form makes the next run reload the source, boundary and group lists.
            If Not pCellFCur Is Nothing Then
                Marshal.ReleaseComObject(pCellFCur)
                pCellFCur = Nothing
            End If
            If Not pFCur Is Nothing Then
                Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
            If Not sourceCellCursor Is Nothing Then
                Marshal.ReleaseComObject(sourceCellCursor)
                sourceCellCursor = Nothing
            End If
            If Not cellCursor Is Nothing Then
                Marshal.ReleaseComObject(cellCursor)
                cellCursor = Nothing
            End If
            If Not cmd Is Nothing Then
                cmd = Nothing
            End If
            If Not m_connection Is Nothing Then
                If m_connection.State = ConnectionState.Open Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If

            If Not ApConfigIXDEZO.frmSelectSources Is Nothing Then ApConfigIXDEZO.frmSelectSources = Nothing

        End Try


    End Function

    ''' <summary>
    ''' Finds the smallest and largest boundary deposition over the selected cells across all model
    ''' boundaries. It reruns the boundary sum query once per model boundary ID and fills minValue
    ''' and maxValue ByRef. All errors are ignored, and when no sum is numeric both arguments keep
    ''' the values they came in with.
    ''' </summary>
    Function GetBoundaryRange(ByVal connection As DbConnection, ByVal queryModelBoundary As String, ByVal queryBoundarySum As String, ByVal boundaryID As Long, ByRef minValue As Double, ByRef maxValue As Double)

        Try
            Dim cmd1 As DbCommand
            Dim modelBoundaryID As Long
            Dim reader1 As DbDataReader
            Dim i1 As Long
            Dim boundarySum As Double
            Dim sumString As String
            Dim sumObject As Object
            Dim modelBoundaryList As New ArrayList
            Dim sumList As New ArrayList
            Dim tempValue As Double
            Dim hasRange As Boolean = True

            ' The first query lists the model boundary IDs, which are all read before any sum
            ' runs, so only one reader is open on the connection at a time.
            cmd1 = ApConfigIXDEZO.NewCommand(queryModelBoundary, m_connection)
            cmd1.CommandTimeout = 0
            Try
                reader1 = cmd1.ExecuteReader
                Do While reader1.Read
                    modelBoundaryID = reader1.GetValue(0)
                    modelBoundaryList.Add(modelBoundaryID)
                Loop
                reader1.Close()
                For i1 = 0 To modelBoundaryList.Count - 1
                    modelBoundaryID = modelBoundaryList.Item(i1)
                    ' The boundary ID is swapped by text replacement, e.g. "Source_ID = 12"
                    ' becomes "Source_ID = 30" for model boundary 30; the query must contain
                    ' exactly that spacing, or every run repeats the same sum.
                    sumString = queryBoundarySum.Replace("Source_ID = " & boundaryID, "Source_ID = " & modelBoundaryID)
                    Try
                        cmd1 = ApConfigIXDEZO.NewCommand(sumString, m_connection)
                        cmd1.CommandTimeout = 0
                        sumObject = cmd1.ExecuteScalar
                        ' Only numeric results are kept, so a boundary with no rows, whose sum is
                        ' null, drops out of the range.
                        If IsNumeric(sumObject) Then
                            tempValue = CDbl(sumObject)
                            sumList.Add(tempValue)
                        End If

                    Catch ex As Exception

                    End Try
                Next
                ' Sorted ascending, so the first item is the minimum; after Reverse the first item
                ' is the maximum, e.g. 5.2, 1.1 and 3.0 give 1.1 and 5.2.
                If sumList.Count > 0 Then
                    sumList.Sort()
                    minValue = sumList.Item(0)
                    sumList.Reverse()
                    maxValue = sumList.Item(0)
                End If

            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try

    End Function

End Class

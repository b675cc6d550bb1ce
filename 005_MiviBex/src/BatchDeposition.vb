' Adds an ArcMap command that opens a database connection and then runs a batch deposition step
' over map layers the user confirms. OnClick builds the connection from a configured string and,
' if opening fails, asks for a connection string through a dialog held in a shared field on
' ApConfigIXDEZO. It then calls PlotDepositionWp, which describes the StudyArea, ModelGrid,
' ExtentLayer and BatchGraphValues inputs, has the framework resolve them, and passes the result
' to PlotDepositionWk. m_connection is opened before that call and closed in OnClick's Finally, so
' GetBoundaryRange, which runs its queries on that field, only works while OnClick is running.
Imports AxTeeChart
Imports System.IO
Imports System.Data.OleDb
Imports Utilities
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.VBARuntime
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ApFramework9
<ComClass(BatchDeposition.ClassId, BatchDeposition.InterfaceId, BatchDeposition.EventsId)> _
Partial Public Class BatchDeposition
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand 'Base class for developing commands. It also satisfies the requirements of a Menu Def.

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Runs at COM registration and adds the class to the MxCommands category so ArcMap can load it
    ''' as a command.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the class with MxCommands Category.
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Runs at COM unregistration and removes the class from the MxCommands category that Reg added
    ''' it to.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the class with MxCommands Category.
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)

    End Sub
#End Region

#Region "class variables"
    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute, so changing any of them gives the class a new
    ''' COM identity.
    ''' </summary>
    Public Const ClassId As String = "d31bfa4d-85c3-4f52-aea7-3803db0ed894"
    Public Const InterfaceId As String = "52e54cac-7dae-4e20-82e3-52c46482315d"
    Public Const EventsId As String = "b308b8f0-2785-435b-ad99-2c4921f83a93"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeView As ESRI.ArcGIS.Carto.IActiveView
    Private m_mouseCursor As IMouseCursor 'Use this interface to set the cursor shape that is displayed when hovering a map document.

    ''' <summary>
    ''' Created in OnCreate once the hook is known to be ArcMap.
    ''' </summary>
    Private m_apConfigIXDEZO As ApConfigIXDEZO

    Private m_helpTopic As String

    ''' <summary>
    ''' Opened in OnClick and closed and set to Nothing in its Finally block, so each click opens a
    ''' new connection.
    ''' </summary>
    Private m_connection As DbConnection

    Private m_sourceValueList As New SortedList
    Private m_sourceDescList As New SortedList
    Private m_bndValueList As New SortedList
    Private m_bndDescList As New SortedList
    Private m_groupValueList As New SortedList
    Private m_groupDescList As New SortedList
    Private m_groupSourceIDRef As New SortedList

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Sets the BaseCommand display fields. Any failure, such as a missing bitmap resource, is
    ''' caught and shown as a warning so the constructor does not throw.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Batch Deposition"
            m_category = "MiviBex"
            m_message = "Batch Deposition"
            m_toolTip = "Batch Deposition"
            m_name = "BatchDeposition"

            m_helpID = 257
            m_helpTopic = m_caption

            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("MiviBex.hammer_with_sparkle.bmp"))

        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Only acts when the hook is the ArcMap application. With any other hook m_app stays Nothing,
    ''' and OnClick would then fail on its first line.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        'Enter code for initialization; set up environment, assume extensions have been checked out

        Try
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = hook 'Get the application object for later use.

                'Re-direct to arcmap document
                m_doc = m_app.Document

                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")

                'Set help file
                m_helpFile = ApConfig.helpFileName
                ' The constructor has already set the topic to the caption, so this only matters
                ' if it was cleared.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' For example "Batch Deposition" becomes "::/ARCHYDRO_rtf/Batch_Deposition".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If

        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Flow: refresh the map references, require a saved document, open the database (falling back
    ''' to the connection dialog), run PlotDepositionWp, and always close the connection.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try

            ' Re-read on every click because the active document and focus map may have changed
            ' since OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' Assigning the IMap to an IActiveView variable queries the same map object for that
            ' interface.
            m_activeView = m_map

            m_mouseCursor = New MouseCursor
            ' The early return still passes through Finally, which skips closing because no
            ' connection has been opened yet.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip) Then Return

            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

            '-set connectionstring
            Dim connectionString As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "ConnectionString")

            m_connection = ApConfigIXDEZO.NewConnection(connectionString)

            Try

                ' If opening fails, the Catch below tries a user-supplied connection string
                ' instead.
                m_connection.Open()


            Catch ex As Exception

                ' The dialog is only shown when the shared field holds no form. Otherwise the
                ' failure is dropped and execution continues to PlotDepositionWp.
                If ApConfigIXDEZO.frmConnection Is Nothing Then

                    Dim frm As New frmConnection
                    ApConfigIXDEZO.frmConnection = frm
                    ApConfigIXDEZO.frmConnection.ShowDialog()
                    ' The form may clear the shared field itself while the dialog is open, which
                    ' is treated here as no connection string at all.
                    If ApConfigIXDEZO.frmConnection Is Nothing Then
                        MsgBox("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    Else
                        ' On cancel the shared field is cleared so the next click can show a fresh
                        ' dialog.
                        If ApConfigIXDEZO.frmConnection.m_cancel Then
                            ApConfigIXDEZO.frmConnection = Nothing
                            Exit Sub
                        Else
                            connectionString = Trim(ApConfigIXDEZO.frmConnection.cboConnString.Text)

                            ApConfigIXDEZO.frmConnection = Nothing

                            If connectionString = "" Then
                                MsgBox("SQL Connection string to the database is not defined.", MsgBoxStyle.OkOnly, m_caption)
                                Exit Sub
                            End If
                            ' A failure on this second Open is not caught here. It reaches the
                            ' outer Catch and is reported as an activation failure.
                            m_connection = ApConfigIXDEZO.NewConnection(connectionString) : m_connection.Open()
                        End If
                    End If

                End If

            End Try

            Call PlotDepositionWp()

        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, m_caption)

        Finally
            ' Only an open connection is closed and released. A connection that never opened keeps
            ' its reference until the next click replaces it.
            If Not m_connection Is Nothing Then
                If m_connection.State = ConnectionState.Open Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Describes the required layers and fields, lets the framework resolve them against the map,
    ''' then runs PlotDepositionWk. A nonzero silent suppresses the closing message box. No path
    ''' assigns the return value, so callers get 0.
    ''' </summary>
    Private Function PlotDepositionWp(Optional ByVal silent As Integer = 0) As Long
        Try

            'this function plots either grid or graph value for point

            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Function
            End If

            'get layers
            Dim apLayersGrid As ApLayers = New ApLayers
            Dim studyAreaLayer As ApLayer = apLayersGrid.Create("StudyArea", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            apLayersGrid.Add(studyAreaLayer, studyAreaLayer.TagName)

            Dim gridLayer As ApLayer = apLayersGrid.Create("ModelGrid", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            apLayersGrid.Add(gridLayer, gridLayer.TagName)

            Dim apFields As ApFields = gridLayer.Fields
            Dim apField As ApField
            ' The model grid must already have an integer CELL_ID field.
            apField = apFields.Create("CELL_ID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)

            Dim ExtLayer As ApLayer = apLayersGrid.Create("ExtentLayer", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, True)
            apLayersGrid.Add(ExtLayer, ExtLayer.TagName)

            ' The result table is attached if it exists and created otherwise. Its fields use
            ' AddIfNotExists, so they need not exist beforehand.
            Dim BatchGraphLayer As ApLayer = apLayersGrid.Create("BatchGraphValues", False, ApLayerType.apTableLayer, ApLayerCreation.apMustAppendToTable, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            apLayersGrid.Add(BatchGraphLayer, BatchGraphLayer.TagName)
            apFields = BatchGraphLayer.Fields

            Dim AreaIdField As ApField
            AreaIdField = apFields.Create("AREA_ID", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeInteger)
            apFields.Add(AreaIdField, AreaIdField.TagName)

            Dim sourceNameField As ApField
            sourceNameField = apFields.Create("SOURCE_NAME", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeString, , , 255)
            apFields.Add(sourceNameField, sourceNameField.TagName)

            Dim cellValueField As ApField
            cellValueField = apFields.Create("CELL_VALUE", ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, , , , 2)
            apFields.Add(cellValueField, cellValueField.TagName)

            'check feature dataset
            Dim collection As ApFramework9.dCollection
            ' The collection carries dialog settings (title, help file path, help topic, verify
            ' flag 0, map name, config node), each keyed by a resource string from the framework.
            collection = New ApFramework9.dCollection

            collection.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            collection.Add(ApConfigG.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            collection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            collection.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            collection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            collection.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' On return, item 0 holds the resolved layers or Nothing, and item 1 holds an ApError
            ' when resolution failed.
            collection = ApConfig.apProgMgr.GetApLayersByCollection(apLayersGrid, collection)

            If collection Is Nothing Then
                Dim sMsg As String = "Problem with input themes.  Operation cancelled!"
                Dim ex As New System.ApplicationException(sMsg)
                Throw ex
            Else
                apLayersGrid = collection(0)
                If apLayersGrid Is Nothing Then
                    Dim apError As ApError = collection(1)
                    ' No layers and no error means the function ends quietly.
                    If apError Is Nothing Then Exit Function
                    Dim sMsg As String = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel jumps to returnValues and ends without a message. Any other
                    ' error is rethrown with its text placed before the generic message.
                    If apError.Number <> ApErrorCode.ApCancel Then
                        sMsg = apError.toString & " " & sMsg
                        Dim ex As New System.ApplicationException(sMsg)
                        Throw ex
                    Else
                        GoTo returnValues
                    End If
                Else
                    ' Resolution that returns an empty layer set is treated as a failure too.
                    If apLayersGrid.Count = 0 Then
                        Dim sMsg As String = "Problem with input layers,Operation cancelled!"
                        Dim ex As New System.ApplicationException(sMsg)
                        Throw ex
                    End If

                End If
            End If

            Dim msgReturn As String
            ' msgReturn starts as Nothing. If PlotDepositionWk leaves it that way, VB string
            ' comparison treats Nothing as equal to "" and no box is shown.
            Dim retVal As Long = PlotDepositionWk(apLayersGrid, m_caption, msgReturn)

            If silent = 0 AndAlso msgReturn <> "" Then MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)

' The label sits at the end of the Try block, so the cancel jump skips both the PlotDepositionWk
' call and the message.
returnValues:
        Catch ex As Exception
            ' All errors end here, including the ApplicationExceptions thrown above, and are shown
            ' to the user instead of propagating.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        End Try
    End Function

    ''' <summary>
    ''' The first query lists source IDs from its first column. For each ID, the sum query is
    ''' rewritten for that source and run as a scalar. The smallest and largest numeric sums and
    ''' their source IDs come back through the ByRef arguments. If no sum is numeric, those
    ''' arguments are left unchanged. All errors are swallowed and nothing is returned.
    ''' </summary>
    Public Function GetBoundaryRange(ByVal connection As DbConnection, ByVal queryModelBoundary As String, ByVal queryBoundarySum As String, ByVal boundaryID As Long, ByRef minValue As Double, ByRef maxValue As Double, ByRef minbndid As Long, ByRef maxbndid As Long)
        Try
            Dim dataReader As DbDataReader
            Dim command As DbCommand
            Dim sourceIDList As New ArrayList
            Dim SourceSumList As New ArrayList
            Dim sourceID As Long
            Dim query As String
            Dim i As Long
            Dim sourceSumHash As New Hashtable
            Dim sourceSum As Double
            Dim hasValue As Boolean
            Dim queryRetVal As Object
            Dim sum As Double = 0

            hasValue = True

            'get the ids of the source at that boundary
            command = ApConfigIXDEZO.NewCommand(queryModelBoundary, m_connection)
            ' A CommandTimeout of 0 makes the command wait without limit.
            command.CommandTimeout = 0

            Try
                dataReader = command.ExecuteReader

                While dataReader.Read
                    ' A value that cannot convert to Long throws into the outer Catch, which
                    ' abandons the remaining rows and the min/max step.
                    sourceID = dataReader.GetValue(0)
                    sourceIDList.Add(sourceID)
                End While
                dataReader.Close()

                For i = 0 To sourceIDList.Count - 1
                    sourceID = sourceIDList.Item(i)
                    ' This is a plain text replacement, so the query must contain "Source_ID = "
                    ' followed by boundaryID with exactly that spacing. With boundaryID 5 and
                    ' source 12, "Source_ID = 5" becomes "Source_ID = 12".
                    query = queryBoundarySum.Replace("Source_ID = " & boundaryID, "Source_ID = " & sourceID)
                    ' A failing sum query for one source is skipped and the loop moves on to the
                    ' next source.
                    Try
                        command = ApConfigIXDEZO.NewCommand(query, m_connection)
                        command.CommandTimeout = 0
                        queryRetVal = command.ExecuteScalar
                        ' Non-numeric results, such as DBNull when no rows match, are left out of
                        ' the range.
                        If IsNumeric(queryRetVal) Then
                            sourceSum = queryRetVal
                            SourceSumList.Add(sourceSum)
                            ' When sums are equal, the first source keeps the entry. If sources 3
                            ' and 7 both sum to 10.0, the hash maps 10.0 to 3.
                            If Not sourceSumHash.Contains(sourceSum) Then
                                sourceSumHash.Add(sourceSum, sourceID)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next


                'get the max and min value
                If SourceSumList.Count > 0 Then
                    ' Sorting ascending puts the minimum at index 0, and after Reverse index 0
                    ' holds the maximum. For sums {4.5, 1.2, 9.0} the result is min 1.2 and max
                    ' 9.0, each with its source ID from the hash.
                    SourceSumList.Sort()
                    minValue = SourceSumList.Item(0)
                    minbndid = sourceSumHash.Item(minValue)
                    SourceSumList.Reverse()
                    maxValue = SourceSumList.Item(0)
                    maxbndid = sourceSumHash.Item(maxValue)
                End If

            Catch ex As Exception

            End Try


        Catch ex As Exception

        End Try
    End Function

#End Region



End Class

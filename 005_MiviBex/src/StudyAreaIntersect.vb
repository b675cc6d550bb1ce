Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Utility.CATIDs
Imports System.IO
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Collections
Imports System.Data.OleDb
Imports ApFramework9

''' <summary>
''' ArcMap command that records, for each chosen study-area polygon, how much of each model grid
''' cell lies inside it, writing one row per area and cell pair into a database table named after
''' the study-area dataset with an "_INT" suffix. OnCreate keeps the ArcMap application. OnClick
''' finds a connection string in the configuration or from a dialog, opens the shared connection
''' m_connection, and calls StudyAreaIntersectWp. That method has the StudyArea and ModelGrid layers
''' resolved and then runs StudyAreaIntersectWk. The worker runs every SQL statement through
''' m_connection, and OnClick's Finally closes that connection when the run ends. SQL text comes
''' from templates stored in a query table, with placeholder words replaced.
''' </summary>
<ComClass(StudyAreaIntersect.ClassId, StudyAreaIntersect.InterfaceId, StudyAreaIntersect.EventsId)> _
Public Class StudyAreaIntersect
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM calls this when the assembly is registered; MxCommands.Register puts the class in the
    ''' ArcMap commands category so it can be added to toolbars.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses Reg by removing the class from the ArcMap commands category when COM unregisters
    ''' the assembly.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Set and opened in OnClick, used by every SQL command in StudyAreaIntersectWk, and closed and
    ''' cleared in OnClick's Finally, so it is only valid during one click.
    ''' </summary>
    Private m_connection As DbConnection

#Region "COM GUIDs"
    ''' <summary>
    ''' Identifiers COM uses for this class through the ComClass attribute; changing them gives the
    ''' command a new COM identity.
    ''' </summary>
    Public Const ClassId As String = "beda1f37-d269-436f-87a6-8872eb83c913"
    Public Const InterfaceId As String = "1a1d59af-2f03-4965-b73e-24b369d757d7"
    Public Const EventsId As String = "be7e703a-0e63-4e02-9d08-394640bc6eaf"
#End Region

#Region "Class member variables"
    ''' <summary>
    ''' Assigned only in OnCreate when the hook is an ArcMap application; OnClick reads it without a
    ''' check, so a click with no accepted hook ends in OnClick's catch message.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Instance made in OnCreate and used by the worker to get the selection; the connection,
    ''' command and SQL template helpers are called as shared members of the same class.
    ''' </summary>
    Private m_apConfigIXDEZO As ApConfigIXDEZO
    ''' <summary>
    ''' Starts as the caption and is turned into a help path in OnCreate.
    ''' </summary>
    Private m_helpTopic As String
#End Region

    ''' <summary>
    ''' Sets the text ArcMap shows for the command; m_name must stay unique among registered
    ''' commands.
    ''' </summary>
    Sub New()
        Try
            MyBase.m_caption = "Intersect Study Area"
            MyBase.m_category = "MiviBex" 'localizable text
            MyBase.m_message = "Intersect Study Area"
            MyBase.m_toolTip = "Intersect Study Area"
            MyBase.m_name = "IntersectStudyArea" 'unique id, non-localizable
            ' Seeds the help topic with the caption so OnCreate has a value to build the help path
            ' from.
            m_helpTopic = MyBase.m_caption
            MyBase.m_helpID = 216
        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only an IMxApplication hook; any other hook leaves m_app, m_doc and the config
    ''' instance unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If (TypeOf hook Is IMxApplication) Then
                m_app = CType(hook, IApplication)
                m_doc = m_app.Document
                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                MyBase.m_helpFile = ApConfig.helpFileName
                'Replace application specific topic in the helpTopic e.g. space by underscore _
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic) 'set the default helptopic
                ' Builds the help path by trimming the topic and replacing each space with an
                ' underscore, for example "Intersect Study Area" becomes "Intersect_Study_Area"
                ' after the fixed prefix.
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
            Exit Sub
        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Entry point on each click: refreshes the map references, gets a connection string, opens the
    ''' connection, runs the work, and always tries to close the connection afterwards.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursorClass
            ' Stops when IsDocumentSaved returns False, before any database or layer work starts.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.m_toolTip, False) Then Exit Sub
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic) 'set the default helptopic
            ' Find the connection string to the IXDEZO schema tables
            Dim l_connString As String
            ' A connection string stored in the configuration under MiviBex is used directly and
            ' skips the dialog.
            l_connString = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "ConnectionString", "")
            If l_connString = "" Then
                If ApConfigIXDEZO.frmConnection Is Nothing Then
                    Dim l_frmConnection As New frmConnection
                    ' The form is kept in a shared field so its result can be read after
                    ' ShowDialog; each path out of this block sets the field back to Nothing, so
                    ' the next click builds a new dialog.
                    ApConfigIXDEZO.frmConnection = l_frmConnection
                    ApConfigIXDEZO.frmConnection.ShowDialog()
                    ' The field being Nothing after the dialog closes is treated as having no
                    ' connection string, and the command stops.
                    If ApConfigIXDEZO.frmConnection Is Nothing Then
                        MsgBox("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                    ' If the cancel button is clicked, then do not proceed.
                    If ApConfigIXDEZO.frmConnection.m_cancel Then
                        ' On cancel the shared field is cleared before leaving so no old form is
                        ' reused.
                        ApConfigIXDEZO.frmConnection = Nothing
                        Exit Sub
                    End If
                    ' Get the connection string the user selected.
                    l_connString = Trim$(ApConfigIXDEZO.frmConnection.cboConnString.Text)
                    ApConfigIXDEZO.frmConnection = Nothing
                    If l_connString = "" Then
                        MsgBox("SQL Connection string to the database is not defined.", MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                End If
            End If

            ' Set the connection to the database
            m_connection = ApConfigIXDEZO.NewConnection(l_connString)

            'Open connection to the database
            Try
                ' If the open fails, the full exception text is shown and the command stops; the
                ' Finally still runs but closes nothing because the state is not Open.
                m_connection.Open()
            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End Try

            'call the worker function
            Me.StudyAreaIntersectWp(0)

        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
            ' Closes and clears the connection only when it is still open, so each click starts
            ' with a new connection from NewConnection.
            If Not m_connection Is Nothing Then
                'Close the connection to the database
                If m_connection.State = ConnectionState.Open Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Describes the two layers the tool needs, has the framework resolve them, and passes the
    ''' result to the worker; silent = 0 (as OnClick passes) shows the worker's message.
    ''' </summary>
    Private Function StudyAreaIntersectWp(ByVal silent As Integer) As Long
        Try
            ' Stops before any layer work when the framework's program manager is not available.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!", , Nothing)
                Exit Function
            End If

            'define the schema
            Dim l_ApLayers As New ApLayers
            Dim l_ApLayer As ApLayer
            Dim l_ApFields As ApFields
            Dim l_ApField As ApField
            With l_ApLayers
                ' Both layers are requested as simple polygon feature layers with no overwrite;
                ' each is added under its tag name so the worker can find it with
                ' GetApLayerByTagName.
                l_ApLayer = .Create("StudyArea", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
                .Add(l_ApLayer, l_ApLayer.TagName)
                l_ApLayer = .Create("ModelGrid", True, ApLayerType.apFeatureLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo, ApHas.apNo, "", True)
                .Add(l_ApLayer, l_ApLayer.TagName)
            End With
            ' At this point l_ApLayer refers to ModelGrid, the layer created last, so the required
            ' integer field CELL_ID is attached to the grid layer only.
            l_ApFields = l_ApLayer.Fields
            With l_ApFields
                l_ApField = .Create("CELL_ID", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
                .Add(l_ApField, l_ApField.TagName)
            End With

            ' Parameters for layer resolution, each keyed by a resource string: caption, help file
            ' and topic, verify flag 1, the focus map name and the configuration node.
            Dim l_tmpCol As dCollection
            l_tmpCol = New dCollection
            With l_tmpCol
                .Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))  'UDCaption
                .Add(ApConfigG.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
                .Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
                .Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
                .Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
                .Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))
            End With

            ' The code reads the returned collection by key: "0" holds the resolved ApLayers and
            ' "1" holds an ApError when resolution failed.
            l_tmpCol = ApConfig.apProgMgr.GetApLayersByCollection(l_ApLayers, l_tmpCol)
            Dim msg As String
            If l_tmpCol Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Dim apExp1 As ApplicationException = New ApplicationException(msg)
                Throw apExp1
            Else
                ' When no layers come back, there are three cases: no error or a cancel error ends
                ' quietly, and any other error is thrown with its text in front of the message.
                l_ApLayers = CType(l_tmpCol.GetValue(CStr(0)), ApLayers)
                If l_ApLayers Is Nothing Then
                    Dim aE As ApError = CType(l_tmpCol.GetValue(CStr(1)), ApError)
                    If aE Is Nothing Then
                    Else
                        msg = "Problem with input themes.  Operation cancelled!"
                        If Not aE.Number = ApErrorCode.ApCancel Then
                            msg = aE.toString & " " & msg
                            Dim apExp2 As ApplicationException = New ApplicationException(msg)
                            Throw apExp2
                        End If
                    End If
                    Exit Function
                End If
                ' A resolved but empty layer set is treated the same as a failure.
                If l_ApLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Dim apExp3 As ApplicationException = New ApplicationException(msg)
                    Throw apExp3
                End If
            End If

            Dim l_msg As String
            Dim l_result As Long

            'call the worker function
            l_result = StudyAreaIntersectWk(l_ApLayers, m_caption, l_msg)
            ' Any value other than 0 suppresses the worker's message; OnClick always passes 0.
            If silent = 0 Then
                If l_msg <> "" Then
                    MsgBox(l_msg, MsgBoxStyle.Information, m_caption)
                End If
            End If

        Catch ex As Exception
            ' Every failure in this method ends in a message box and is not thrown again, so
            ' OnClick's own catch does not see it.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        End Try
    End Function

    ''' <summary>
    ''' Creates the intersect table, then walks the study-area features; for each area and grid cell
    ''' it computes the covered share of the cell and inserts a row only when that pair is not
    ''' already stored. Its result is reported through msgReturn.
    ''' </summary>
    Function StudyAreaIntersectWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim pApLayer As ApLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim l_shapeList As New ArrayList
        Dim l_poly As New ArrayList
        Dim pAreaFeatureCursor As IFeatureCursor = Nothing
        Dim selectionCount As Long
        Dim selectionSet As ISelectionSet = Nothing
        Dim selSet As Boolean
        Dim pCellFeatureCursor As IFeatureCursor
        Dim pCellFeature As IFeature
        Dim studyCellCursor As IFeatureCursor
        Dim pSpatialFilter As ISpatialFilter = Nothing
        Dim GridSpatialRef As ISpatialReference2
        Dim sameGrids As Boolean
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Try
            'Get the layers involved in the operation
            'Study area layer
            pApLayer = apLayers.GetApLayerByTagName("StudyArea")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Field indexes on both layers are refreshed against their feature classes before the
            ' loop reads any ApField.index.
            pApLayer.Fields.UpdateFieldsIndex2(pFeatureClass)

            'Grid layer
            Dim pGridApLayer As ApLayer
            pGridApLayer = apLayers.GetApLayerByTagName("ModelGrid")
            Dim GridfeatureLayer As IFeatureLayer
            GridfeatureLayer = pGridApLayer.pLayer
            Dim GridFeatureClass As IFeatureClass
            GridFeatureClass = GridfeatureLayer.FeatureClass
            pGridApLayer.Fields.UpdateFieldsIndex2(GridFeatureClass)

            Dim pTable As ITable
            ' Query table that holds the named SQL templates used below.
            pTable = ApConfigIXDEZO.SQLQueryTable
            Dim intSQLCommand As DbCommand

            ' Create table for storing intersection fractions
            Dim pDataset As IDataset
            pDataset = pFeatureClass
            ' The table name follows the study-area dataset, for example dataset "Basins" gives
            ' "Basins_INT".
            Dim pIntersectTable As String = pDataset.Name & "_INT"
            Dim SQLQueryString As String
            SQLQueryString = ApConfigIXDEZO.GetSQLQuery(pTable, "CreateAreaIntersect")
            If SQLQueryString = "" Then
                ApConfigG.ShowMessage("SQL query string to create area intersect table is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                Exit Function
            End If
            ' Puts the actual table name in place of the IntTable placeholder in the create
            ' template.
            SQLQueryString = SQLQueryString.Replace("IntTable", pIntersectTable)
            Dim numCellIDRecords As Long
            Dim errMessage As String

            ' Any failure of the create statement is kept only in errMessage, and the run
            ' continues with the checks and inserts.
            Try
                intSQLCommand = ApConfigIXDEZO.NewCommand(SQLQueryString, m_connection)
                intSQLCommand.CommandTimeout = 0
                numCellIDRecords = intSQLCommand.ExecuteNonQuery
            Catch ex As Exception
                errMessage = ex.ToString
            End Try

            Dim pApField As ApField
            ' CELL_ID is taken from the grid layer; in the same-layer case its index is also used
            ' to read values from the study-area features.
            pApField = pGridApLayer.Fields.GetApFieldByTagName("CELL_ID")

            'Get the selected set of areas
            Dim strProblem As String

            Dim pAreaFeature As IFeature
            Dim pAreaShape As IGeometry
            Dim pCellShape As IGeometry

            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Getting the selection from the area layer"
            ' Fills the cursor, count, selection set and selSet flag; any non-empty problem text
            ' stops the run with a cancel message.
            strProblem = m_apConfigIXDEZO.GetSelectionFeatureLayer(pFeatureLayer, pAreaFeatureCursor, selectionCount, selectionSet, selSet)
            If strProblem <> "" Then
                msgReturn = "Could not get the selection set for " & pApLayer.Name & ",Operation cancelled!"
                Exit Function
            End If
            If selSet Then
                Dim l_answer As Long
                ' selSet True is answered with this prompt about having no selection; OK goes on
                ' with the cursor, and Cancel leaves with an empty message so nothing is shown.
                l_answer = MsgBox("There are no selected features in the layer " & pApLayer.Name & "." & vbCrLf & _
                        "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                If l_answer = MsgBoxResult.Cancel Then
                    msgReturn = ""
                    Exit Function
                End If
            End If

            Dim m As Long
            Dim WtrshdIntersection As ITopologicalOperator

            Dim fraction As Double

            Dim saCellVal As Object

            'Retrieve the first feature from the pAreaFeatureCursor
            pAreaFeature = pAreaFeatureCursor.NextFeature

            m = 0
            Dim pOverlapHash As Hashtable
            pOverlapHash = New Hashtable
            Dim SpatialReferencesDifferent As Boolean = False

            ' Layers with equal names are treated as the same grid, so each feature becomes its
            ' own cell with fraction 1 and no geometry work is done.
            If pApLayer.Name = pGridApLayer.Name Then
                sameGrids = True
            Else
                Dim GridGeoDataset As IGeoDataset
                GridGeoDataset = GridFeatureClass
                Dim StudyAreaGeoDataset As IGeoDataset = pFeatureClass
                GridSpatialRef = GridGeoDataset.SpatialReference
                Dim StudyAreaSpatialRef As ISpatialReference2
                StudyAreaSpatialRef = StudyAreaGeoDataset.SpatialReference
                ' Areas are projected only when both spatial references are known and their names
                ' differ.
                If Not GridSpatialRef Is Nothing And Not StudyAreaSpatialRef Is Nothing Then
                    If GridSpatialRef.Name <> StudyAreaSpatialRef.Name Then SpatialReferencesDifferent = True
                End If
            End If

            'loop through rows (AreaFeatures)
            m = 0

            m_mouseCursor.SetCursor(2)

            Dim insertAreaInt As String
            Dim checkAreaIDCellID As String
            Dim updateAreaInt As String
            ' Template that counts rows for an area and cell pair; TableName is replaced now, and
            ' CellID and AreaID are replaced for each pair.
            checkAreaIDCellID = ApConfigIXDEZO.GetSQLQuery(pTable, "CheckCellIDAreaID")
            If checkAreaIDCellID = "" Then
                ApConfigG.ShowMessage("SQL query string to check CellID in the intersect table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                Exit Function
            End If
            checkAreaIDCellID = checkAreaIDCellID.Replace("TableName", pIntersectTable)

            ' Template for the insert; a missing template stops the run before any area is
            ' processed.
            updateAreaInt = ApConfigIXDEZO.GetSQLQuery(pTable, "InsertAreaInt")
            If updateAreaInt = "" Then
                ApConfigG.ShowMessage("SQL query string to insert into Area intersect table is not defined in EPASQLString table in ArcHydro Schema Database!", "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                Exit Function
            End If
            updateAreaInt = updateAreaInt.Replace("TableName", pIntersectTable)

            ' The progress bar range is set only for more than one feature, and it is advanced
            ' under the same condition.
            pStepProgressor = m_app.StatusBar.ProgressBar

            pStepProgressor.Show()
            If selectionCount > 1 Then
                pStepProgressor.MaxRange = selectionCount
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Intersecting study area features with grid cells..."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If

            Dim areaFeatureID As Long

            ' One pass per study-area feature from the cursor, whether it covers the selection or
            ' the whole layer.
            Do Until pAreaFeature Is Nothing
                m_app.StatusBar.Message(0) = "Processing area feature with OID = " & pAreaFeature.OID
                areaFeatureID = pAreaFeature.OID

                If sameGrids Then
                    'Pass this code if the study areas and the grid cells are from the same layer
                    fraction = 1
                    ' In this branch the cell value comes from the area feature itself, using the
                    ' grid layer's CELL_ID index.
                    saCellVal = pAreaFeature.Value(pApField.index)
                    Dim pCount As Long = 0
                    Dim pQuery As String

                    Try
                        ' Each occurrence of the placeholder words is replaced with its value, for
                        ' example cell 42 and area OID 7 put "42" and "7" into the count query.
                        pQuery = checkAreaIDCellID.Replace("CellID", CStr(saCellVal))
                        pQuery = pQuery.Replace("AreaID", areaFeatureID)
                        intSQLCommand = ApConfigIXDEZO.NewCommand(pQuery, m_connection)
                        intSQLCommand.CommandTimeout = 0
                        ' If the count query fails, pCount stays 0 and an insert is still
                        ' attempted.
                        pCount = intSQLCommand.ExecuteScalar
                    Catch ex As Exception
                        errMessage = ex.ToString
                    End Try

                    ' Inserting only when no row exists lets a rerun over the same areas add only
                    ' the missing pairs.
                    If pCount = 0 Then
                        Try
                            ' Insert into the pIntersectTable.
                            insertAreaInt = updateAreaInt.Replace("CellID", CStr(saCellVal))
                            insertAreaInt = insertAreaInt.Replace("AreaID", areaFeatureID)
                            ' Here the fraction is always 1, and it goes into the SQL text
                            ' directly rather than as a parameter.
                            insertAreaInt = insertAreaInt.Replace("AreaFraction", fraction)
                            intSQLCommand = ApConfigIXDEZO.NewCommand(insertAreaInt, m_connection)
                            intSQLCommand.CommandTimeout = 0
                            numCellIDRecords = intSQLCommand.ExecuteNonQuery
                        Catch ex As Exception
                            errMessage = ex.ToString
                        End Try
                    End If
                Else
                    ' Different grids: Process based on intersection of areas with cells 
                    pAreaShape = pAreaFeature.ShapeCopy
                    ' The shape is a copy, so projecting it into the grid's reference does not
                    ' change the stored area feature.
                    If SpatialReferencesDifferent Then
                        pAreaShape.Project(GridSpatialRef)
                    End If

                    ' The same geometry seen as a topological operator, used later to intersect it
                    ' with each partly covered cell.
                    WtrshdIntersection = pAreaShape

                    Dim feats1in2 As New Hashtable
                    'get all grid cells  completely covered by the study area (speed up processing)

                    Try
                        ' First search: cells wholly inside the area, which get fraction 1 without
                        ' an intersection.
                        pSpatialFilter = New SpatialFilterClass
                        With pSpatialFilter
                            .Geometry = pAreaShape
                            .GeometryField = GridFeatureClass.ShapeFieldName
                            .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                        End With
                        ' Recycling is False, so each returned feature is its own object.
                        pCellFeatureCursor = GridFeatureClass.Search(pSpatialFilter, False)

                        pCellFeature = pCellFeatureCursor.NextFeature
                    Catch ex As Exception
                        MsgBox("error in within cursor " & ex.ToString _
                            & " for area feature " & pAreaFeature.OID)
                    Finally
                        ' The filter is released after each search because a new one is built for
                        ' every search.
                        If Not pSpatialFilter Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                            pSpatialFilter = Nothing
                        End If
                    End Try

                    ' Stores each contained cell's OID as both key and value, so either lookup
                    ' finds it.
                    While Not pCellFeature Is Nothing
                        feats1in2.Add(CLng(pCellFeature.OID), CLng(pCellFeature.OID))
                        pCellFeature = pCellFeatureCursor.NextFeature
                    End While

                    If Not pCellFeatureCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCellFeatureCursor)
                        pCellFeatureCursor = Nothing
                    End If

                    'get all grid cells intersecting the study area (the remaining ones are the partially covered ones)
                    Try
                        ' Second search: every cell that touches the area, including the contained
                        ' ones, which the lookup below identifies.
                        pSpatialFilter = New SpatialFilterClass
                        With pSpatialFilter
                            .Geometry = pAreaShape
                            .GeometryField = GridFeatureClass.ShapeFieldName
                            .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        End With
                        studyCellCursor = GridFeatureClass.Search(pSpatialFilter, False)

                        pCellFeature = studyCellCursor.NextFeature
                    Catch ex As Exception
                        MsgBox("error in cellfeaturecursor " & ex.ToString _
                            & " for area feature " & pAreaFeature.OID)
                    Finally
                        If Not pSpatialFilter Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                            pSpatialFilter = Nothing
                        End If
                    End Try

                    m_mouseCursor.SetCursor(2)
                    While Not pCellFeature Is Nothing
                        saCellVal = pCellFeature.Value(pApField.index)
                        'If the grid cell is completely inside the study area
                        If feats1in2.ContainsValue(CLng(pCellFeature.OID)) Then
                            fraction = 1
                        Else
                            Try
                                ' The 2-dimensional intersect returns the overlap polygon; a
                                ' failure ends the whole run with a message naming the area and
                                ' cell, and the Finally releases the cursors.
                                pCellShape = WtrshdIntersection.Intersect(pCellFeature.ShapeCopy, esriGeometryDimension.esriGeometry2Dimension)

                            Catch ex As Exception
                                msgReturn = ex.ToString & " for area feature " _
                                    & pAreaFeature.OID & " cell feature " & pCellFeature.OID

                                Exit Function
                            End Try

                            Dim pAreaIntersect As IArea
                            Dim pAreaUK As IArea
                            'Get the fraction of the overlap area
                            pAreaIntersect = pCellShape
                            pAreaUK = pCellFeature.ShapeCopy
                            ' Share of the cell covered by the area, in the grid's units, for
                            ' example an overlap of 25 on a cell of 100 gives 0.25.
                            fraction = pAreaIntersect.Area / pAreaUK.Area
                            If Not pAreaUK Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pAreaUK)
                                pAreaUK = Nothing
                            End If
                        End If

                        Dim pCount As Long = 0
                        Dim pQuery As String

                        Try
                            pQuery = checkAreaIDCellID.Replace("CellID", CStr(saCellVal))
                            pQuery = pQuery.Replace("AreaID", areaFeatureID)
                            intSQLCommand = ApConfigIXDEZO.NewCommand(pQuery, m_connection)
                            intSQLCommand.CommandTimeout = 0
                            pCount = intSQLCommand.ExecuteScalar
                        Catch ex As Exception
                            errMessage = ex.ToString
                        End Try

                        If pCount = 0 Then
                            ' Insert into the pIntersectTable.
                            Try
                                insertAreaInt = updateAreaInt.Replace("CellID", CStr(saCellVal))
                                insertAreaInt = insertAreaInt.Replace("AreaID", areaFeatureID)
                                ' The fraction is passed as a typed parameter instead of text: the
                                ' placeholder becomes @AreaFraction and a parameter named
                                ' AreaFraction is added.
                                insertAreaInt = insertAreaInt.Replace("AreaFraction", "@AreaFraction")
                                intSQLCommand = ApConfigIXDEZO.NewCommand(insertAreaInt, m_connection)
                                Dim pFraction As DbParameter = intSQLCommand.CreateParameter()
                                pFraction.ParameterName = "AreaFraction" : pFraction.Value = fraction
                                intSQLCommand.Parameters.Add(pFraction)
                                intSQLCommand.CommandTimeout = 0
                                numCellIDRecords = intSQLCommand.ExecuteNonQuery
                            Catch ex As Exception
                                errMessage = ex.ToString
                            End Try
                        End If

                        ' Moves to the next intersecting cell; the loop ends when the cursor
                        ' returns Nothing.
                        pCellFeature = studyCellCursor.NextFeature
                    End While

                    ' Per-area COM objects are released here so they are not held across the loop
                    ' over areas.
                    If Not studyCellCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(studyCellCursor)
                        studyCellCursor = Nothing
                    End If

                    If Not pAreaShape Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pAreaShape)
                        pAreaShape = Nothing
                    End If
                    ' The contained-cell lookup is rebuilt for each area, so it is emptied here.
                    If Not feats1in2 Is Nothing Then
                        feats1in2.Clear()
                        feats1in2 = Nothing
                    End If

                    If Not WtrshdIntersection Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(WtrshdIntersection)
                        WtrshdIntersection = Nothing
                    End If

                End If

                'Next AreaFeature
                If selectionCount > 1 Then
                    ' Moves the progress bar one step per area feature, matching the StepValue of
                    ' 1 set above.
                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.Step()
                    End If
                End If
                ' Advances the area cursor; the loop ends when it returns Nothing.
                pAreaFeature = pAreaFeatureCursor.NextFeature
            Loop

            ' Set once every area feature has been processed; SQL errors caught inside the loop do
            ' not change this message.
            msgReturn = "Intersect Study Area operation successfully completed."

        Catch ex As Exception
            ' Any other exception returns its full text as the message, which the caller shows.
            msgReturn = ex.ToString

        Finally
            ' Releases any cursors still held after an early exit or exception, and hides the
            ' progress bar in every case.
            If Not pAreaFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pAreaFeatureCursor)
                pAreaFeatureCursor = Nothing
            End If
            If Not studyCellCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(studyCellCursor)
                studyCellCursor = Nothing
            End If
            If Not pCellFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCellFeatureCursor)
                pCellFeatureCursor = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
        End Try
    End Function
End Class

' Adds an ArcMap command that imports regular-interval time series from a DSS file into a time
' series table, one row per value, for features whose Name matches the DSS B part. A click runs
' DSSImportPreparationWp, which describes the needed layer, type table and time series table, lets
' the framework bind them, and passes them to DSSImportPreparationWk. Wk checks the inputs, shows
' the import dialog, opens the DSS file, builds its catalog and walks every path name in it. For
' each path it reads the values, deletes overlapping rows and inserts the new ones inside a
' geoprocessing edit session. OnClick must run before Wk, since it sets the map, view and cursor
' fields that Wk uses.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices.Marshal
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports System.Resources
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ApFramework9

<ComClass(DSSImport.ClassId, DSSImport.InterfaceId, DSSImport.EventsId)> Public Class DSSImport
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs identify the class, its interface and its events to COM, so changing any
    ''' of them makes the command register as a different component.
    ''' </summary>
    Public Const ClassId As String = "56393016-a6ce-43a7-8fec-8a04aadd13c0"
    Public Const InterfaceId As String = "fc8cc77e-1fcf-4e0e-bc79-6c649e0ba9ef"
    Public Const EventsId As String = "3e18a61f-5fc2-49f1-8f03-9ba817812ecc"
#End Region

#Region "COMRegister"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and places the command in the ArcMap commands
    ''' category, which lets it be added to a toolbar.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    'local variables to hold property value
    Private m_app As IApplication
    ''' <summary>
    ''' The document, map and view fields are refreshed on every click rather than in OnCreate, so
    ''' each import works against whichever map has focus at that time.
    ''' </summary>
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeview As IActiveView

    'class members
    Dim m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' Created in OnClick and set again just before the import loop, because modal dialogs shown in
    ''' between can reset the cursor.
    ''' </summary>
    Dim m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Built once in OnCreate and handed to the framework's tool UI as its help topic.
    ''' </summary>
    Dim m_helpTopic As String
    Dim m_utilsGen As New ApFramework9.ApUtilsGen
    'class properties
    Dim m_dSSFileName As String
    Dim m_dssFilePath As String
    ''' <summary>
    ''' Receives the time series table's name once Wk has resolved the bound layers.
    ''' </summary>
    Dim m_timeSeriesTableName As String
    Dim m_dssTypeTableName As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Called once when ArcMap loads the command, before any click, so the ApConfigHydro instance
    ''' and the help topic are ready for OnClick.
    ''' </summary>
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
        m_bitmap = Nothing
        m_category = "ArcHydroNet"
        m_caption = "Import from DSS"
        m_message = "Import from DSS"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        m_helpID = 229
        ' The help topic comes from the framework config when it is set there, and the caption is
        ' used otherwise.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, Me.GetType.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        ' For example, the caption "Import from DSS" becomes "::/ARCHYDRO_rtf/Import_from_DSS": it
        ' is trimmed, spaces become underscores, and the result is prefixed with the folder inside
        ' the help file.
        m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

    End Sub

    Public Overloads Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            m_mousecursor = New MouseCursor
            ' Cursor 2 is the hourglass, as the trailing comment notes, and it stays shown while
            ' the framework dialog and the import run.
            m_mousecursor.SetCursor(2) 'hourglass

            ' Zero asks for the result message to be shown, and any nonzero value suppresses it.
            DSSImportPreparationWp(0)
        Catch ex As Exception
            ' An exception whose message is the text of the cancel code means the user cancelled,
            ' so it is dropped silently and every other message is shown.
            If StrComp(ex.Message, CStr(ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            Else

            End If
        Finally
        End Try

    End Sub
    ''' <summary>
    ''' Builds descriptors for three inputs and asks the framework to match them to map layers, then
    ''' runs the import on the matched set. A framework cancel ends the run without a message, while
    ''' any other failure surfaces as a message box caught at the bottom.
    ''' </summary>
    Private Sub DSSImportPreparationWp(ByVal silent As Integer)
        Try
            ' The framework's program manager must already be loaded, because every resource
            ' string and the layer binding below go through it.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'create a collaction object and alm relates apLayers object
            '
            Dim apLayers As New ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            ' The TSLAYER descriptor takes the framework's default creation settings, so it is
            ' left to the user to pick an existing point layer.
            apLayer = apLayers.Create("TSLAYER")

            apLayers.Add(apLayer, apLayer.TagName)
            'Tag, Name, Desc, Type and nonspatial are set by class, set value for creation and fields
            Dim pFields As ApFramework9.ApFields
            Dim pField As ApFramework9.ApField
            pFields = apLayer.Fields
            pField = pFields.Create("NAME")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("HYDROID")
            pFields.Add(pField, pField.TagName)

            ' TSTYPEINFO is a non-spatial table whose rows supply the variable names and type IDs
            ' offered in the import dialog.
            apLayer = apLayers.Create("TSTYPEINFO", True, ApFramework9.ApLayerType.apTableLayer, , , esriGeometryType.esriGeometryPoint)
            apLayers.Add(apLayer, apLayer.TagName)
            pFields = apLayer.Fields
            pField = pFields.Create("VARIABLE")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSTYPEID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSINTERVAL")
            pFields.Add(pField, pField.TagName)
            ' The time series table is marked must-append and every field must exist, so the
            ' framework binds only an existing table with these five fields.
            apLayer = apLayers.Create("TSTABLE", False, ApFramework9.ApLayerType.apTableLayer, ApFramework9.ApLayerCreation.apMustAppendToTable, , esriGeometryType.esriGeometryPoint)
            apLayers.Add(apLayer, apLayer.TagName)
            pFields = apLayer.Fields
            pField = pFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.apMustExist)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSTYPEID", ApFramework9.ApFieldMustExist.apMustExist)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSDATETIME", ApFramework9.ApFieldMustExist.apMustExist)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSDATETIME_DBL", ApFramework9.ApFieldMustExist.apMustExist)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSVALUE", ApFramework9.ApFieldMustExist.apMustExist)
            pFields.Add(pField, pField.TagName)

            '
            'do not forget to define the layer for Tool UI design
            'the layer name, layer alias and geometry type are set AUTOMATICALLY
            '
            Dim pLayers As ApFramework9.dCollection
            pLayers = New ApFramework9.dCollection
            ' The values in this collection are keyed by resource strings, and the framework uses
            ' them to build and title its layer-selection dialog.
            pLayers.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            pLayers.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            pLayers.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            ' Passes the value 1 under the verify key.
            pLayers.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            pLayers.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))

            pLayers.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            'user to set min and max values
            'should be same as the layer number in the toolbar design form
            '
            pLayers = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, pLayers)
            Dim errorString As String
            If pLayers Is Nothing Then
                errorString = "Problem with input themes.  Operation cancelled!"
                Dim apError As New ApplicationException(errorString)
                Throw apError
            End If
            apLayers = CType(pLayers.GetValue(0), ApFramework9.ApLayers)
            If apLayers Is Nothing Then
                Dim cError As ApFramework9.ApError
                cError = CType(pLayers.GetValue(1), ApFramework9.ApError)
                If Not cError Is Nothing Then
                    errorString = "Problem with input themes.  Operation cancelled!"
                    ' A cancel code returns quietly, and any other error is thrown with the
                    ' framework's description put in front.
                    If cError.Number <> ApErrorCode.ApCancel Then
                        errorString = cError.toString & " " & errorString
                        Dim apError As New ApplicationException(errorString)
                        Throw apError
                    Else
                        Exit Sub
                    End If
                End If
            Else
                'apLayers enumaration exist and apLayers nonspatial defines
                If apLayers.Count = 0 Then
                    errorString = "Problem with input layers,Operation cancelled!"
                    Dim apError As New ApplicationException(errorString)
                    Throw apError
                End If
                Dim res As String
                ' Wk reports both errors and success as a string, and an empty result means there
                ' is nothing to show.
                res = DSSImportPreparationWk(apLayers, m_caption)
                If res <> "" And silent = 0 Then MsgBox(res, MsgBoxStyle.Information, m_caption)
            End If

            Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "DSSImportPreparationWp")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the import and returns a message, which is empty on a dialog cancel, an error text, or
    ''' a count of rows written. The helper calls pass this function's own result variable ByRef as
    ''' their error output, and a non-empty value after a call means it failed and the function
    ''' returns early.
    ''' </summary>
    Function DSSImportPreparationWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String


        Dim tsLayer As ApFramework9.ApLayer
        Dim tsTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pfc As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFLayer As IFeatureLayer
        Dim pFidfield, pNamefield As ApFramework9.ApField
        Dim idIdx, nameIdx As String
        Dim strSQL As String
        Dim pFrmDSSImport As frmDSSImport
        Dim pGPUtilities As IGPUtilities2 = New GPUtilities
        Dim pFeatureCursor As IFeatureCursor
        Dim pCursor As ICursor
        Dim pStepProgressor As IStepProgressor

        Try

            tsLayer = apLayers.GetApLayerByTagName("TSLAYER")
            pFLayer = CType(tsLayer.pLayer, IFeatureLayer)
            pfc = pFLayer.FeatureClass
            ' Field indexes must be refreshed against the actual feature class before the index
            ' properties are read, because the bound layer's field order is only known at run
            ' time.
            tsLayer.Fields.UpdateFieldsIndex(pfc)
            pNamefield = tsLayer.Fields.GetApFieldByTagName("NAME")
            nameIdx = CType(pNamefield.index, String)
            pFidfield = tsLayer.Fields.GetApFieldByTagName("HYDROID")
            idIdx = pFidfield.index

            Dim psquery As IQueryFilter
            psquery = New QueryFilter
            psquery.WhereClause = pFidfield.Name & " Is Null"
            ' Any null HydroID or Name stops the import before the dialog opens, since each DSS
            ' path is matched by name and written by HydroID.
            If pfc.FeatureCount(psquery) > 0 Then

                strSQL = "Null value found for HydroID in " & tsLayer.Name
                DSSImportPreparationWk = strSQL
                Exit Function
            End If
            psquery = New QueryFilter
            psquery.WhereClause = pNamefield.Name & " Is Null"
            If pfc.FeatureCount(psquery) > 0 Then

                strSQL = "Null value found for Name in " & tsLayer.Name
                DSSImportPreparationWk = strSQL
                Exit Function
            End If


            Dim tsInfoLayer As ApFramework9.ApLayer
            tsInfoLayer = apLayers.GetApLayerByTagName("TSTYPEINFO")
            Dim tsTableLayer As ApFramework9.ApLayer
            tsTableLayer = apLayers.GetApLayerByTagName("TSTABLE")

            m_timeSeriesTableName = tsTableLayer.Name
            tsTable = tsTableLayer.pTable
            tsTableLayer.Fields.UpdateFieldsIndex2(tsTable)
            Dim pFeatureIdfield, pTsTypeidfield, pDateTimefield, pDateTimeDbfield, pValuefield As ApFramework9.ApField
            pFeatureIdfield = tsTableLayer.Fields.GetApFieldByTagName("FEATUREID")
            pTsTypeidfield = tsTableLayer.Fields.GetApFieldByTagName("TSTYPEID")
            pDateTimefield = tsTableLayer.Fields.GetApFieldByTagName("TSDATETIME")
            pDateTimeDbfield = tsTableLayer.Fields.GetApFieldByTagName("TSDATETIME_DBL")
            pValuefield = tsTableLayer.Fields.GetApFieldByTagName("TSVALUE")
            ' Indexes the four key columns of the time series table, because the range delete
            ' below filters on feature ID, type ID and the double date.
            ESRI.APWR.ApHydro.GDBHelper.AddFieldIndex(tsTable, pFeatureIdfield.Name, DSSImportPreparationWk)
            ESRI.APWR.ApHydro.GDBHelper.AddFieldIndex(tsTable, pTsTypeidfield.Name, DSSImportPreparationWk)
            ESRI.APWR.ApHydro.GDBHelper.AddFieldIndex(tsTable, pDateTimefield.Name, DSSImportPreparationWk)
            ESRI.APWR.ApHydro.GDBHelper.AddFieldIndex(tsTable, pDateTimeDbfield.Name, DSSImportPreparationWk)

            psquery = New QueryFilter
            psquery.WhereClause = pDateTimeDbfield.Name & " Is Null"
            ' Rows with an empty double date are filled from TSDATETIME, which lets the numeric
            ' range delete below also reach rows written by other tools.
            If tsTable.RowCount(psquery) > 0 Then

                Call ESRI.APWR.ApHydro.GDBHelper.CalculateFieldGP(tsTableLayer, "TSDATETIME_DBL", "TSDATETIME", DSSImportPreparationWk)
            End If

            ' An open export dialog is closed first, so only one DSS dialog is active at a time.
            If Not ApConfigHydro.FRM_DSSEXPORT Is Nothing Then
                ApConfigHydro.FRM_DSSEXPORT.Close()
            End If

            pFrmDSSImport = New frmDSSImport(tsInfoLayer)
            pFrmDSSImport.toolTipTSType.SetToolTip(pFrmDSSImport.cboTSType, "Timeseries Type must match C part in DSS path.")
            pFrmDSSImport.tooltipDSS.SetToolTip(pFrmDSSImport.txtDSSFile, "Only Regular Interval Timeseries will be imported. Name field in the TS Layer must match B part in DSS path.")
            ApConfigHydro.FRM_DSSIMPORT = pFrmDSSImport
            ApConfigHydro.FRM_DSSIMPORT.ShowDialog()
            ' The shared dialog reference is checked after ShowDialog returns, and Nothing there
            ' ends the import quietly.
            If ApConfigHydro.FRM_DSSIMPORT Is Nothing Then

                DSSImportPreparationWk = ""
                Exit Function
            End If
            ApConfigHydro.FRM_DSSIMPORT = pFrmDSSImport
            ' m_bOK is false unless the user confirmed, and the shared reference is cleared so no
            ' stale dialog is left behind.
            If Not pFrmDSSImport.m_bOK Then
                ApConfigHydro.FRM_DSSIMPORT = Nothing
                DSSImportPreparationWk = ""
                Exit Function
            End If
            ' The type ID chosen in the dialog is stamped on every inserted row and used to scope
            ' the delete.
            Dim tsType As Integer = ApConfigHydro.FRM_DSSIMPORT.m_tsTypeID

            Dim pStatusBar As IStatusBar
            Dim pTrackCancel As ITrackCancel
            pStatusBar = m_app.StatusBar
            pStepProgressor = pStatusBar.ProgressBar

            pTrackCancel = New CancelTracker


            Dim selectionCount As Long
            Dim pSelection As ISelectionSet
            Dim iscanceled As Boolean
            Dim hr As Long
            ' Only the selection set is used later, to look up features by name, so the cursor
            ' this call returns is released at once.
            hr = m_apConfigHydro.GetSelectionFeatureLayer(pFLayer, pFeatureCursor, selectionCount, pSelection, iscanceled)

            If hr <> 0 Then
                strSQL = "Could not get the selection set for " & tsLayer.Name & ",Operation cancelled!"
                DSSImportPreparationWk = strSQL
                Exit Function
            End If

            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If


            'get the input dss name
            Dim pDSSFileName As String = pFrmDSSImport.txtDSSFile.Text

            Dim retCode As Boolean
            ' Work array of 60,001 integers handed to the DSS routines by its element 1, and the
            ' same array must reach every later DSS call on this file.
            Dim ifltab(200 * 300) As Integer
            ' File unit 10 is the same unit that the Finally block closes.
            Dim funit As Long = 10
            Dim dataPath As String
            Dim nPaths As Long
            Dim pathsArray() As String


            'prepare time series
            retCode = OpenDSSFile(pDSSFileName, ifltab, DSSImportPreparationWk, 0, funit)

            If DSSImportPreparationWk <> "" Then Return DSSImportPreparationWk

            GenerateDSSCatalog(pDSSFileName, ifltab, DSSImportPreparationWk)

            If DSSImportPreparationWk <> "" Then Return DSSImportPreparationWk


            ' The catalog sits beside the DSS file with its last three characters swapped, so
            ' "run.dss" gives "run.dsc".
            dataPath = Left(pDSSFileName, Len(pDSSFileName) - 3) & "dsc"


            PathNamesInDSSCatalog(dataPath, nPaths, pathsArray, DSSImportPreparationWk)
            If DSSImportPreparationWk <> "" Then Return DSSImportPreparationWk


            'now start the import
            Dim pPath As String
            Dim pos As Integer
            pStepProgressor.Show()

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Importing time series from DSS...."
            Dim aParm As String
            Dim cparm As String
            Dim dparm As String
            Dim eparm As String
            Dim cDataType As String
            Dim sDate As String
            Dim eDate As String
            Dim timeInterval As String
            Dim nwrite As Long = 0
            Dim iSkip As Long
            Dim iRetrieve As Long
            Dim iFound As Long
            Dim iEndDate As Long
            Dim nData As Long
            Dim nCount As Long
            Dim dataValues() As Single
            Dim currentJulian As Date

            Dim firstJulian As Double
            Dim lastJulian As Double
            Dim currentValue As Single
            Dim dateTimeCollection As New ArrayList
            Dim dataCollection As New ArrayList
            Dim BStr As String
            Dim JStr As String
            Dim BEStr As String
            Dim JulianBeginNew As String
            'define a rowbuffer
            Dim featureID As Integer
            Dim featureCounter As Long = 0
            Dim dateTimeCounter As Long = 0
            Dim counter As Long
            ' Every insert happens inside this edit session, which is closed with False on success
            ' and with True on any error exit.
            pGPUtilities.SetupEditSession(tsTable)
            For pos = 0 To nPaths - 1
                dateTimeCollection = New ArrayList
                dataCollection = New ArrayList
                ' The collections and counter are reset for each path, so the range delete for one
                ' path never uses dates taken from another.
                dateTimeCounter = 0

                pPath = pathsArray(pos)

                retCode = ExtractPathPart(pPath, "B", aParm)
                If retCode <> 0 Then
                    DSSImportPreparationWk = "Could not extract DSS B Part"
                    pGPUtilities.CleanupEditSession(True)
                    Exit Function
                End If

                aParm = Trim(aParm)
                psquery = New QueryFilter
                ' Single quotes in the B part are doubled for the SQL literal, so B part O'Neil
                ' becomes Name = 'O''Neil'.
                psquery.WhereClause = pNamefield.Name & " = '" & Replace(aParm, "'", "''") & "'"
                'read time series
                pSelection.Search(psquery, False, pFeatureCursor)
                Dim pFeature As IFeature
                pFeature = pFeatureCursor.NextFeature
                If Not pFeature Is Nothing Then
                    featureCounter += 1
                    featureID = pFeature.Value(idIdx)
                    If Not pCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                    ' A new buffered insert cursor is opened for each matched feature after the
                    ' previous one is released, and rows stay buffered until Flush.
                    pCursor = tsTable.Insert(True)
                    retCode = ExtractPathPart(pPath, "C", cparm)
                    If retCode <> 0 Then
                        DSSImportPreparationWk = "Could not extract DSS C Part"
                        pGPUtilities.CleanupEditSession(True)
                        Exit Function
                    End If
                    cparm = Trim(cparm)


                    ' The C part is compared with the dialog's variable ignoring case, and paths
                    ' for other variables are left out.
                    If StrComp(cparm, ApConfigHydro.FRM_DSSIMPORT.m_tsTypeVariable, CompareMethod.Text) = 0 Then

                        retCode = ExtractPathPart(pPath, "D", dparm)
                        If retCode <> 0 Then
                            DSSImportPreparationWk = "Could not extract DSS D Part"
                            pGPUtilities.CleanupEditSession(True)
                            Exit Function
                        End If
                        dparm = Trim(dparm)

                        retCode = ExtractPathPart(pPath, "E", eparm)
                        If retCode <> 0 Then
                            DSSImportPreparationWk = "Could not extract DSS E Part"
                            pGPUtilities.CleanupEditSession(True)
                            Exit Function
                        End If
                        eparm = Trim(eparm)


                        ' The D part provides the start date, and the start time is always "0000",
                        ' so every series begins at midnight of that date.
                        sDate = Trim(dparm)

                        eDate = sDate

                        timeInterval = "0000"


                        BStr = Trim(sDate) '"1990/1/1"
                        JStr = Trim(timeInterval) ' "0000"

                        BEStr = Trim(eDate)


                        JulianBeginNew = DSStoDateTime(BStr, JStr)

                        ' ZDTYPE sets iFound, cDataType and iEndDate for the path, and iFound
                        ' becomes the number of values to read.
                        ZDTYPE(ifltab(1), pPath, Len(pPath), iFound, iRetrieve, cDataType, Len(cDataType), iEndDate)
                        iRetrieve = iFound
                        'split the storage problem
                        ReDim dataValues(iRetrieve)
                        iSkip = 0
                        ' Only an iEndDate of 100 leads to rows being read and written, and every
                        ' other value skips the path.
                        Select Case iEndDate
                            Case Is = 100
                                ZRRTS(ifltab(1), pPath, Len(pPath), BStr, Len(BStr), JStr, Len(JStr), iRetrieve, dataValues(1), BEStr, Len(BEStr), cDataType, Len(cDataType), iEndDate, iSkip)
                                nData = 0
                                If iRetrieve > 1 Then
                                    pStepProgressor.MaxRange = iRetrieve
                                    pStepProgressor.MinRange = 0
                                    pStepProgressor.Message = "Importing time series for path..." & pPath
                                    pStepProgressor.StepValue = 1
                                    pStepProgressor.Position = 0
                                End If
                                ' The date strings are reset to the start because the read call
                                ' may have changed them.
                                BStr = Trim(sDate) '"1990/1/1"
                                JStr = Trim(timeInterval) ' "0000"
                                m_mousecursor.SetCursor(2)
                                For nCount = 1 To iRetrieve
                                    currentValue = dataValues(nCount)
                                    currentJulian = DSStoDateTime(BStr, JStr)

                                    ' Values equal to -901 or -902 are skipped, but the time still
                                    ' advances below, so later values keep their true dates. For
                                    ' example, five values with the third equal to -901 write four
                                    ' rows, dated at steps 1, 2, 4 and 5.
                                    If currentValue <> -901 And currentValue <> -902 Then
                                        dateTimeCounter += 1
                                        dateTimeCollection.Add(currentJulian)
                                        dataCollection.Add(currentValue)
                                        If dateTimeCounter = 1 Then
                                            firstJulian = currentJulian.ToOADate
                                            lastJulian = firstJulian
                                        Else
                                            lastJulian = currentJulian.ToOADate
                                        End If
                                    End If
                                    ' Moves the date strings forward by one interval of the E
                                    ' part, so each read value is dated at start plus its position
                                    ' times the interval.
                                    AddDSSTime(BStr, JStr, 1, eparm)


                                Next
                                ' Rounding to ten places matches the rounding applied to
                                ' TSDATETIME_DBL on insert, so the range bounds equal the stored
                                ' doubles exactly.
                                firstJulian = Math.Round(firstJulian, 10)
                                lastJulian = Math.Round(lastJulian, 10)
                                psquery = New QueryFilter
                                ' The invariant culture keeps a period as the decimal separator
                                ' whatever the system locale, which the SQL literal needs.
                                psquery.WhereClause = pFeatureIdfield.Name & " = " & featureID & " AND " & _
                                pTsTypeidfield.Name & " = " & tsType & " AND " & _
                                pDateTimeDbfield.Name & " >= " & firstJulian.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND " & _
                                 pDateTimeDbfield.Name & " <= " & lastJulian.ToString(System.Globalization.CultureInfo.InvariantCulture)

                                ' Existing rows for this feature and type within the new date
                                ' range are removed first, so a re-import replaces overlapping
                                ' values rather than duplicating them. With no valid value, the
                                ' bounds would be stale, so nothing is deleted.
                                If dateTimeCounter > 0 Then
                                    tsTable.DeleteSearchedRows(psquery)
                                End If
                                For ndate As Long = 0 To dateTimeCollection.Count - 1
                                    currentJulian = dateTimeCollection.Item(ndate)
                                    currentValue = dataCollection.Item(ndate)
                                    nwrite = nwrite + 1
                                    nData = nData + 1
                                    pStepProgressor.Message = "Importing time series for path..." & pPath & " - " & nData
                                    Dim rowbuffer As IRowBuffer
                                    rowbuffer = tsTable.CreateRowBuffer
                                    rowbuffer.Value(pFeatureIdfield.index) = featureID
                                    rowbuffer.Value(pTsTypeidfield.index) = tsType

                                    rowbuffer.Value(pDateTimefield.index) = currentJulian
                                    rowbuffer.Value(pDateTimeDbfield.index) = Math.Round(currentJulian.ToOADate, 10)
                                    rowbuffer.Value(pValuefield.index) = currentValue
                                    pCursor.InsertRow(rowbuffer)
                                    pCursor.Flush()


                                    counter = counter + 1

                                    ' Every 1000 inserts, counting across all paths, the edit
                                    ' session is saved and reopened, so committed work does not
                                    ' grow without limit.
                                    If counter = 1000 Then

                                        pCursor.Flush()

                                        pGPUtilities.CleanupEditSession(False)
                                        pGPUtilities.SetupEditSession(tsTable)

                                        counter = 0
                                    End If
                                    pStepProgressor.Step()

                                Next

                        End Select

                    End If

                End If
                ' The search cursor is released on each pass, because the next path's Search
                ' assigns a new one.
                If Not pFeatureCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If

            Next

            'close up
            pGPUtilities.CleanupEditSession(False)
            pStepProgressor.Hide()

            ' Closes the DSS file through the same work array that opened it.
            ZCLOSE(ifltab(1))

            Dim action As String
            ' For example, 250 values written for 3 features give "250 records imported to 3
            ' features from DSS File ...".
            action = nwrite & " records imported to " & featureCounter & " features from DSS File " & pDSSFileName & "!"
            DSSImportPreparationWk = action
            Exit Function


        Catch ex As Exception
            ' On failure the edit session is cleaned up with True, unlike the success path.
            pGPUtilities.CleanupEditSession(True)

            ' The full exception text, stack trace included, becomes the returned message.
            DSSImportPreparationWk = ex.ToString
        Finally

            Dim funit As Integer = 10
            ' The Finally block runs after every return, including early errors, so file unit 10,
            ' both cursors, the progress bar and the dialog are always let go and the view is
            ' redrawn.
            Dim nxt As Long = FORTRANCLOSEFILE(funit)
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            If Not pFrmDSSImport Is Nothing Then
                pFrmDSSImport.Dispose()
            End If

            If Not m_activeview Is Nothing Then
                m_activeview.Refresh()
            End If

        End Try
    End Function


End Class

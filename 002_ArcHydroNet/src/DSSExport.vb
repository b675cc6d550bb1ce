' Implements an ArcMap command that records the time series of the selected features in a DSS
' catalog table and then writes a DSS file and a gage file from that data. OnCreate stores the
' application hook and sets the command's properties. OnClick captures the document, focus map and
' active view, then calls DSSExportPreparationWp. That method declares the required layers and
' fields by tag and has the framework resolve them before calling DSSExportPreparationWk. The
' worker shows the export form, writes one catalog row per selected feature inside an edit
' session, saves the edits, and hands both tables to clsWriteHMSDSS; m_dssFilePath, set by the
' worker, is read back for the success message.
#Region "Imports"
Imports System.Xml
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing

#End Region

#Region "DSSExport"
''' <summary>
''' ComClass exposes the command to COM under the three GUIDs below, so ArcMap can create it by
''' class id; changing any of them makes it a different COM class from the one already registered.
''' </summary>
<ComClass(DSSExport.ClassId, DSSExport.InterfaceId, DSSExport.EventsId)> _
Public Class DSSExport
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "ce6ba0dd-6fa8-47e8-99c8-22719d8d3a12"
    Public Const InterfaceId As String = "dde5c588-a48e-4396-b1db-559e34aa75f4"
    Public Const EventsId As String = "3ec2d703-3d05-48f0-baa0-dec21e7d90fe"
#End Region

#Region "COMRegister"
    ''' <summary>
    ''' Runs during COM registration and adds the class to the ArcMap commands component category,
    ''' which lets it appear in ArcMap; Unreg removes that entry again.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Members"

    ''' <summary>
    ''' Set only from the hook in OnCreate; every other map object is taken from it when the command
    ''' is clicked.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' The focus map seen through IActiveView; DSSExportPreparationWk refreshes it in its Finally
    ''' block, whether the export worked or failed.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created once in OnCreate; DSSExportPreparationWk uses it to get the feature selection and to
    ''' put that selection back afterwards.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Built in OnCreate and passed to the framework in DSSExportPreparationWp together with the
    ''' help file path.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Receives the workspace path of the catalog table during the export.
    ''' </summary>
    Private m_theGDB As String
    ''' <summary>
    ''' Holds the DSS file name with its extension only when the name chosen on the form ends in
    ''' ".dss"; otherwise it stays Nothing.
    ''' </summary>
    Private m_dSSFileName As String
    ''' <summary>
    ''' Full path typed on the form; DSSExportPreparationWk must set it before returning 0, because
    ''' DSSExportPreparationWp shows it in the success message.
    ''' </summary>
    Private m_dssFilePath As String
    ''' <summary>
    ''' These two hold the names of the resolved time-series and catalog tables, as recorded by the
    ''' export.
    ''' </summary>
    Private m_timeSeriesTableName As String
    Private m_dssTypeTableName As String

#End Region

    ''' <summary>
    ''' Runs once, when ArcMap loads the command and before any click, so OnClick can rely on m_app
    ''' being set.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        '********************************************************
        'This tool should be used for any main tool initialization
        'For ESRI Framework based tools it should not be used
        '********************************************************
        m_app = hook
        ' Built here, once for each command instance, and kept in m_apConfigHydro for the
        ' selection helpers.
        m_apConfigHydro = New ApConfigHydro(m_app, False)

        Me.m_bitmap = Nothing
        Me.m_category = "ArcHydroNet"
        Me.m_caption = "Export to DSS"
        Me.m_message = "Export to DSS"
        ' With these values the command name becomes "ArcHydroNet_Export to DSS".
        Me.m_name = m_category & "_" & m_caption
        Me.m_toolTip = m_caption
        Me.m_helpFile = ApConfig.helpFileName
        Me.m_helpID = 166

        'init the help topic for this command 
        Me.m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "DSSExport", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic), "")
        ' If the configuration has no topic, the caption is used instead, so the topic is never
        ' empty before the prefix is added.
        Me.m_helpTopic = IIf(Me.m_helpTopic = "", Me.m_caption, Me.m_helpTopic)
        ' Spaces become underscores after trimming; for example, the caption "Export to DSS" gives
        ' "::/ARCHYDRO_rtf/Export_to_DSS".
        Me.m_helpTopic = "::/ARCHYDRO_rtf/" + Replace(Trim(Me.m_helpTopic), " ", "_")

    End Sub

    ''' <summary>
    ''' Captures the map state fresh on each click, so the export works on whichever map has focus
    ''' at that moment.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The map object also implements IActiveView, and this assignment reaches that
            ' interface through COM.
            m_activeview = m_map

            'initialization of classes
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            'Implement the body of the tools
            DSSExportPreparationWp(0)

        Catch ex As Exception
            ' A cancel arrives as an exception whose message is the cancel code written as text;
            ' the comparison ignores case, and a cancel closes without a message.
            If StrComp(ex.Message, CStr(ApFramework9.ApErrorCode.ApCancel), vbTextCompare) <> 0 Then
                MsgBox(ex.Message, vbInformation + vbOKOnly, m_caption)
            End If
        Finally
        End Try

    End Sub

#Region "DSS Export Methods"

    '===============================================================
    'Purpose: DSS Export data preparation workflow
    'Input: silent flag (0 shows the completion message)
    'Output: NA
    'Date: 7/21/2010
    '===============================================================
    Private Sub DSSExportPreparationWp(ByVal silent As Integer)
        ' Every failure here, including one rethrown by DSSExportPreparationWk, ends in the single
        ' message box at the bottom of this method.
        Try

            ' Without the framework's program manager none of the layer resolution below can run,
            ' so the method stops at once.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'declare an apLayers class
            Dim apLayers As New ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField

            Dim apDCollection As ApFramework9.dCollection
            Dim errMessage As String
            Dim ex As ApplicationException
            Dim apError As ApFramework9.ApError
            Dim i As Integer

            'get the theme in the toc
            apLayer = apLayers.Create("TSLAYER")

            ' Each feature of TSLAYER becomes one catalog row: its NAME field gives the B part and
            ' its HYDROID field gives FEATUREID.
            apLayers.Add(apLayer)

            apFields = apLayer.Fields

            ' apMustExist asks the framework to reject a layer that lacks this field, so the
            ' worker can later read the field's index without a check.
            apField = apFields.Create("NAME", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)

            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField)

            ' TSTABLE holds the time-series values that clsWriteHMSDSS reads after the catalog
            ' rows are saved.
            apLayer = apLayers.Create("TSTABLE")
            apLayers.Add(apLayer)
            apFields = apLayer.Fields
            apField = apFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField)
            apField = apFields.Create("TSTYPEID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField)
            apField = apFields.Create("TSDATETIME", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField)
            apField = apFields.Create("TSVALUE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField)

            ' TSTYPEINFO describes each time-series type; the form gets it so the user can pick a
            ' type, and the type's properties fill the C part and several catalog fields.
            apLayer = apLayers.Create("TSTYPEINFO")
            apLayers.Add(apLayer)
            apFields = apLayer.Fields
            apField = apFields.Create("VARIABLE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("TSTYPEID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField)
            apField = apFields.Create("UNITS", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("ISREGULAR", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("TSINTERVAL", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("DATATYPE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("ORIGIN", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)

            'DSS catalog table to get the table name to write the selected timeseries
            apLayer = apLayers.Create("DSSTSCATALOG", False, ApFramework9.ApLayerType.apTableLayer, ApFramework9.ApLayerCreation.apMustAppendToTable)
            apLayers.Add(apLayer)
            apFields = apLayer.Fields

            apField = apFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField)
            apField = apFields.Create("DSSTSID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField)
            ' PATHNAME receives the full "/A/B/C/D/E/F/" string, and the six part fields below
            ' hold its pieces one by one.
            apField = apFields.Create("PATHNAME", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("DSSFILE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("A_PART", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("B_PART", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("C_PART", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("D_PART", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("E_PART", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("F_PART", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            ' SUNITS, STYPE, SDTYPE and SBTIME are copied from the form's labels and start date
            ' and are the same for every row of one export.
            apField = apFields.Create("SUNITS", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("STYPE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("SDTYPE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)
            apField = apFields.Create("SBTIME", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            apFields.Add(apField)

            ' The framework reads these settings by keys taken from its resource strings, so each
            ' value must be stored under the matching resource key.
            apDCollection = New ApFramework9.dCollection
            apDCollection.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            apDCollection.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            apDCollection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            apDCollection.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            apDCollection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            apDCollection.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))

            'Get the input AL layers
            apDCollection = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, apDCollection)
            ' The returned collection holds the resolved layers at index 0 and, when they fail the
            ' check, an ApError at index 1.
            If Not apDCollection Is Nothing Then

                ' A result of Nothing means the layers failed validation, and the error object
                ' then says whether the user cancelled.
                apLayers = apDCollection.GetValue(0)

                If apLayers Is Nothing Then
                    'exception: apLayers could not pass the validity check
                    apError = apDCollection.GetValue(1)
                    If Not apError Is Nothing Then
                        errMessage = "Problem with input themes.  Operation cancelled!"
                        ' Only a real error is raised; when the user cancels, control jumps to
                        ' exitSub and no message is shown.
                        If apError.Number <> ApFramework9.ApErrorCode.ApCancel Then
                            errMessage = apError.toString + " " + errMessage
                            ex = New ApplicationException(errMessage)
                            Throw ex
                        Else
                            'user has canceled the operation
                            GoTo exitSub

                        End If
                    End If
                Else
                    ' An empty layer set is treated as a failure even though validation passed.
                    If apLayers.Count = 0 Then
                        errMessage = "Problem with input layers,Operation cancelled!"
                        ex = New ApplicationException(errMessage)
                        Throw ex
                    End If
                    If i <> ApFramework9.ApErrorCode.ApCancel Then
                        ' When silent is not 0, only the layers are resolved and no export
                        ' happens.
                        If silent = 0 Then
                            i = DSSExportPreparationWk(apLayers, m_caption)
                            ' The worker returns 0 only when neither the cancel code nor 20003 was
                            ' set, which is the only case that reports success.
                            If i = 0 Then
                                MsgBox("Export to DSS successfully completed." & vbCrLf & vbCrLf _
                                        & "The DSS file was exported to " & m_dssFilePath & ".", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, m_caption)
                            End If
                        End If
                    End If

                End If
            End If
' Reached only when the user cancels in the framework's layer dialog.
exitSub:
        Catch ex As Exception
            ' The title names this method, so a message from a deeper failure can still be placed.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DSSExportPreparationWp")
        End Try

    End Sub

    '===============================================================
    'Purpose: DSS Export data preparation workflow
    'Input: input layers and title
    'Output: 0 on success, 20000 when cancelled
    'Date: 7/21/2010
    '===============================================================
    Public Function DSSExportPreparationWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        ' Both are declared outside the Try so that the Catch and Finally blocks can hide the
        ' progressor and roll back an edit session that was started here.
        Dim pStepProg As ESRI.ArcGIS.esriSystem.IStepProgressor = Nothing
        Dim startedEditing As Boolean = False
        Try
            Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Dim pfeat As ESRI.ArcGIS.Geodatabase.IFeature
            Dim tsTbl As ITable
            Dim pDS1 As IDataset
            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim interval As System.IO.FileInfo
            Dim exportHmsDSS As clsWriteHMSDSS
            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
            Dim errMessage, timeInterval As String
            Dim ex As ApplicationException
            Dim subbasinIDIDX As Integer

            Dim tsFeatureIDIDX As Integer
            Dim aPartIDX As String
            Dim bPartIDX As String
            Dim cPartIDX As String
            Dim dPartIDX As String
            Dim ePartIDX As String
            Dim fPartIDX As String
            Dim sTypeIDX As String
            Dim sdTypeIDX As String
            Dim sbTimeIDX As String
            Dim sUnitsIDX As String
            Dim dssFileIDX As String
            Dim pathnameIDX As String
            Dim dssTsIDIDX As Integer

            Dim dssFile As String = Nothing
            Dim b_part As String = Nothing
            Dim c_part As String = Nothing
            Dim d_part As String = Nothing
            Dim f_part As String = Nothing
            Dim sUnits As String = Nothing
            Dim sType As String = Nothing
            Dim sdType As String = Nothing
            Dim sbTime As String = Nothing

            Dim dssFileName As String = Nothing
            Dim pathName As String = Nothing
            Dim tsTypeID As Integer
            Dim dSsHmsSystemStartTime As String
            Dim dSsHmsSystemEndTime As String

            Dim dssfilepath As String
            Dim apLayer As ApFramework9.ApLayer
            Dim featLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pfeatureClass As IFeatureClass
            Dim istatusbar As IStatusBar
            Dim nameTSField As String
            Dim apLayerTS As ApFramework9.ApLayer
            Dim apLayerTypeInfo As ApFramework9.ApLayer
            Dim apLayersDssTs As ApFramework9.ApLayer
            Dim pTable As ITable
            Dim ptWksp As IWorkspace

            Dim nSelectedFeatures As Long
            Dim pSelectionSet As ISelectionSet = Nothing
            Dim bPreSelected As Boolean
            Dim start As Date
            Dim [end] As Date
            Dim temp As String = Nothing
            Dim colonPos As Integer

            apLayerTS = apLayers.GetApLayerByTagName("TSTABLE")
            apLayerTypeInfo = apLayers.GetApLayerByTagName("TSTYPEINFO")
            ' Any form left open from an earlier run is closed before a new one replaces it in the
            ' shared slot.
            If Not ApConfigHydro.FRM_DSSEXPORT Is Nothing Then
                ApConfigHydro.FRM_DSSEXPORT.Close()
            End If

            ' The default DSS path is the folder path of the map document followed by the map
            ' name; for example, a map named "Basin" gives "...Basin.dss".
            dssfilepath = ApConfig.apProgMgr.pUtils.GetMxdPath(m_app) & _
            ApConfig.apProgMgr.pMap.Name & ".dss"
            Dim frm As New frmDSSExport(apLayerTS, apLayerTypeInfo, dssfilepath)
            ApConfigHydro.FRM_DSSEXPORT = frm

            ' The dialog is modal, so nothing below runs until the user closes it.
            ApConfigHydro.FRM_DSSEXPORT.ShowDialog()
            ' If the shared reference was cleared while the dialog was open, the run is treated as
            ' cancelled before any edit begins.
            If ApConfigHydro.FRM_DSSEXPORT Is Nothing Then Return ApFramework9.ApErrorCode.ApCancel

            ApConfigHydro.FRM_DSSEXPORT = frm
            ' m_bOK is false when the dialog closed without confirming; the slot is cleared and
            ' the cancel code is returned, with nothing written yet.
            If ApConfigHydro.FRM_DSSEXPORT.m_bOK = False Then
                ApConfigHydro.FRM_DSSEXPORT = Nothing
                Return ApFramework9.ApErrorCode.ApCancel
            End If
            apLayer = apLayers.GetApLayerByTagName("TSLAYER")
            featLayer = apLayer.pLayer
            pfeatureClass = featLayer.FeatureClass

            ' Maps each field tag to its position in this feature class; the index reads below
            ' depend on this call.
            apLayer.Fields.UpdateFieldsIndex(pfeatureClass)

            nameTSField = apLayer.Fields.GetApFieldByTagName("NAME").index
            subbasinIDIDX = apLayer.Fields.GetApFieldByTagName("HYDROID").index

            apLayerTS = apLayers.GetApLayerByTagName("TSTABLE")
            m_timeSeriesTableName = apLayerTS.Name
            tsTbl = apLayerTS.pTable

            apLayersDssTs = apLayers.GetApLayerByTagName("DSSTSCATALOG")
            m_dssTypeTableName = apLayersDssTs.Name
            pTable = apLayersDssTs.pTable

            ' The catalog table gets the same tag-to-position mapping, through the overload made
            ' for tables, before its indices are read.
            apLayersDssTs.Fields.UpdateFieldsIndex2(pTable)

            bPartIDX = apLayersDssTs.Fields.GetApFieldByTagName("B_PART").index
            tsFeatureIDIDX = apLayersDssTs.Fields.GetApFieldByTagName("FEATUREID").index
            aPartIDX = apLayersDssTs.Fields.GetApFieldByTagName("A_PART").index
            cPartIDX = apLayersDssTs.Fields.GetApFieldByTagName("C_PART").index
            dPartIDX = apLayersDssTs.Fields.GetApFieldByTagName("D_PART").index
            ePartIDX = apLayersDssTs.Fields.GetApFieldByTagName("E_PART").index
            fPartIDX = apLayersDssTs.Fields.GetApFieldByTagName("F_PART").index
            sTypeIDX = apLayersDssTs.Fields.GetApFieldByTagName("STYPE").index
            sdTypeIDX = apLayersDssTs.Fields.GetApFieldByTagName("SDTYPE").index
            sbTimeIDX = apLayersDssTs.Fields.GetApFieldByTagName("SBTIME").index
            sUnitsIDX = apLayersDssTs.Fields.GetApFieldByTagName("SUNITS").index
            dssFileIDX = apLayersDssTs.Fields.GetApFieldByTagName("DSSFILE").index
            pathnameIDX = apLayersDssTs.Fields.GetApFieldByTagName("PATHNAME").index
            dssTsIDIDX = apLayersDssTs.Fields.GetApFieldByTagName("DSSTSID").index

            dssFile = frm.txtDSSFile.Text
            If dssFile <> "" Then
                ' The A part is the parsed name without ".dss"; for example, "Basin.dss" gives the
                ' A part "Basin" and the DSSFILE value "Basin.dss". EndsWith is case-sensitive
                ' here, so a name ending in ".DSS" keeps its extension and leaves dssFileName as
                ' Nothing.
                dssFile = ParseFileName(dssFile)
                If dssFile.EndsWith(".dss") = True Then

                    dssFile = dssFile.Substring(0, dssFile.Length - 4)
                    interval = New System.IO.FileInfo(frm.txtDSSFile.Text)
                    dssFileName = interval.Name
                End If
            End If

            temp = frm.cboTSType.Text
            ' InStr counts from 1, so for "12: Flow" it returns 3, and Remove(0, 4) then keeps
            ' "Flow" by dropping the prefix, the colon and the one character after it; without a
            ' colon InStr returns 0 and only the first character is removed.
            colonPos = InStr(temp, ":")

            c_part = frm.cboTSType.Text.Remove(0, colonPos + 1)

            ' The E part comes from the interval label and the F part from the data-source label;
            ' both stay the same for every row.
            timeInterval = frm.lblTimeInterval.Text

            f_part = frm.lblDataSource.Text

            sType = frm.lblDataType.Text

            sdType = frm.lblsDType.Text

            sUnits = frm.lblUnits.Text
            m_dssFilePath = frm.txtDSSFile.Text

            ' WriteDSS and GenerateGageFile write to the full path chosen in the form.
            m_dSSFileName = dssFileName
            ' The time-series type id chosen on the form, stored in DSSTSID on every row.
            tsTypeID = frm.m_tsTypeID

            ' CType throws if the combo text is not a valid date; that exception leaves through
            ' the Catch before any editing starts.
            start = CType(frm.cboStartDate.Text, Date)

            ' The HMS start and end strings use the full month name and do not pad the minute, so
            ' hour 9 and minute 5 end in ", 9:5".
            dSsHmsSystemStartTime = start.Day & " " & MonthName(start.Month) & " " & start.Year & ", " & start.Hour & ":" & start.Minute

            [end] = CType(frm.cboEndDate.Text, Date)
            dSsHmsSystemEndTime = [end].Day & " " & MonthName([end].Month) & " " & [end].Year & ", " & [end].Hour & ":" & [end].Minute

            If Not IsDBNull(start) Then
                start = CType(frm.cboStartDate.Text, Date)
                ' The D part is the start date as a two-digit day, the abbreviated month and a
                ' four-digit year, in upper case; sbTime is the 24-hour time, so 9:05 becomes
                ' "0905".
                d_part = start.ToString("ddMMMyyyy").ToUpper
                sbTime = start.ToString("HHmm")

            Else
                MsgBox("Please specify a valid start date and time")
            End If

            istatusbar = (m_app.StatusBar)
            pStepProg = istatusbar.ProgressBar
            ' The cancel tracker is checked once per feature in the loop below, which lets Esc
            ' stop the export between rows.
            pTrackCancel = New CancelTracker

            ' Fills the cursor, the feature count, the saved selection set and the pre-selection
            ' flag; a nonzero result stops the export before the edit session begins.
            Dim ret As Long = m_apConfigHydro.GetSelectionFeatureLayer(featLayer, pFeatCur, nSelectedFeatures, pSelectionSet, bPreSelected)
            If ret <> 0 Then
                errMessage = "Could not get the selection set for " & apLayer.Name & ",Operation cancelled!"
                ex = New ApplicationException(errMessage)
                Throw ex
            End If

            pStepProg.Show()

            'Initialize the stepprogressor based on the selection count
            If nSelectedFeatures > 1 Then
                ' The progressor is set up and stepped only when more than one feature is
                ' processed.
                pStepProg.MaxRange = nSelectedFeatures
                pStepProg.MinRange = 0
                pStepProg.Message = "Select HMS process for subbasin."
                pStepProg.StepValue = 1
                pStepProg.Position = 0
            End If

            'Set cursor to hour glass
            m_mousecursor.SetCursor(2)

            m_app.StatusBar.Message(0) = "Data input for DSSTSCatalog table."

            ' The catalog table seen as a dataset gives access to the workspace in which the edit
            ' session must run.
            pDS1 = pTable
            ptWksp = pDS1.Workspace

            m_theGDB = ptWksp.PathName

            'start editing
            m_utilsGen.Try2RegisterAsVersioned(pDS1, True)

            ' The flag is set only after StartEditing succeeds, so a failure before this point
            ' never stops an edit session that someone else opened.
            ApConfig.Editor.StartEditing(ptWksp)
            startedEditing = True


            ' All catalog rows go into one edit operation, so a failure part way through can be
            ' rolled back as a whole.
            ApConfig.Editor.StartOperation()
            Dim count As Long = 0
            'init the counter to update the stepprogressor
            m_mousecursor.SetCursor(2)
            pfeat = pFeatCur.NextFeature

            ' Each pass handles one selected feature and writes exactly one catalog row for it.
            While Not pfeat Is Nothing

                'For each input HydroID
                count += 1

                'Make sure that the user did not cancel

                If pTrackCancel.Continue = False Then
                    errMessage = "Operation cancelled by the user!"
                    ex = New ApplicationException(errMessage)
                    Throw ex
                End If

                ' The new row is stored at the bottom of the loop, after each of its fields has
                ' been filled.
                pRow = pTable.CreateRow()

                ' A null HydroID leaves FEATUREID unset instead of failing the row.
                If Not IsDBNull(pfeat.Value(subbasinIDIDX)) Then
                    pRow.Value(tsFeatureIDIDX) = pfeat.Value(subbasinIDIDX)
                End If
                ' b_part is reset for each feature, so a null NAME gives an empty B part and never
                ' repeats the previous feature's name.
                If Not IsDBNull(pfeat.Value(nameTSField)) Then
                    pRow.Value(bPartIDX) = pfeat.Value(nameTSField)
                    b_part = pfeat.Value(nameTSField)
                Else
                    b_part = Nothing
                End If


                ' These values come from the form and are the same for every feature; only
                ' FEATUREID, B_PART and PATHNAME change from row to row.
                If Not IsDBNull(dssFile) Then
                    pRow.Value(aPartIDX) = dssFile
                End If
                If Not IsDBNull(c_part) Then
                    pRow.Value(cPartIDX) = c_part
                End If
                If Not IsDBNull(d_part) Then
                    pRow.Value(dPartIDX) = d_part
                End If
                If Not IsDBNull(timeInterval) Then
                    pRow.Value(ePartIDX) = timeInterval
                End If
                If Not IsDBNull(f_part) Then
                    pRow.Value(fPartIDX) = f_part
                End If
                If Not IsDBNull(sType) Then
                    pRow.Value(sTypeIDX) = sType
                End If
                If Not IsDBNull(sdType) Then
                    pRow.Value(sdTypeIDX) = sdType
                End If
                If Not IsDBNull(sbTime) Then
                    pRow.Value(sbTimeIDX) = sbTime
                End If

                If Not IsDBNull(sUnits) Then
                    pRow.Value(sUnitsIDX) = sUnits
                End If
                If Not IsDBNull(dssFileName) Then
                    pRow.Value(dssFileIDX) = dssFileName
                End If
                If Not IsDBNull(tsTypeID) Then
                    pRow.Value(dssTsIDIDX) = tsTypeID
                End If

                ' For example, A "Basin", B "Sub1", C "Flow" and F "Obs" give
                ' "/BASIN/SUB1/FLOW/<D>/<E>/OBS/" once upper-cased; a Nothing part leaves two
                ' slashes next to each other.
                pathName = "/" & dssFile & "/" & b_part & "/" & c_part & "/" & d_part & "/" & timeInterval & "/" & f_part & "/"
                pathName = pathName.ToUpper

                If Not IsDBNull(pathName) Then
                    pRow.Value(pathnameIDX) = pathName
                End If

                pRow.Store()

                ' The cursor moves on before the progress update, so the loop ends when
                ' NextFeature returns Nothing.
                pfeat = pFeatCur.NextFeature
                If nSelectedFeatures > 1 Then
                    pStepProg.Step()
                    pStepProg.Message = "Creating DSS table " & count & ".. Hit Esc to Cancel"
                End If

            End While

            'get rid of features quickly by releasing the calling .net object's reference
            If Not pFeatCur Is Nothing Then
                ' The cursor is released at once, before the edit session ends, instead of waiting
                ' for the .NET garbage collector to free the COM object.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            ApConfig.Editor.StopOperation("")
            ' The edits are saved before WriteDSS is called, so the catalog rows it reads are
            ' already stored in the table.
            ApConfig.Editor.StopEditing(True)

            ' The pre-selection flag decides whether the saved selection set is handed back to the
            ' layer after the loop.
            If bPreSelected = False Then
                m_apConfigHydro.ReAssignSelectionSet(m_map, featLayer, pSelectionSet)
            End If

            exportHmsDSS = New clsWriteHMSDSS

            pStepProg.Hide()
            pStepProg.Message = "Creating DSS file..."

            ' The gage file is written only when WriteDSS reports success. The time-series table
            ' supplies the values and the catalog table supplies the pathnames. When nothing was
            ' written (WriteDSS has said why), the result is not 0, so no success is reported.
            If exportHmsDSS.WriteDSS(m_dssFilePath, tsTbl, pTable) Then
                ' The gage file gets the HMS start and end strings built from the form's dates.
                exportHmsDSS.GenerateGageFile(apLayers, m_dssFilePath, dSsHmsSystemStartTime, dSsHmsSystemEndTime)
            Else
                DSSExportPreparationWk = 20003
            End If


        Catch ex As Exception
            'problem starting edit
            If Not ApConfig.Editor Is Nothing Then
                ' The edit session is stopped without saving only when this method started it and
                ' it is still active.
                If startedEditing AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(False)
                End If

            End If
            ' The exception is rethrown right after this value is set, so the caller never
            ' receives 20003 here; DSSExportPreparationWp shows the message instead.
            DSSExportPreparationWk = 20003
            Throw ex
        Finally
            ' Runs on every path, including the early cancel returns, so the progressor never
            ' stays visible and the map is always redrawn.
            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If

            If Not m_activeview Is Nothing Then
                m_activeview.Refresh()
            End If
        End Try

    End Function

#End Region

End Class

#End Region

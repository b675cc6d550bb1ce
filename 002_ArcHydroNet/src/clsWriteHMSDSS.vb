' Exports time-series values held in ArcGIS geodatabase tables into a DSS file through external
' DSS routines, and can also write a text gage file that lists catalogued DSS paths. AccessDLL
' opens the two tables by name and hands them to WriteDSS. WriteDSS sets Filename, then calls
' OpenDSSFile, which opens a message file and the DSS file. It then builds one DSS path per row of
' the DSS type table, counts and reads the matching values for each FeatureID, and stores each
' series with ZSRTS before closing both files. Filename, MessageFile, lMsgUNIT and IFLTAB carry
' the open-file state between these steps, so the calls must stay in that order. The date range
' and time-series type come from the export form's fields rather than from arguments.
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Convert

Class clsWriteHMSDSS

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As ApConfigHydro
    Private m_clsDSSexport As DSSExport
    Private m_mousecursor As IMouseCursor
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Dim m_theGDB As String

    ''' <summary>
    ''' Full DSS file path for the export in progress; OpenDSSFile reads it, so WriteDSS must set it
    ''' first, and every exit path in the shown code resets it to an empty string.
    ''' </summary>
    Private Filename As String
    Private JustFilename As String
    ''' <summary>
    ''' Name of the message file opened on unit lMsgUNIT; it is kept after a failed close so the
    ''' error box can still show it.
    ''' </summary>
    Private MessageFile As String
    ''' <summary>
    ''' File table that the DSS routines receive through its first element; ZOPEN, ZSRTS and ZCLOSE
    ''' all get IFLTAB(1), so it has to persist unchanged from open to close.
    ''' </summary>
    Private IFLTAB(600) As Integer
    ''' <summary>
    ''' Unit number for the message file, set to 10 in OpenDSSFile and used again to close that
    ''' file.
    ''' </summary>
    Private lMsgUNIT As Integer

    ''' <summary>
    ''' Returns True only when every row of dssTable has been stored and both files have closed
    ''' without error. An empty sTheHECDSS returns False without showing a message. A missing
    ''' required field shows a message box and returns False.
    ''' </summary>
    Public Function WriteDSS(ByRef sTheHECDSS As String, ByVal tsTable As ITable, ByVal dssTable As ITable) As Boolean

        '
        'selecting DSS table,assign values to string array
        'transfer information from string array to DSS file
        '
        WriteDSS = False
        Dim arrayRowCount As Integer
        Dim startDate As DateTime
        Dim endDate As DateTime

        Dim ptype As String
        Dim sAPart As String
        Dim sBPart As String
        Dim sCPart As String
        Dim sDPart As String
        Dim sEPart As String
        Dim sFPart As String
        Dim sStartDate As String
        Dim sStartTime As String
        Dim sEndDate As String
        Dim sEndTime As String
        Dim sUnits As String

        Dim ts(,) As Single
        Dim ts1() As Single
        Dim NTOT As Integer
        Dim NTIMES As Integer
        Dim i As Integer
        Dim j As Integer
        Dim timeIndex As Integer
        Dim ICount() As Integer
        Dim HECN() As Integer
        Dim HEAD_date() As String
        Dim HEAD_time() As String
        Dim PartCRecord As ESRI.ArcGIS.Geodatabase.ICursor
        Dim inputDSSTableRow As IRow
        Dim pathBuffer As String
        Dim fileString As String
        Dim iExpDSSRecords As Integer
        Dim pStartTimeField As String
        Dim sStartTimeField As String
        Dim sUnitsField As String
        Dim sTypeField As String
        Dim BPartField As String
        Dim CPartField As String
        Dim DPartField As String
        Dim EPartField As String
        Dim FPartField As String
        Dim featureIDField As Integer
        Dim tsTypeIDField As Integer
        Dim timeColIndex As Integer
        Dim valueColIndex As Integer
        Dim tsValueColIndex As Integer
        Dim TSPathBuf(,) As String
        Dim TimeSeriesTypeId As Integer
        Dim dateTimeOrdinal As Integer
        Dim dateTimeBuffer As String
        Dim whereString As String
        Dim workOn As String
        Dim tsQueryFilter As IQueryFilter
        Dim tsTableSort As ITableSort
        Dim tsValueBuffer As IRow
        Dim tsValueTableCursor As ICursor
        Dim tsValueFeatureClass As IDataset
        Dim tsValueQueryFilter As IQueryFilter
        Dim tsWorkspace As IWorkspace
        Dim ISTAT As Integer
        Dim gdbString As String = ""

        ' Any runtime error from here on jumps to ErrorHandler, which closes the DSS and message
        ' files before reporting.
        On Error GoTo ErrorHandler
        If sTheHECDSS <> "" Then
            Filename = sTheHECDSS
            JustFilename = ParseFileName(Filename)
        Else
            Exit Function
        End If

        ' OpenDSSFile relies on Filename, which was just set, and it also sets lMsgUNIT and
        ' MessageFile for the later close calls.
        If OpenDSSFile(fileString) = False Then
            MsgBox("Error: " & fileString, vbOKOnly, "File Not Opened")

            Filename = ""
            Exit Function

        End If

        '
        'Query to retreive DSSPathBuff information
        '
        PartCRecord = dssTable.Search(Nothing, False)
        ' The cursor is advanced once per loop pass below, so row i of TSPathBuf matches the i-th
        ' row that the cursor returns.
        inputDSSTableRow = PartCRecord.NextRow
        ' RowCount with no filter sets the loop bound, so the loop assumes the cursor yields at
        ' least that many rows.
        iExpDSSRecords = dssTable.RowCount(Nothing)
        '
        'Define TSPathBuf structure with feature rows plus one for column 0
        '
        ReDim TSPathBuf(iExpDSSRecords, 11)
        arrayRowCount = 0
        '
        'Read in data from DSSTsType table to variables
        '
        workOn = sTheHECDSS

        ' The FeatureID column index is held in a variable named sStartTimeField. Its value later
        ' fills TSPathBuf column 9, which becomes the FeatureID used in every value query.
        sStartTimeField = dssTable.FindField("FeatureID")
        If sStartTimeField = -1 Then
            MsgBox("FeatureID field not found in DSSTSType table", vbOKOnly)
            Exit Function
        End If

        pStartTimeField = dssTable.FindField("sBTime")
        If pStartTimeField = -1 Then
            MsgBox("sBTime field not found in DSSTpTable table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        sUnitsField = dssTable.FindField("sUnits")
        If sUnitsField = -1 Then
            MsgBox("sUnits field not found in DSSTpTable table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        sTypeField = dssTable.FindField("sType")
        If sTypeField = -1 Then
            MsgBox("sType field not found in DSSTpTable table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        BPartField = dssTable.FindField("B_Part")
        If BPartField = -1 Then
            MsgBox("B_Part Field not found in DSSTpTable table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        CPartField = dssTable.FindField("C_Part")
        If CPartField = -1 Then
            MsgBox("C_Part Field not found in DSSTpTable table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        DPartField = dssTable.FindField("D_Part")
        If DPartField = -1 Then
            MsgBox("D_Part field not found in DSSTpTable table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        EPartField = dssTable.FindField("E_Part")
        If EPartField = -1 Then
            MsgBox("E_Part field not found in DSSTpTable table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        FPartField = dssTable.FindField("F_Part")
        If FPartField = -1 Then
            MsgBox("F_Part field not found in DSSTpTable table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If
        '
        'Check fields for TSValues table
        '
        featureIDField = tsTable.FindField("FeatureID")
        If featureIDField = -1 Then
            MsgBox("FeatureID field not found in TSValue table", vbOKOnly)
            Exit Function
        End If

        tsTypeIDField = tsTable.FindField("TSTypeID")
        If tsTypeIDField = -1 Then
            MsgBox("TSTypeID field not found in TSValue table", vbOKOnly)
            Exit Function
        End If

        timeColIndex = tsTable.FindField("TSDateTime")
        If timeColIndex = -1 Then
            MsgBox("TSDateTime field not found in TSValue table", vbOKOnly)
            Exit Function
        End If

        valueColIndex = tsTable.FindField("TSValue")
        If valueColIndex = -1 Then
            MsgBox("TSValue field not found in TSValue table", vbOKOnly)
            Exit Function
        End If

        ' Rows and column 0 stay unused. Columns hold: 1 file name, 2 full path, 3 B part, 4 D
        ' part (later the start date), 5 sBTime start time, 6 units, 7 type, 8 E part (interval),
        ' 9 FeatureID, 10 C part, 11 F part.
        For i = 1 To iExpDSSRecords
            TSPathBuf(i, 1) = Trim(sTheHECDSS)
            sAPart = ParseFileName(sTheHECDSS)
            ' Drops the last four characters of the parsed file name, so a result such as
            ' "basin.dss" leaves "basin" as the A part.
            sAPart = Left(sAPart, Len(sAPart) - 4)
            TSPathBuf(i, 3) = Trim(inputDSSTableRow.Value(BPartField))
            sBPart = TSPathBuf(i, 3)
            TSPathBuf(i, 4) = Trim(inputDSSTableRow.Value(DPartField))
            sDPart = TSPathBuf(i, 4)
            TSPathBuf(i, 5) = Trim(inputDSSTableRow.Value(pStartTimeField))
            TSPathBuf(i, 6) = Trim(inputDSSTableRow.Value(sUnitsField))
            TSPathBuf(i, 7) = Trim(inputDSSTableRow.Value(sTypeField))
            ptype = TSPathBuf(i, 7)
            TSPathBuf(i, 8) = Trim(inputDSSTableRow.Value(EPartField))
            sEPart = TSPathBuf(i, 8)
            TSPathBuf(i, 9) = Trim(inputDSSTableRow.Value(sStartTimeField))
            TSPathBuf(i, 10) = Trim(inputDSSTableRow.Value(CPartField))
            sCPart = TSPathBuf(i, 10)
            TSPathBuf(i, 11) = Trim(inputDSSTableRow.Value(FPartField))
            sFPart = TSPathBuf(i, 11)

            ' With A=basin, B=Gage1, C=PRECIP-INC, D=01JAN2000, E=1HOUR and F=OBS, this yields
            ' "/basin/Gage1/PRECIP-INC/01JAN2000/1HOUR/OBS/".
            pathBuffer = "/" & sAPart & "/" & sBPart & "/" & sCPart & "/" & sDPart & "/" & sEPart & "/" & sFPart & "/"
            TSPathBuf(i, 2) = Trim(pathBuffer)

            inputDSSTableRow = PartCRecord.NextRow
        Next i
        If Not (PartCRecord Is Nothing) Then
            Marshal.ReleaseComObject(PartCRecord)
            PartCRecord = Nothing
        End If

        'Prepare for gathering values from used fields
        sBeginDate = sDPart

        On Error GoTo ErrorHandler

        ' The date window and the time-series type ID are read from fields of the export form, so
        ' that form must already hold the user's choices.
        startDate = ApConfigHydro.FRM_DSSEXPORT.m_startDate
        endDate = ApConfigHydro.FRM_DSSEXPORT.m_endDate
        TimeSeriesTypeId = ApConfigHydro.FRM_DSSEXPORT.m_selectedTSTypeId

        tsQueryFilter = New QueryFilter

        tsValueFeatureClass = CType(tsTable, IDataset)
        tsWorkspace = tsValueFeatureClass.Workspace

        ' A workspace path ending in ".gdb" is a file geodatabase, which takes date 'value'
        ' literals. Other workspaces get Access-style #value# literals. Both build the date text
        ' from the DateTime's default string form.
        If tsWorkspace.PathName.EndsWith(".gdb") Then
            tsQueryFilter.WhereClause = "FeatureID Is Not Null And TSDateTime >=" & "date '" & startDate & "' And " & "TSDateTime <=date '" & endDate & "' And " & "TSTypeID =" & TimeSeriesTypeId

        Else
            tsQueryFilter.WhereClause = "FeatureID Is Not Null And TSDateTime >=#" & startDate & "# And " & "TSDateTime <=#" & endDate & "# And " & "TSTypeID =" & TimeSeriesTypeId

        End If

        tsTableSort = New TableSort

        ' Sets up an ascending FeatureID sort over the filtered table. Sort(Nothing) runs it
        ' without a progress tracker.
        With tsTableSort
            .Fields = "FeatureID"
            .QueryFilter = tsQueryFilter
            .Ascending("FeatureID") = True
            .Table = tsTable
        End With

        tsTableSort.Sort(Nothing)

        ' Determine length in data value arrays
        NTOT = tsTable.RowCount(tsQueryFilter)

        ' ICount(i) holds the number of values in the window for row i's FeatureID. timeIndex ends
        ' as the largest of these counts and sizes the second dimension of ts.
        ReDim ICount(iExpDSSRecords)
        timeIndex = -1
        For i = 1 To iExpDSSRecords

            If tsWorkspace.PathName.EndsWith(".gdb") Then
                ' The filter is rebuilt for each row and differs from the earlier one only by
                ' adding FeatureID equal to column 9. For example, counts of 24, 30 and 12 leave
                ' timeIndex at 30.
                whereString = "FeatureID =" & CLng(TSPathBuf(i, 9)) & " And " & "TSDateTime >=date '" & startDate & "' And " & "TSDateTime <=date '" & endDate & "' And " & "TSTypeID =" & TimeSeriesTypeId

            Else
                whereString = "FeatureID =" & CLng(TSPathBuf(i, 9)) & " And " & "TSDateTime >=#" & startDate & "# And " & "TSDateTime <=#" & endDate & "# And " & "TSTypeID =" & TimeSeriesTypeId

            End If
            tsQueryFilter.WhereClause = whereString
            ICount(i) = tsTable.RowCount(tsQueryFilter)
            If ICount(i) > timeIndex Then
                timeIndex = ICount(i)
            End If

        Next i

        featureIDField = tsTable.FindField("FeatureID")
        If featureIDField = -1 Then
            MsgBox("FeatureID field not found in TSValues table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        tsValueColIndex = tsTable.FindField("TSValue")
        If tsValueColIndex = -1 Then
            MsgBox("TSValue field not found in TSValues table", vbOKOnly)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Function
        End If

        gdbString = "NO Time Series records found in GDB"

        ' ts is sized (rows, largest count), and index 0 of each dimension is left unused, so a
        ' feature with fewer values leaves its trailing cells at zero.
        ReDim ts(iExpDSSRecords, timeIndex)
        gdbString = ""
        tsValueQueryFilter = New QueryFilter
        For i = 1 To iExpDSSRecords
            ' This reading filter keys on FeatureID alone and takes the first ICount(i) rows in
            ' cursor order.
            tsValueQueryFilter.WhereClause = "FeatureID = " & CLng(TSPathBuf(i, 9))

            tsValueTableCursor = tsTable.Search(tsValueQueryFilter, False)
            tsValueBuffer = tsValueTableCursor.NextRow

            For j = 1 To ICount(i)
                ts(i, j) = tsValueBuffer.Value(tsValueColIndex)
                tsValueBuffer = tsValueTableCursor.NextRow
            Next j
            ' Each per-feature cursor is released before the next Search, so only one value cursor
            ' is open at a time.
            If Not (tsValueTableCursor Is Nothing) Then
                Marshal.ReleaseComObject(tsValueTableCursor)
                tsValueTableCursor = Nothing
            End If

        Next i


        ReDim HEAD_date(iExpDSSRecords)
        ReDim HEAD_time(iExpDSSRecords)
        ReDim HECN(iExpDSSRecords)
        ' For each series, the end date and time come from passing the start date and time
        ' (columns 4 and 5), the value count minus one and the E-part interval to AddDSSTime. For
        ' example, 24 hourly values put the last value 23 intervals after the first.
        For i = 1 To iExpDSSRecords
            sStartDate = TSPathBuf(i, 4)
            sStartTime = TSPathBuf(i, 5)
            sEndDate = TSPathBuf(i, 4)
            sEndTime = TSPathBuf(i, 5)
            dateTimeOrdinal = ICount(i) - 1

            dateTimeBuffer = TSPathBuf(i, 8)
            AddDSSTime(sEndDate, sEndTime, dateTimeOrdinal, dateTimeBuffer)
            HEAD_date(i) = sEndDate
            HEAD_time(i) = sEndTime
            HECN(i) = dateTimeOrdinal
        Next i

        '
        'CALL the main TSSTORE module
        '
        For i = 1 To iExpDSSRecords


            pathBuffer = TSPathBuf(i, 2)
            sStartDate = TSPathBuf(i, 4)
            sStartTime = TSPathBuf(i, 5)
            sUnits = TSPathBuf(i, 6)
            ptype = TSPathBuf(i, 7)

            NTIMES = ICount(i)
            ' Copies row i into a 1-based vector, so ts1(1) is the first value handed to ZSRTS.
            ' Each string argument is passed together with its length.
            ReDim ts1(NTIMES)
            For j = 1 To NTIMES
                ts1(j) = ts(i, j)
            Next j
            ZSRTS(IFLTAB(1), pathBuffer, Len(pathBuffer), sStartDate, Len(sStartDate), sStartTime, Len(sStartTime), NTIMES, ts1(1), sUnits, Len(sUnits), ptype, Len(ptype), arrayRowCount, ISTAT)
            ' A nonzero status stops the export at that series, and the DSS and message files are
            ' not closed on this path.
            If ISTAT <> 0 Then

                MsgBox("Could not store Time Series in DSS: " & MessageFile, vbOKOnly, "FORTRANCLOSEFILE")
                Filename = ""
                Exit Function
            End If

        Next i

        '
        'Close DSS file
        '
        ZCLOSE(IFLTAB(1))
        ' The DSS file is closed first, then the message unit that ZSET attached to it.
        ISTAT = FORTRANCLOSEFILE(lMsgUNIT)
        If ISTAT <> 0 Then
            MsgBox("Could not close message file: " & MessageFile, vbOKOnly, "FORTRANCLOSEFILE")
            Filename = ""
            Exit Function
        End If
        Filename = ""
        MessageFile = ""
        WriteDSS = True
        Exit Function

' Closes both files on any runtime error, then reports Err with gdbString appended. If the message
' file fails to close, the function exits before the error report.
ErrorHandler:
        '
        'Close DSS file
        '
        ZCLOSE(IFLTAB(1))
        ISTAT = FORTRANCLOSEFILE(lMsgUNIT)
        If ISTAT <> 0 Then
            MsgBox("Could not close message file: " & MessageFile, vbOKOnly, "FORTRANCLOSEFILE")
            Filename = ""
            Exit Function
        End If
        Filename = ""
        MessageFile = ""

        MsgBox("Error # " & Err.Number & ": " & Err.Description & vbCrLf & gdbString, vbOKOnly)
        WriteDSS = False
        Exit Function
    End Function
    '
    'This populates the DSS access dll
    '
    Public Function AccessDLL(ByRef workspace As IWorkspace, ByRef TheHECDSS As Object, ByVal tsTableName As String, ByVal dssTableName As String) As Boolean

        AccessDLL = False

        ' OpenTable raises an error for a name that is not found, and this method has no handler
        ' for it.
        Dim featureWorkspace As IFeatureWorkspace = CType(workspace, IFeatureWorkspace)
        If WriteDSS(CStr(TheHECDSS), featureWorkspace.OpenTable(tsTableName), featureWorkspace.OpenTable(dssTableName)) Then
            AccessDLL = True
        End If

    End Function

    ' ----------------------------------------------------------------
    Private Function OpenDSSFile(Optional ByRef ErrMsg As String = "") As Boolean
        ' ----------------------------------------------------------------

        ' define local variables

        On Error GoTo ErrorHandler

        Dim istat As Integer
        ' Callers must set Filename first. The message file name is Filename with ".msg" appended,
        ' so "basin.dss" gives "basin.dss.msg". Despite its name, the variable below holds
        ' Filename unchanged.
        OpenDSSFile = False

        ' --- OPEN A NEW DATA FILE TO SAVE ALL DATA
        ' --- SET THE FILENAME
        lMsgUNIT = 10
        Dim Filename_NoExtension As String = Filename
        MessageFile = Filename_NoExtension & ".msg"
        istat = FORTRANOPENFILE(MessageFile, Len(MessageFile), lMsgUNIT)
        If istat <> 0 Then
            ' --- CALL A FUNCTION TO WRITE THE ERROR MESSAGE
            MsgBox("Could not open message file: " & MessageFile, vbOKOnly, "FORTRANOPENFILE")
            Filename = ""
            MessageFile = ""
            Exit Function
        End If
        ' --- OPEN MESSAGE FILE
        Call ZSET("MUNIT", Len("MUNIT"), " ", Len(" "), lMsgUNIT)
        Call ZOPEN(IFLTAB(1), Filename_NoExtension, Len(Filename_NoExtension), istat)

        ' When ZOPEN fails, the status is turned into text for the caller through ErrMsg, and the
        ' already opened message unit is closed again.
        If istat <> 0 Then
            ' CALL FUNCTION TO WRITE OUT THE IOSTAT CODE FROM ZOPEN
            ErrMsg = IOSTATMsgZOPEN(istat)
            istat = FORTRANCLOSEFILE(lMsgUNIT)
            Filename = ""
            MessageFile = ""
            Exit Function
        End If
        OpenDSSFile = True
        Exit Function
' Clears the shared names and hands the error text back through ErrMsg, leaving the return value
' False.
ErrorHandler:
        Filename = ""
        MessageFile = ""
        ErrMsg = Err.Description

        Exit Function
    End Function

    '
    'not using this sub  
    '
    ' ----------------------------------------------------------------
    Private Function GenerateCatalog() As Boolean
        ' ----------------------------------------------------------------

        ' --- DEFINE LOCAL VARIABLES
        On Error GoTo ErrorHandler
        ' Opens a catalog on unit 12 with ZOPNCA, writes entries through ZCAT using a
        ' 120-character blank line buffer, then closes unit 12. The unit in LFUNIT is closed as
        ' well only when ISTAT1 is nonzero.
        GenerateCatalog = False

        'Open catalog
        Dim LFUNIT As Integer
        Dim ICAT As Integer = 12
        Dim LCUNIT As Integer
        Dim LMSG As Integer
        Dim ISTAT1 As Integer
        Dim NFILES As Integer
        Dim ISTAT As Integer
        Dim closeStatus As Integer
        LFUNIT = 0
        Call ZOPNCA(Filename, Len(Filename), ICAT, -1, LCUNIT, LMSG, LFUNIT, 0, ISTAT1, NFILES, ISTAT)

        Dim catalogLine As String
        catalogLine = " ".PadRight(120)
        Call ZCAT(IFLTAB(1), ICAT, LFUNIT, 0, catalogLine, Len(catalogLine), 0, 0, NFILES, ISTAT)
        closeStatus = FORTRANCLOSEFILE(ICAT)
        If ISTAT1 <> 0 Then
            'ZCLSCA error
            closeStatus = FORTRANCLOSEFILE(LFUNIT)
        End If

        ' Reaching this line returns True whatever ISTAT holds, and any runtime error returns
        ' False through ErrorHandler.
        GenerateCatalog = True
        Exit Function
ErrorHandler:
        ' If we get here, we have an error
        GenerateCatalog = False

        Exit Function
    End Function

    ''' <summary>
    ''' Runs the same closing sequence as the end of WriteDSS. Filename is cleared even when the
    ''' message file fails to close, while MessageFile is kept for the error text.
    ''' </summary>
    Private Sub CloseDSSFile()
        'Close DSS file
        Call ZCLOSE(IFLTAB(1))
        Dim istat As Integer
        istat = FORTRANCLOSEFILE(lMsgUNIT)
        If istat <> 0 Then
            MsgBox("Could not close message file: " & MessageFile, vbOKOnly, "FORTRANCLOSEFILE")
            Filename = ""
            Exit Sub
        End If
        Filename = ""
        MessageFile = ""
    End Sub

    ''' <summary>
    ''' Does nothing unless the export form's gage-file checkbox is checked. For each row of the
    ''' DSSTSCATALOG layer's table, it writes one "Gage:" block holding the B part, the DSS file
    ''' name, the pathname and the given start and end times.
    ''' </summary>
    Public Sub GenerateGageFile(ByVal apLayers As ApFramework9.ApLayers, ByRef sTheHECDSS As String, _
                                            ByVal startTime As String, ByVal endTime As String)

        Dim featureClassNameField As Integer
        Dim pathNameField As Integer
        Dim DSSfileField As Integer
        Dim inRow As IRow
        Dim listOfTSDSSPICursor As ICursor
        Dim tsDSSPIApLayer As ApFramework9.ApLayer
        Dim tsDSSPITable As ITable
        Dim tsDSSgageFile As FileStream
        Dim tsDSSgageFilenString As String
        Dim tsDSSgageStreamWriter As StreamWriter

        Try
            If ApConfigHydro.FRM_DSSEXPORT.chkGenerateGageFile.Checked Then
                tsDSSPIApLayer = apLayers.GetApLayerByTagName("DSSTSCATALOG")
                tsDSSPITable = tsDSSPIApLayer.pTable
                ' Refreshes the layer's field indexes against the table before the tag-name
                ' lookups below read .index.
                tsDSSPIApLayer.Fields.UpdateFieldsIndex2(tsDSSPITable)

                listOfTSDSSPICursor = tsDSSPITable.Search(Nothing, False)
                inRow = listOfTSDSSPICursor.NextRow
                featureClassNameField = tsDSSPIApLayer.Fields.GetApFieldByTagName("B_PART").index
                pathNameField = tsDSSPIApLayer.Fields.GetApFieldByTagName("PATHNAME").index
                DSSfileField = tsDSSPIApLayer.Fields.GetApFieldByTagName("DSSFILE").index

                If sTheHECDSS <> "" Then
                    tsDSSgageFilenString = sTheHECDSS
                    '
                    ' changes filename from .dss to .gage
                    '
                    If tsDSSgageFilenString.EndsWith(".dss") Then
                        tsDSSgageFilenString = tsDSSgageFilenString.Substring(0, tsDSSgageFilenString.Length - 4)
                    End If
                Else
                    Exit Sub

                End If
                ' FileMode.Create replaces any existing gage file, so seeking to the end leaves
                ' the writer at position 0.
                tsDSSgageFile = New FileStream(tsDSSgageFilenString & ".gage", FileMode.Create, FileAccess.Write)
                tsDSSgageStreamWriter = New StreamWriter(tsDSSgageFile)
                tsDSSgageStreamWriter.BaseStream.Seek(0, SeekOrigin.End)

                Do Until inRow Is Nothing
                    tsDSSgageStreamWriter.WriteLine("Gage: " & inRow.Value(featureClassNameField))
                    tsDSSgageStreamWriter.WriteLine(" Description: " & "Precipitation for " & inRow.Value(featureClassNameField))
                    ' Latitude, longitude, gage type and the local-to-project flag are written as
                    ' fixed values for every gage.
                    tsDSSgageStreamWriter.WriteLine(" Latitude: 0")
                    tsDSSgageStreamWriter.WriteLine(" Longitude: 0")
                    tsDSSgageStreamWriter.WriteLine(" Gage Type: Precipitation")
                    tsDSSgageStreamWriter.WriteLine(" Local to Project: NO")
                    tsDSSgageStreamWriter.WriteLine(" Start Time: " & startTime)
                    tsDSSgageStreamWriter.WriteLine(" End Time: " & endTime)
                    tsDSSgageStreamWriter.WriteLine(" DSS File: " & inRow.Value(DSSfileField))
                    tsDSSgageStreamWriter.WriteLine(" Pathname: " & inRow.Value(pathNameField))
                    tsDSSgageStreamWriter.WriteLine("End: ")
                    tsDSSgageStreamWriter.WriteLine("")
                    inRow = listOfTSDSSPICursor.NextRow
                Loop
                tsDSSgageStreamWriter.Close()
            Else
                Exit Sub
            End If

        Catch ex As Exception
            Exit Sub
        Finally
            ' The catalog cursor is released on every exit path, including the quiet exits.
            If Not (listOfTSDSSPICursor Is Nothing) Then
                Marshal.ReleaseComObject(listOfTSDSSPICursor)
                listOfTSDSSPICursor = Nothing
            End If

        End Try
    End Sub

End Class

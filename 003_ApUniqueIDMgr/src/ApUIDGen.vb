' Hands out integer IDs from a counter table (named by ApConfigUID.TB_UNIQUEID) whose rows are
' keyed by an ID name and hold the last ID issued. The counter is advanced either through an
' ADO.NET provider factory and connection string, or by editing a geodatabase row through
' ArcObjects. A separate LAYERKEYTABLE maps a layer name to the ID name to use, so GetUniqueID
' first resolves layer to ID name and then calls GetNextID. Reserving a block advances the counter
' by the block size and returns the last ID of the block; the optional arrays are filled with the
' whole block ending at that value. Connection settings and table and field names are read from
' ApConfigUID, and the properties here read and write that same state.
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Exposed to COM under the ProgId "ApUniqueIDMgr.ApUIDGen" with the three GUIDs below, so COM
''' clients can create it by that name and call the IApUIDGen members.
''' </summary>
<ComClass(ApUIDGen.ClassId, ApUIDGen.InterfaceId, ApUIDGen.EventsId)> _
<System.Runtime.InteropServices.ProgId("ApUniqueIDMgr.ApUIDGen")> _
Public Class ApUIDGen
    Implements IApUIDGen


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "9c80309d-7737-492b-bd9f-1452cd0ce787"
    Public Const InterfaceId As String = "3741d3b8-c234-4d6e-90b8-3555d0263e6d"
    Public Const EventsId As String = "751ae780-0139-4750-b673-9c453919679f"
#End Region

#Region "IApUIDGen Implementation"

#Region "GetNextID"
    ''' <summary>
    ''' Shortest form: uses the FDV_HYDROID counter with a block of one, and the connection from
    ''' ApConfigUID.
    ''' </summary>
    Public Function GetNextID() As Integer Implements IApUIDGen.GetNextID
        GetNextID = GetNextID(ApConfigUID.FDV_HYDROID)
    End Function

    Public Function GetNextID(ByVal IDName As String) As Integer Implements IApUIDGen.GetNextID
        GetNextID = GetNextID(IDName, 1)
    End Function

    Public Function GetNextID(ByVal IDName As String, ByVal Increment As Integer) As Integer Implements IApUIDGen.GetNextID
        ' Passing Nothing for IDs means the block array is not filled; only the returned last ID
        ' is given back.
        GetNextID = GetNextID(IDName, Increment, Nothing)
    End Function

    Public Function GetNextID(ByVal IDName As String, ByVal Increment As Integer, ByVal sConn As String, ByVal sDBFactoryType As String) As Integer Implements IApUIDGen.GetNextID
        ' Uses the given connection string and provider factory name instead of the configured
        ' ones, as long as both are non-empty.
        GetNextID = GetNextID(IDName, Increment, Nothing, sConn, sDBFactoryType)
    End Function

    ''' <summary>
    ''' Reserves Increment IDs for IDName and returns the last one, or -1 on any failure. For
    ''' example, if LASTID is 10 and Increment is 3, the row becomes 13, the call returns 13, and an
    ''' array passed in as IDs becomes {11, 12, 13}. Each call opens its own connection and closes
    ''' it in Finally.
    ''' </summary>
    Public Function GetNextID(ByVal IDName As String, ByVal Increment As Integer, ByRef IDs() As Integer, _
                              Optional ByVal sConn As String = "", _
                              Optional ByVal sDBFactoryType As String = "") As Integer Implements IApUIDGen.GetNextID
        Dim t1, i As Integer
        GetNextID = -1

        Dim pDBFactory As System.Data.Common.DbProviderFactory = Nothing
        Dim pDBConn As System.Data.Common.DbConnection = Nothing
        Dim pDBCmd As System.Data.Common.DbCommand = Nothing

        ' Start time in ticks, used only by the timing log written in Finally.
        Dim t0 As Long = Date.Now.Ticks

        Try
            ' If either value is missing, both are taken from ApConfigUID. This way a caller's
            ' connection string is never paired with the configured factory, or the reverse.
            If sConn = "" Or sDBFactoryType = "" Then
                sConn = ApConfigUID.DBConnString
                sDBFactoryType = ApConfigUID.DBFactory
            End If

            ' With no connection information, even after the fallback, the function returns -1
            ' without touching any database.
            If sConn <> "" And sDBFactoryType <> "" Then
                ' grab the provider factory
                pDBFactory = Common.DbProviderFactories.GetFactory(sDBFactoryType)

                ' create the connection
                pDBConn = pDBFactory.CreateConnection()
                pDBConn.ConnectionString = sConn
                pDBConn.Open()

                pDBCmd = pDBFactory.CreateCommand()
                pDBCmd.CommandType = CommandType.Text
                pDBCmd.Connection = pDBConn
                ' The count runs first because ExecuteScalar on a missing row returns Nothing, and
                ' CType converts that to 0. Without the count, an unknown IDName would return 0
                ' after an UPDATE that changes no rows. With it, the function returns -1 and
                ' writes nothing.
                pDBCmd.CommandText = "SELECT Count(" & ApConfigUID.FD_LASTID & ") FROM " & _
                    ApConfigUID.TB_UNIQUEID & " WHERE " & _
                    ApConfigUID.FD_IDNAME & "='" & Replace(IDName, "'", "''") & "'"
                ' The count comes back as a 32-bit or 64-bit number depending on the provider, so
                ' it is widened to Int64 first and then narrowed.
                t1 = CInt(Convert.ToInt64(pDBCmd.ExecuteScalar()))
                If t1 > 0 Then
                    ' The UPDATE and the read-back share one transaction and commit together. If
                    ' anything throws before Commit, the connection is closed in Finally with the
                    ' transaction still uncommitted.
                    pDBCmd.Transaction = pDBConn.BeginTransaction()
                    ' The increment is done inside the database as LASTID = LASTID + @Increment.
                    ' The new value is not computed here from an earlier read.
                    pDBCmd.CommandText = "UPDATE " & ApConfigUID.TB_UNIQUEID & " SET " & ApConfigUID.FD_LASTID & "=" & _
                        ApConfigUID.FD_LASTID & "+@Increment WHERE " & ApConfigUID.FD_IDNAME & "=@IDName"
                    Dim pDBParam As System.Data.Common.DbParameter = pDBCmd.CreateParameter()
                    pDBParam.ParameterName = "Increment" : pDBParam.Value = Increment
                    pDBCmd.Parameters.Add(pDBParam)
                    pDBParam = pDBCmd.CreateParameter()
                    pDBParam.ParameterName = "IDName" : pDBParam.Value = IDName
                    pDBCmd.Parameters.Add(pDBParam)
                    i = pDBCmd.ExecuteNonQuery
                    ' The parameters are cleared so that the literal-SQL read-back that follows
                    ' runs on the same command object without leftover bindings.
                    pDBCmd.Parameters.Clear()
                    pDBCmd.CommandText = "SELECT " & ApConfigUID.FD_LASTID & " FROM " & _
                        ApConfigUID.TB_UNIQUEID & " WHERE " & _
                        ApConfigUID.FD_IDNAME & "='" & Replace(IDName, "'", "''") & "'"
                    ' Read inside the same transaction, so the value returned is the one this
                    ' call's UPDATE has just written.
                    t1 = CType(pDBCmd.ExecuteScalar(), Integer)
                    pDBCmd.Transaction.Commit()
                    GetNextID = t1
                    Try
                        ' TypeOf on Nothing is False, so the array is filled only when the caller
                        ' passed an actual array. It is resized to Increment elements, and any
                        ' failure here, such as a non-positive Increment, is swallowed so the
                        ' returned ID still stands.
                        If TypeOf IDs Is Array Then
                            ReDim IDs(Increment - 1)
                            For i = 0 To Increment - 1
                                ' Fills the block from the end backwards. Element i is the last ID
                                ' minus (Increment - 1 - i), so the last element equals the
                                ' returned value.
                                IDs(i) = GetNextID - (Increment - 1 - i)
                            Next
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If

        Catch ex As Exception
            ' Any exception, from the provider lookup to the commit, gives -1 and writes the
            ' message, stack trace and configured table and field names to the log.
            GetNextID = -1
            ApConfigBasic.write2Log("GetNextID:" & ex.Message & ", " & ex.StackTrace, False, -1, True)
            ApConfigBasic.write2Log("ApConfigUID.TB_UNIQUEID=" & ApConfigUID.TB_UNIQUEID & _
                                ",ApConfigUID.FD_LASTID=" & ApConfigUID.FD_LASTID & _
                                ",ApConfigUID.TB_UNIQUEID=" & ApConfigUID.TB_UNIQUEID, _
                                False, -1, True)
        Finally
            If pDBCmd IsNot Nothing Then
                pDBCmd.Dispose()
                pDBCmd = Nothing
            End If
            If pDBConn IsNot Nothing Then
                ' The connection is closed and disposed only when it is in an open or busy state.
                ' A connection that never opened is left to the garbage collector.
                If pDBConn.State = ConnectionState.Open Or _
                        pDBConn.State = ConnectionState.Connecting Or _
                        pDBConn.State = ConnectionState.Executing Or _
                        pDBConn.State = ConnectionState.Fetching Then
                    pDBConn.Close()
                    pDBConn.Dispose()
                    pDBConn = Nothing
                End If
            End If

            If pDBFactory IsNot Nothing Then
                pDBFactory = Nothing
            End If

            ' Bit 1 of DebugLevel turns on a timing entry measured from t0.
            If (ApConfigUID.DebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetNextID:", False, t0, True)
            End If

        End Try

    End Function

    Public Function Write2Log(ByVal sMsg As String, _
                              Optional ByVal bAddTime As Boolean = False, _
                              Optional ByVal nTime As Long = -1, _
                              Optional ByVal bTimeBeforeMsg As Boolean = True) As Long Implements IApUIDGen.Write2Log
        ' Forwards to ApConfigBasic.write2Log so COM clients can write to the same log this class
        ' uses.
        Return ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)
    End Function
#End Region

#Region "Database info"
    ''' <summary>
    ''' Reads and writes the connection string held in ApConfigUID. A value set here becomes the
    ''' default for every later GetNextID and GetUniqueID call that supplies no connection of its
    ''' own.
    ''' </summary>
    Public Property DBConnString() As String
        Get
            Return ApConfigUID.DBConnString
        End Get
        Set(ByVal Value As String)
            ApConfigUID.DBConnString = Value
        End Set
    End Property

    ''' <summary>
    ''' Provider invariant name passed to DbProviderFactories.GetFactory when no factory is given to
    ''' a call.
    ''' </summary>
    Public Property DBFactory() As String
        Get
            Return ApConfigUID.DBFactory
        End Get
        Set(ByVal Value As String)
            ApConfigUID.DBFactory = Value
        End Set
    End Property

    ''' <summary>
    ''' Table name used by the ADO.NET lookups in GetIDName and CheckLayerKeyTable. It is fixed, not
    ''' configurable.
    ''' </summary>
    Public ReadOnly Property TB_LayerKey() As String
        Get
            Return "LAYERKEYTABLE"
        End Get
    End Property

    Public ReadOnly Property FD_IDFLDName() As String
        Get
            Return ApConfigUID.FD_IDFLDNAME
        End Get
    End Property

    ''' <summary>
    ''' Column read by GetIDName when the configured ID-name column cannot be queried in the layer
    ''' key table.
    ''' </summary>
    Public ReadOnly Property FD_LayerKey() As String
        Get
            Return "LAYERKEY"
        End Get
    End Property

    Public ReadOnly Property FD_LayerName() As String
        Get
            Return "LAYERNAME"
        End Get
    End Property

    ''' <summary>
    ''' Changing this or the two field-name properties below changes the SQL built by every
    ''' GetNextID overload, because those overloads read the same ApConfigUID values.
    ''' </summary>
    Public Property TB_UniqueID() As String
        Get
            Return ApConfigUID.TB_UNIQUEID
        End Get
        Set(ByVal Value As String)
            ApConfigUID.TB_UNIQUEID = Value
        End Set
    End Property

    Public Property FD_IDName() As String
        Get
            Return ApConfigUID.FD_IDNAME
        End Get
        Set(ByVal Value As String)
            ApConfigUID.FD_IDNAME = Value
        End Set
    End Property

    Public Property FD_LastID() As String
        Get
            Return ApConfigUID.FD_LASTID
        End Get
        Set(ByVal Value As String)
            ApConfigUID.FD_LASTID = Value
        End Set
    End Property
#End Region

#Region "Unique ID and WorkSpace"

#Region "Not Recommended!"
    ''' <summary>
    ''' Geodatabase form of GetNextID: uses the FDV_HYDROID counter with a block of one.
    ''' </summary>
    Public Function GetNextID(ByVal pWorkspace As IWorkspace) As Integer Implements IApUIDGen.GetNextID
        GetNextID = GetNextID(pWorkspace, ApConfigUID.FDV_HYDROID)
    End Function

    Public Function GetNextID(ByVal pWorkspace As IWorkspace, ByVal IDName As String) As Integer Implements IApUIDGen.GetNextID
        GetNextID = GetNextID(pWorkspace, IDName, 1)
    End Function

    Public Function GetNextID(ByVal pWorkspace As IWorkspace, ByVal IDName As String, ByVal Increment As Integer) As Integer Implements IApUIDGen.GetNextID
        ' Passes Nothing for IDs. The four-argument overload still creates an array internally,
        ' but the caller never sees it.
        GetNextID = GetNextID(pWorkspace, IDName, Increment, Nothing)
    End Function

    ''' <summary>
    ''' Edits the counter row directly through ArcObjects, with no database transaction of its own.
    ''' It reads LASTID, adds Increment, stores the row and returns the new value, or -1 on any
    ''' failure.
    ''' </summary>
    Public Function GetNextID(ByVal pWorkspace As IWorkspace, ByVal IDName As String, ByVal Increment As Integer, ByRef IDs() As Integer) As Integer Implements IApUIDGen.GetNextID

        Dim pFWorkspace As IFeatureWorkspace
        Dim pQFilter As IQueryFilter
        Dim pCursor As ICursor = Nothing
        Dim pRow As IRow
        Dim pTable As ITable
        Dim t1, i, pFldIdx As Integer

        Dim t0 As Long = Date.Now.Ticks

        GetNextID = -1
        Try
            pFWorkspace = pWorkspace
            pTable = ApConfigUID.OpenTableByName(pWorkspace, ApConfigUID.TB_UNIQUEID)
            ' If the counter column is missing, nothing is read or written and the function
            ' returns -1.
            pFldIdx = pTable.Fields.FindField(ApConfigUID.FD_LASTID)

            If pFldIdx >= 0 Then
                pQFilter = New QueryFilter
                pQFilter.WhereClause = ApConfigUID.FD_IDNAME & "='" & Replace(IDName, "'", "''") & "'"
                pCursor = pTable.Search(pQFilter, False)
                pRow = pCursor.NextRow()
                ' An unknown ID name falls back to the shared FDV_OTHERS counter row. If that row
                ' is also missing, pRow stays Nothing, the next line throws, and the Catch returns
                ' -1.
                If pRow Is Nothing Then
                    pQFilter.WhereClause = ApConfigUID.FD_IDNAME & "='" & ApConfigUID.FDV_OTHERS & "'"
                    ' The first cursor is released before the second search replaces it. Otherwise
                    ' only the second cursor would be released in Finally.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                    pCursor = pTable.Search(pQFilter, False)
                    pRow = pCursor.NextRow()
                End If
                ' Example: a stored value of 40 with an Increment of 5 writes 45 and returns 45.
                GetNextID = Convert.ToInt32(pRow.Value(pFldIdx))
                GetNextID = GetNextID + Increment
                pRow.Value(pFldIdx) = GetNextID
                pRow.Store()
                ' Unlike the ADO.NET overload, this one always builds the array, even when the
                ' caller passed Nothing. It is then resized by the ReDim below.
                If IDs Is Nothing Then
                    IDs = New Integer() {Increment - 1}
                End If
                t1 = GetNextID
                If IDs IsNot Nothing Then
                    ReDim IDs(Increment - 1)
                    For i = 0 To Increment - 1
                        ' Same backward fill as the ADO.NET overload: 45 with an Increment of 5
                        ' gives {41, 42, 43, 44, 45}.
                        IDs(i) = t1 - (Increment - 1 - i)
                    Next
                End If
            End If

        Catch ex As Exception
            GetNextID = -1
            ApConfigBasic.write2Log("GetNextID:" & ex.Message & ", " & ex.StackTrace, False, -1, True)
            ApConfigBasic.write2Log("ApConfigUID.TB_UNIQUEID=" & ApConfigUID.TB_UNIQUEID & _
                                ",ApConfigUID.FD_LASTID=" & ApConfigUID.FD_LASTID & _
                                ",ApConfigUID.TB_UNIQUEID=" & ApConfigUID.TB_UNIQUEID, _
                                False, -1, True)
        Finally
            If pCursor IsNot Nothing Then
                ' The COM cursor is released in Finally so that it is let go whether or not the
                ' edit succeeded.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If (ApConfigUID.DebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetNextID:", False, t0, True)
            End If
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Reserves nRecs IDs for a layer through GetUniqueID, then fills dArray with the block. For
    ''' example, a result of 105 with nRecs of 3 gives {103, 104, 105}. The array is filled only
    ''' when the result is positive.
    ''' </summary>
    Public Function GetUniqueIDs(ByVal LayerName As String, _
                                 ByVal pTable As ITable, _
                                 ByVal nRecs As Integer, _
                                 ByRef dArray() As Double, _
                                 Optional ByVal IDFldName As String = "HYDROID", _
                                 Optional ByVal sDBConn As String = "", _
                                  Optional ByVal sDBFactory As String = "") As Double Implements IApUIDGen.GetUniqueIDs
        Dim i As Integer
        Try
            GetUniqueIDs = GetUniqueID(LayerName, IDFldName, pTable, nRecs, sDBConn, sDBFactory)
            If GetUniqueIDs > 0 Then
                Try
                    ' A failure to size or fill the array is swallowed, so the reserved last ID is
                    ' still returned.
                    ReDim dArray(nRecs - 1)
                    For i = 0 To nRecs - 1
                        dArray(i) = GetUniqueIDs - (nRecs - 1 - i)
                    Next
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            GetUniqueIDs = -1
        End Try

    End Function

    Public Function GetUniqueID(ByVal LayerName As String, ByVal pTable As ITable, _
                                Optional ByVal nRecs As Integer = 1, _
                                Optional ByVal sDBConn As String = "", _
                                 Optional ByVal sDBFactory As String = "") As Double Implements IApUIDGen.GetUniqueID
        ' Passes an empty ID field name, so the ID name comes only from the layer key table or the
        ' configured defaults.
        GetUniqueID = GetUniqueID(LayerName, "", pTable, nRecs, sDBConn, sDBFactory)
    End Function

    ''' <summary>
    ''' Returns the last ID of a block of nRecs for a layer, or -1. When any connection information
    ''' is available, explicit or configured, it uses the ADO.NET path and returns GetNextID's
    ''' result. Only when no such information exists does it fall back to editing the counter table
    ''' in pTable's geodatabase workspace.
    ''' </summary>
    Public Function GetUniqueID(ByVal LayerName As String, _
                                ByVal IDFLDName As String, _
                                ByVal pTable As ITable, _
                                Optional ByVal nRecs As Integer = 1, _
                                Optional ByVal sDBConn As String = "", _
                                Optional ByVal sDBFactory As String = "") As Double Implements IApUIDGen.GetUniqueID

        Dim pTableObj As ITable
        Dim pLKTable As ITable
        Dim pQFilter As IQueryFilter
        Dim pCursor As ICursor = Nothing
        Dim pRow As IRow = Nothing
        Dim idxLastID As Integer
        Dim pFWorkspace As IFeatureWorkspace = Nothing
        Dim pDSet As IDataset = Nothing
        Dim bLKTExists, bTableUIDExists As Boolean
        bLKTExists = False ' Layer Key Table exists in the Database
        bTableUIDExists = False ' Master Lookup Table with Unique ID field exists in the Database
        Dim IDName As String = ""
        Dim pUniqueID As UniqueID
        Dim DBConn, DBFact As String
        Dim DefaultTBName As String = ""
        Dim bHasIDName As Boolean

        GetUniqueID = -1
        DBConn = ""
        DBFact = ""
        bHasIDName = False
        Try
            ' Explicit connection values are used only when both are non-blank after trimming.
            ' Otherwise both come from the DBConnString and DBFactory properties.
            If sDBFactory IsNot Nothing AndAlso sDBConn IsNot Nothing _
                    AndAlso Not sDBFactory.Trim = "" AndAlso Not sDBConn.Trim = "" Then
                DBConn = sDBConn
                DBFact = sDBFactory
            Else
                DBConn = DBConnString
                DBFact = DBFactory
            End If
            If DBConn <> "" And DBFact <> "" Then
                Dim sDBConn1, sDBFactoryType1 As String
                Try
                    ' The configured ID entry is looked up first by field name, then by ID name. A
                    ' per-entry DBConn or DBFactory that is blank keeps the connection chosen
                    ' above.
                    pUniqueID = ApConfigUID.htUniqueIDs("").GetUniqueIDByFieldName(IDFLDName)
                    If pUniqueID Is Nothing Then pUniqueID = ApConfigUID.htUniqueIDs("").GetUniqueIDByIDName(IDFLDName)
                    sDBConn1 = pUniqueID.DBConn.Trim
                    sDBConn1 = IIf(sDBConn1.Length = 0, DBConn, sDBConn1)
                    sDBFactoryType1 = pUniqueID.DBFactory.Trim
                    sDBFactoryType1 = IIf(sDBFactoryType1.Length = 0, DBFact, sDBFactoryType1)
                    ' Returns True only when LAYERKEYTABLE exists and has rows. The two ByRef
                    ' flags receive whether the table exists and whether its ID-field-name column
                    ' exists.
                    bLKTExists = CheckLayerKeyTable(sDBConn1, sDBFactoryType1, bHasIDName, bTableUIDExists)
                    If bLKTExists Then
                        IDName = GetIDName(sDBConn1, sDBFactoryType1, LayerName, pUniqueID.FieldName)
                    End If
                    ' If the layer key table yields no mapping, the configured entry's own ID name
                    ' is used.
                    If IDName = "" Then
                        IDName = pUniqueID.IDName
                    End If
                Catch ex As Exception
                    sDBConn1 = DBConn
                    sDBFactoryType1 = DBFact
                    IDName = IIf(IDFLDName = "", "HYDROID", IDFLDName)
                End Try

                ' Uses the four-argument GetNextID, so only the last ID comes back here. The block
                ' array is filled by callers such as GetUniqueIDs.
                GetUniqueID = GetNextID(IDName, nRecs, sDBConn1, sDBFactoryType1)
                Exit Function
            End If
            ' pTable is already typed ITable, so this test passes for any non-Nothing object. With
            ' Nothing, the whole geodatabase path is skipped and the function returns -1.
            If TypeOf pTable Is IFeatureClass Or TypeOf pTable Is ITable Then
                ' Use default
                pDSet = pTable
                pFWorkspace = pDSet.Workspace
                ' open the Master Lookup table objects
                pTableObj = pFWorkspace.OpenTable(ApConfigUID.TB_UNIQUEID)
                pLKTable = pFWorkspace.OpenTable("LAYERKEYTABLE")
                If pTableObj IsNot Nothing Then
                    If pLKTable IsNot Nothing Then
                        ' With no layer name given, the dataset's own name is reduced by
                        ' ApConfigBasic.GetBaseName on "." before the layer key lookup.
                        If LayerName = "" Then
                            LayerName = pDSet.Name
                            LayerName = ApConfigBasic.GetBaseName(LayerName, ".")
                        End If
                        IDName = GetIDName(pLKTable, LayerName, IDFLDName)
                    End If
                    ' If there is no layer key mapping, the counter name is the given ID field
                    ' name, or FDV_HYDROID when none is given.
                    If IDName = "" Then
                        If IDFLDName = "" Then
                            IDName = ApConfigUID.FDV_HYDROID
                        Else
                            IDName = IDFLDName
                        End If
                    End If
                    pQFilter = New QueryFilter

                    pQFilter.WhereClause = ApConfigUID.FD_IDNAME & "= '" & Replace(IDName, "'", "''") & "'"
                    'see if the HYDROID is on the list
                    pCursor = pTableObj.Search(pQFilter, False)
                    If Not pCursor Is Nothing Then
                        idxLastID = pCursor.Fields.FindField(ApConfigUID.FD_LASTID)
                        If idxLastID >= 0 Then
                            pRow = pCursor.NextRow
                            If Not pRow Is Nothing Then
                                ' In VB, concatenating a DBNull onto "" gives "". So a null LASTID
                                ' is set to 0 and the call returns 0 without adding nRecs.
                                If "" & pRow.Value(idxLastID) = "" Then
                                    pRow.Value(idxLastID) = 0
                                    pRow.Store()
                                    GetUniqueID = 0
                                Else
                                    ' Example: a stored value of 40 with nRecs of 5 stores and
                                    ' returns 45, the last ID of the block 41 to 45.
                                    GetUniqueID = pRow.Value(idxLastID) + nRecs
                                    pRow.Value(idxLastID) = GetUniqueID
                                    pRow.Store()
                                End If
                            Else
                                ' If no counter row exists for the ID name, the function leaves
                                ' with the initial -1. No FDV_OTHERS fallback is tried on this
                                ' path.
                                Exit Function
                            End If
                        End If
                    Else
                        Exit Function
                    End If
                End If
            End If
        Catch ex As Exception
            GetUniqueID = -1
        Finally
            ' The cursor is released in Finally on every exit, including the early Exit Function
            ' lines, since Finally still runs then.
            If pCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            pFWorkspace = Nothing
            pDSet = Nothing
            pTableObj = Nothing
            pLKTable = Nothing
        End Try
    End Function


#Region "IDNAME"
    ''' <summary>
    ''' Uses an empty ID field name, which the three-argument overload turns into FDV_HYDROID.
    ''' </summary>
    Public Function GetIDName(ByVal pLayerKeyTable As ITable, ByVal strLayerName As String) As String
        GetIDName = GetIDName(pLayerKeyTable, strLayerName, "")
    End Function

    ''' <summary>
    ''' Looks up a layer's ID name in a geodatabase layer key table. It returns the value from the
    ''' first matching row, or "" when the table is Nothing, nothing matches, or anything throws.
    ''' </summary>
    Public Function GetIDName(ByVal pLayerKeyTable As ITable, _
                              ByVal strLayerName As String, _
                              ByVal IDFLDNAME As String) As String Implements IApUIDGen.GetIDName

        Dim strWhere As String = ""
        Dim pCursor As ICursor = Nothing
        Dim pQFilter As IQueryFilter
        Dim pRow As IRow
        Dim strBaseLayerName As String
        Dim iFld As Integer

        GetIDName = ""

        Try
            ' check to see if the Layer Key Table is defined
            ' it is loaded.
            If Not pLayerKeyTable Is Nothing Then ' no workspace then defined
                ' Example: "sde.Streams" matches rows whose LAYERNAME is either "SDE.STREAMS" or
                ' "STREAMS".
                strLayerName = UCase(Trim(strLayerName))
                strBaseLayerName = GetBaseLayerName(strLayerName, ".")
                pQFilter = New QueryFilter
                ' Now check to see if the table is defined in the Layer Key Table
                strWhere = "(LAYERNAME='" & Replace(strLayerName, "'", "''") & _
                                "' or LAYERNAME='" & Replace(strBaseLayerName, "'", "''") & "')"
                ' The ID-field filter defaults to FDV_HYDROID, but the filter is added only if the
                ' table actually has the FD_IDFLDNAME column.
                If IDFLDNAME = "" Then IDFLDNAME = ApConfigUID.FDV_HYDROID

                iFld = pLayerKeyTable.Fields.FindField(ApConfigUID.FD_IDFLDNAME)
                If IDFLDNAME <> "" And iFld >= 0 Then
                    strWhere = strWhere & " AND " & ApConfigUID.FD_IDFLDNAME & "='" & Replace(IDFLDNAME, "'", "''") & "'"
                End If
                pQFilter.WhereClause = strWhere

                pCursor = pLayerKeyTable.Search(pQFilter, False)
                If Not (pCursor Is Nothing) Then
                    ' The LAYERKEY column is preferred. The configured ID-name column is the
                    ' fallback when LAYERKEY is absent.
                    iFld = pCursor.Fields.FindField("LAYERKEY")
                    If iFld < 0 Then iFld = pCursor.Fields.FindField(ApConfigUID.FD_IDNAME)
                    If iFld >= 0 Then
                        pRow = pCursor.NextRow
                        If Not (pRow Is Nothing) Then
                            GetIDName = CStr(pRow.Value(iFld))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            GetIDName = ""
        Finally
            If Not (pCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try


    End Function

    ''' <summary>
    ''' Opens its own connection from a connection string and provider name, delegates to the
    ''' DbConnection overload, and closes the connection in Finally. Any failure returns "".
    ''' </summary>
    Public Function GetIDName(ByVal sConn As String, ByVal sFactoryType As String, _
                              ByVal strLayerName As String, ByVal IDFLDName As String) As String Implements IApUIDGen.GetIDName
        Dim pDBConn As System.Data.Common.DbConnection = Nothing

        GetIDName = ""

        Try

            ' grab the provider factory
            Dim pDBFactory As System.Data.Common.DbProviderFactory = Common.DbProviderFactories.GetFactory(sFactoryType)

            ' create the connection
            pDBConn = pDBFactory.CreateConnection()
            pDBConn.ConnectionString = sConn
            pDBConn.Open()

            ' The connection is already open, so the overload below will neither reopen nor close
            ' it. Closing it is this method's job.
            GetIDName = GetIDName(pDBConn, strLayerName, IDFLDName)
        Catch ex As Exception
            GetIDName = ""
        Finally
            If pDBConn IsNot Nothing Then
                If pDBConn.State = ConnectionState.Open Or _
                    pDBConn.State = ConnectionState.Connecting Or _
                    pDBConn.State = ConnectionState.Executing Or _
                    pDBConn.State = ConnectionState.Fetching Then
                    pDBConn.Close()
                    pDBConn.Dispose()
                End If
            End If

        End Try

        GetIDName = GetIDName.Trim 'To handle spaces
    End Function

    ''' <summary>
    ''' Looks up a layer's ID name through an existing connection. It opens the connection only if
    ''' it is closed, and closes it afterwards only in that case, so a caller's open connection is
    ''' left open.
    ''' </summary>
    Public Function GetIDName(ByVal DBConn As System.Data.Common.DbConnection, ByVal strLayerName As String, ByVal IDFLDName As String) As String Implements IApUIDGen.GetIDName
        Dim pDBCmd As System.Data.Common.DbCommand = Nothing
        Dim bOpenedConn As Boolean = False
        Dim bIDFieldNameExist As Boolean = False
        Dim strSQL As String
        GetIDName = ""
        Try
            If DBConn.State = ConnectionState.Closed Then
                DBConn.Open()
                bOpenedConn = True
            End If

            If IDFLDName <> "" Then
                ' The ID-field filter is added only when a field name is given and
                ' ApConfigBasic.DBFieldExists reports the column in LAYERKEYTABLE.
                bIDFieldNameExist = ApConfigBasic.DBFieldExists(DBConn, TB_LayerKey, FD_IDFLDName)
            End If

            Try
                pDBCmd = DBConn.CreateCommand()
                pDBCmd.CommandType = CommandType.Text
                ' Matches on the exact layer name only. Unlike the geodatabase overload, there is
                ' no base-name alternative.
                strSQL = "SELECT " & FD_IDName & " FROM " & TB_LayerKey & _
                    " WHERE " & FD_LayerName & "='" & Replace(strLayerName, "'", "''") & "'"
                If bIDFieldNameExist Then
                    strSQL = strSQL & " AND " & FD_IDFLDName & "='" & Replace(IDFLDName, "'", "''") & "'"
                End If
                pDBCmd.CommandText = strSQL
                GetIDName = CStr(pDBCmd.ExecuteScalar())
            Catch ex As Exception
                If pDBCmd IsNot Nothing Then pDBCmd.Dispose()
                pDBCmd = DBConn.CreateCommand()
                pDBCmd.CommandType = CommandType.Text
                strSQL = "SELECT " & FD_LayerKey & " FROM " & TB_LayerKey & _
                    " WHERE " & FD_LayerName & "='" & Replace(strLayerName, "'", "''") & "'"
                If bIDFieldNameExist Then
                    strSQL = strSQL & " AND " & FD_IDFLDName & "='" & Replace(IDFLDName, "'", "''") & "'"
                End If
                pDBCmd.CommandText = strSQL
                GetIDName = CStr(pDBCmd.ExecuteScalar())
            End Try

        Catch ex As Exception
            GetIDName = ""
        Finally

            If DBConn IsNot Nothing Then
                If bOpenedConn Then
                    If DBConn.State = ConnectionState.Open Or _
                        DBConn.State = ConnectionState.Connecting Or _
                        DBConn.State = ConnectionState.Executing Or _
                        DBConn.State = ConnectionState.Fetching Then
                        DBConn.Close()
                        DBConn.Dispose()
                    End If
                End If
            End If
            If pDBCmd IsNot Nothing Then pDBCmd.Dispose()
        End Try

        GetIDName = GetIDName.Trim 'To handle spaces
    End Function

    ''' <summary>
    ''' Returns the text after the last separator, or the whole name if there is none. Example: for
    ''' "DB.OWNER.ROADS", InStrRev gives 9, Len is 14, and Right takes 14 - 9 = 5 characters, giving
    ''' "ROADS". A trailing separator gives "".
    ''' </summary>
    Public Function GetBaseLayerName(ByVal strLayerName As String, Optional ByVal Sep As String = ".") As String

        Dim i As Integer
        i = InStrRev(strLayerName, Sep)
        If i > 0 Then
            GetBaseLayerName = Right(strLayerName, Len(strLayerName) - i)
        Else
            GetBaseLayerName = strLayerName
        End If

    End Function

#End Region

#End Region

#Region "Others"
    Public Function UniqueIdFieldName() As String
        Return ApConfigUID.FDV_HYDROID
    End Function

    ''' <summary>
    ''' Returns True for any layer name, without looking at any table.
    ''' </summary>
    Public Function CanUpdate(ByVal LayerName As String) As Boolean
        Return True
    End Function

    Public Function UniqueIdTableName() As String

        Return ApConfigUID.TB_UNIQUEID

    End Function

    Public Function LayerKeyTableName() As String

        Return "LAYERKEYTABLE"

    End Function

    ''' <summary>
    ''' The UniqueIDs collection is keyed by XML file path. GetUniqueID uses the "" key.
    ''' </summary>
    Public Function GetSupportedUIDs(Optional ByVal sXMLFile As String = "") As UniqueIDs Implements IApUIDGen.GetSupportedUIDs
        Return ApConfigUID.htUniqueIDs(sXMLFile)
    End Function

    ''' <summary>
    ''' Opens a connection from a connection string and provider name, then delegates. It returns
    ''' False if the connection cannot be made, and in that case the ByRef flags are left as the
    ''' caller passed them.
    ''' </summary>
    Public Function CheckLayerKeyTable(ByVal sConn As String, _
                                       ByVal sFactoryType As String, _
                                       ByRef LKTableExist As Boolean, _
                                       ByRef IDFLDNameExist As Boolean) As Boolean Implements IApUIDGen.CheckLayerKeyTable
        Dim pDBConn As System.Data.Common.DbConnection = Nothing

        Try
            Dim pDBFactory As System.Data.Common.DbProviderFactory = Common.DbProviderFactories.GetFactory(sFactoryType)

            ' create the connection
            pDBConn = pDBFactory.CreateConnection()
            pDBConn.ConnectionString = sConn
            pDBConn.Open()

            CheckLayerKeyTable = CheckLayerKeyTable(pDBConn, LKTableExist, IDFLDNameExist)
        Catch ex As Exception
            CheckLayerKeyTable = False
        Finally
            If pDBConn IsNot Nothing Then
                If pDBConn.State = ConnectionState.Open Or _
                    pDBConn.State = ConnectionState.Connecting Or _
                    pDBConn.State = ConnectionState.Executing Or _
                    pDBConn.State = ConnectionState.Fetching Then
                    pDBConn.Close()
                    pDBConn.Dispose()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when LAYERKEYTABLE can be counted and has at least one row. LKTableExist
    ''' is True whenever the count query succeeds, even on an empty table. IDFLDNameExist is set
    ''' only when the table exists.
    ''' </summary>
    Public Function CheckLayerKeyTable(ByVal DBConn As System.Data.Common.DbConnection, _
                                       ByRef LKTableExist As Boolean, _
                                       ByRef IDFLDNameExist As Boolean) As Boolean Implements IApUIDGen.CheckLayerKeyTable
        Dim iCount As Integer
        Dim pDBCmd As System.Data.Common.DbCommand = Nothing
        Dim bOpenedConn As Boolean = False
        Try
            If DBConn.State = ConnectionState.Closed Then
                DBConn.Open()
                bOpenedConn = True
            End If

            pDBCmd = DBConn.CreateCommand()
            pDBCmd.CommandType = CommandType.Text
            ' Check to see if the Master Table has already been created.
            Try
                pDBCmd.CommandText = "Select Count(*) From " & TB_LayerKey
                ' A query error here, for example a missing table, is what signals that the table
                ' is absent.
                iCount = CInt(pDBCmd.ExecuteScalar)
                LKTableExist = True
                If iCount > 0 Then
                    CheckLayerKeyTable = True
                Else
                    CheckLayerKeyTable = False
                End If
            Catch ex As Exception
                LKTableExist = False
                CheckLayerKeyTable = False
            End Try

            If LKTableExist Then ' define the fields for checking the IDFLDName field
                Try
                    pDBCmd.Dispose()
                    pDBCmd = DBConn.CreateCommand()
                    pDBCmd.CommandText = 1 'If the field does not exist, an exception is thrown.
                    ' WHERE 1=2 returns no rows, so this succeeds or fails purely on whether the
                    ' FD_IDFLDName column exists.
                    pDBCmd.CommandText = "Select Count(" & FD_IDFLDName & ") From " & TB_LayerKey & " WHERE 1=2"
                    pDBCmd.ExecuteScalar()
                    IDFLDNameExist = True
                Catch ex As Exception
                    IDFLDNameExist = False 'if the field does not exist, pass back a false.
                End Try
            End If
        Catch ex As Exception
            ' An error outside the two inner checks, such as failing to open the connection,
            ' returns False and leaves any flags not yet set unchanged.
            Return False
        Finally
            If pDBCmd IsNot Nothing Then pDBCmd.Dispose()

            If DBConn IsNot Nothing Then
                ' As in GetIDName, the connection is closed only when this method opened it.
                If bOpenedConn Then
                    If DBConn.State = ConnectionState.Open Or _
                        DBConn.State = ConnectionState.Connecting Or _
                        DBConn.State = ConnectionState.Executing Or _
                        DBConn.State = ConnectionState.Fetching Then
                        DBConn.Close()
                        DBConn.Dispose()
                    End If
                End If
            End If
        End Try
    End Function

    Public Function GetExePath() As String Implements IApUIDGen.GetExePath
        ' Forwards to ApConfigBasic.getAppPath.
        Return ApConfigBasic.getAppPath()
    End Function
#End Region

#End Region

End Class

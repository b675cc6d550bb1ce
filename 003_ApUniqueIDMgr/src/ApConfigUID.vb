' Holds the unique-ID manager's configuration as shared state read from ApUniqueIDConfig.xml in
' the application path, and offers geodatabase helpers for opening tables by name. Table and field
' names, connection string and provider are lazy properties: their getters call LoadConfigXML when
' the backing field is empty, then fall back to built-in defaults. LoadConfigXML writes parsed
' values back through the property setters and opens a log file when DEBUG is above zero. The
' unique-ID definitions are loaded separately by LoadXML on the first read of htUniqueIDs, with a
' single HYDROID definition used when loading fails.
Option Strict On
Option Explicit On

Imports System.Xml

Public Class ApConfigUID
  Inherits ApConfigBasic
  Public Const K_ProgParams As String = "ProgParams"
  Public Const K_TBUniqueID As String = "TB_UNIQUEID"
  Public Const K_FDLASTID As String = "FD_LASTID"
  Public Const K_FDIDNAME As String = "FD_IDNAME"
  Public Const K_FDIDFLDNAME As String = "FD_IDFLDNAME"
  Public Const K_FDIDTYPE As String = "FD_IDTYPE"
  Public Const K_ApDebug As String = "DEBUG"
  Public Const K_DBConn As String = "DBCONN"
  Public Const K_DBProvider As String = "DBPROVIDER"
  Public Const FD_LAYERKEY As String = "LAYERKEY"
  Public Const FD_LAYERNAME As String = "LAYERNAME"
  Public Const TB_LAYERKEY As String = "LAYERKEYTABLE"
  Public Shared FDV_NEXTID As Integer = 1
  Public Shared FDV_IDNAME As String = "HYDROID"
  Public Shared FDV_HYDROID As String = "HYDROID"
  Public Shared FDV_MARINEID As String = "MARINEID"
  Public Shared FDV_OTHERS As String = "OTHERS"
  Public Shared FDV_GROUNDWATERID As String = "GROUNDWATERID"
  Public Const ConfigFileName As String = "ApUniqueIDConfig.xml"
  ''' <summary>
  ''' Set to the root element name of whichever config document LoadConfigXML or LoadXML read last.
  ''' </summary>
  Public Shared ConfigNodeName As String
  Public Shared iDebug As Integer
  Private Shared mUniqueIDs As UniqueIDs
  ''' <summary>
  ''' The first read calls LoadXML with XMLFileName; later reads return the cached collection and
  ''' ignore the argument. Assigning Nothing makes the next read load again.
  ''' </summary>
  Public Shared Property htUniqueIDs(Optional ByVal XMLFileName As String = "") As UniqueIDs
    Get
      If mUniqueIDs Is Nothing Then LoadXML(XMLFileName)
      Return mUniqueIDs
    End Get
    Set(ByVal Value As UniqueIDs)
      mUniqueIDs = Value
    End Set
  End Property

  Public Shared Property DebugLevel() As Integer
    Get
      Return iDebug
    End Get
    Set(ByVal Value As Integer)
      iDebug = Value
    End Set
  End Property

  Private Shared mFactory As String = ""
  Public Shared Property DBFactory() As String
    Get
      ' Reads the file only before the first completed load. Once bFirstTime is False, a missing
      ' DBPROVIDER entry gets the OleDb default from the next line.
      If mFactory = "" AndAlso bFirstTime = True Then
        LoadConfigXML()
      End If
      If mFactory = "" Then mFactory = "System.Data.OleDb"
      Return mFactory
    End Get
    Set(ByVal Value As String)
      mFactory = Value
    End Set
  End Property

  Private Shared mConnString As String = ""
  Public Shared Property DBConnString() As String
    Get
      ' There is no default here, so an empty result means neither a DBCONN entry nor a successful
      ' load supplied a value.
      If mConnString = "" AndAlso bFirstTime = True Then
        LoadConfigXML()
      End If
      Return mConnString
    End Get
    Set(ByVal Value As String)
      mConnString = Value
    End Set
  End Property

  Private Shared mTB_UNIQUEID As String = ""
  Public Shared Property TB_UNIQUEID() As String
    Get
      ' Reloads on every read while the field is empty, whatever bFirstTime is. A failed load
      ' leaves it empty, the next line fills in the default, and that stops further reloads.
      If mTB_UNIQUEID = "" Then
        LoadConfigXML()
      End If
      If mTB_UNIQUEID = "" Then mTB_UNIQUEID = "APUNIQUEID"
      Return mTB_UNIQUEID
    End Get
    Set(ByVal Value As String)
      mTB_UNIQUEID = Value
    End Set
  End Property

  Private Shared mFD_LASTID As String = ""
  Public Shared Property FD_LASTID() As String
    Get
      If mFD_LASTID = "" Then
        LoadConfigXML()
      End If
      If mFD_LASTID = "" Then mFD_LASTID = "LASTID"
      Return mFD_LASTID
    End Get
    Set(ByVal Value As String)
      mFD_LASTID = Value
    End Set
  End Property

  Private Shared mFD_IDNAME As String = ""
  Public Shared Property FD_IDNAME() As String
    Get
      If mFD_IDNAME = "" Then
        LoadConfigXML()
        ' Cleared here even when LoadConfigXML fails, so DBFactory and DBConnString then stop
        ' trying to read the file.
        bFirstTime = False
      End If
      If mFD_IDNAME = "" Then mFD_IDNAME = "IDNAME"
      Return mFD_IDNAME
    End Get
    Set(ByVal Value As String)
      mFD_IDNAME = Value
    End Set
  End Property

  ''' <summary>
  ''' Starts non-empty, so the getter reads the file only after this property has been set to an
  ''' empty string.
  ''' </summary>
  Private Shared mFD_IDFLDNAME As String = "IDFLDNAME"
  Public Shared Property FD_IDFLDNAME() As String
    Get
      If mFD_IDFLDNAME = "" Then
        LoadConfigXML()
        bFirstTime = False
      End If
      If mFD_IDFLDNAME = "" Then mFD_IDFLDNAME = "IDFLDNAME"
      Return mFD_IDFLDNAME
    End Get
    Set(ByVal Value As String)
      mFD_IDFLDNAME = Value
    End Set
  End Property

  ''' <summary>
  ''' Stays True until a load completes or the FD_IDNAME/FD_IDFLDNAME getters trigger one. It gates
  ''' the reloads in DBFactory and DBConnString.
  ''' </summary>
  Public Shared bFirstTime As Boolean = True
  Public Shared Function LoadConfigXML() As Boolean
    Dim iDebug As Integer = 0
    Dim bInitiated As Boolean = False
    Dim xNode As XmlNode
    Dim xNParams As XmlNode = Nothing
    Try
      Dim sAppPath As String = getAppPath()
      ' Adds a trailing path separator so the file name can be appended, e.g. "C:\App" becomes
      ' "C:\App\ApUniqueIDConfig.xml".
      sAppPath = CStr(IIf(sAppPath.EndsWith(IO.Path.DirectorySeparatorChar), sAppPath, sAppPath & IO.Path.DirectorySeparatorChar))
      Dim xDoc As New XmlDocument()
      xDoc.Load(sAppPath & ConfigFileName)
      Dim xRoot As XmlNode = xDoc.DocumentElement
      ConfigNodeName = xRoot.Name
      ' Only the first child named ProgParams is used; without one, every property keeps its
      ' current value.
      For Each xNode In xRoot.ChildNodes
        If xNode.Name = K_ProgParams Then
          xNParams = xNode
          Exit For
        End If
      Next
      Dim sNode, sLogFilePath As String
      sLogFilePath = ""
      If xNParams IsNot Nothing Then
        For Each xNode In xNParams.ChildNodes
          sNode = xNode.Name
          Select Case sNode
            ' Assigns through the setters, which never load, so parsing triggers no nested
            ' LoadConfigXML call.
            Case K_TBUniqueID : TB_UNIQUEID = xNode.InnerText
            Case K_FDLASTID : FD_LASTID = xNode.InnerText
            Case K_FDIDNAME : FD_IDNAME = xNode.InnerText
            Case K_FDIDFLDNAME : FD_IDFLDNAME = xNode.InnerText
            Case K_DBConn : DBConnString = xNode.InnerText
            Case K_DBProvider : DBFactory = xNode.InnerText
            Case K_ApDebug
              Try
                ' A non-numeric DEBUG value such as "yes" makes CInt throw, which leaves the level
                ' at 0 and logging off.
                DebugLevel = CInt(xNode.InnerText)
              Catch ex As Exception
                DebugLevel = 0
              End Try
            Case "LOGFILEPATH" : sLogFilePath = xNode.InnerText
          End Select
        Next
      End If
      If DebugLevel > 0 Then
        bInitiated = False
        If sLogFilePath.Trim <> "" Then
          ' bInitiated is passed to makeSureDirExist. If it is still False afterwards, or no
          ' LOGFILEPATH was given, the log goes to the application path.
          makeSureDirExist(sLogFilePath, bInitiated)
        End If
        If bInitiated = False Then
          sAppPath = getAppPath()
          sLogFilePath = sAppPath
        End If
        sLogFilePath = CStr(IIf(sLogFilePath.EndsWith(IO.Path.DirectorySeparatorChar), sLogFilePath, sLogFilePath & IO.Path.DirectorySeparatorChar))
        bInitiated = openLogFile("UID", sLogFilePath)
        If bInitiated Then
          write2Log("AppPath=" & sLogFilePath, False, -1L, True)
          write2Log("ApConfigUID.DebugLevel=" & CStr(DebugLevel), False, -1L, True)
        End If
      End If
      ' Reached only when the file parsed. The function returns True from here even if the log
      ' file could not be opened.
      bFirstTime = False
      bInitiated = True
    Catch ex As Exception
      ' A missing or malformed file lands here and returns False. bFirstTime stays True unless an
      ' FD_ getter cleared it, so DBFactory and DBConnString retry on their next read.
      bInitiated = False
    End Try
    Return bInitiated
  End Function

  ''' <summary>
  ''' Returns Nothing when no table matches or any step throws.
  ''' </summary>
  Public Shared Function OpenTableByName(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
          ByVal sName As String) As ESRI.ArcGIS.Geodatabase.ITable
    Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing
    Try
      Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = OpenDatasetByName(pWorkspace, sName, _
              ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable)
      pTable = CType(pDataset, ESRI.ArcGIS.Geodatabase.ITable)
    Catch ex As Exception
    End Try
    Return pTable
  End Function

  Public Shared Function OpenDatasetByName(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
          ByVal sName As String, _
          Optional ByVal DataType As ESRI.ArcGIS.Geodatabase.esriDatasetType = _
          ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable) As ESRI.ArcGIS.Geodatabase.IDataset
    Dim pDataset, pNewDataset As ESRI.ArcGIS.Geodatabase.IDataset
    pNewDataset = Nothing
    ' Matching ignores case and the spaces around sName, and accepts qualified names. For example,
    ' "apuniqueid" matches a dataset named "SDE.ApUniqueID" because its lowercase form ends with
    ' ".apuniqueid".
    sName = sName.ToLower.Trim
    Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDataset = _
            pWorkspace.Datasets(DataType)
    pDataset = pEnumDataset.Next
    Do Until pDataset Is Nothing
      Dim sDSName As String = pDataset.Name
      sDSName = sDSName.ToLower
      ' The first dataset in enumeration order that matches wins.
      If sDSName = sName Or sDSName.EndsWith("." & sName) Then
        pNewDataset = pDataset
        Exit Do
      End If
      pDataset = pEnumDataset.Next
    Loop
    ' Holds the matched dataset after Exit Do, or Nothing once every dataset has been enumerated.
    Return pDataset
  End Function

  Public Shared Function Try2OpenTable(ByVal pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal sTableName As String) As ESRI.ArcGIS.Geodatabase.ITable
    Try
      ' Any failure from OpenTable, such as a missing table, is turned into Nothing.
      Return pFeatureWorkspace.OpenTable(sTableName)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Shared Function LoadXML(Optional ByVal sXMLFile As String = "") As Integer
    Dim sAppPath As String = getAppPath()
    Dim iDebug As Integer = 0
    Dim bInitiated As Boolean = False
    Try
      Dim xDoc As New XmlDocument()
      ' An empty name, a nonexistent file and an unreadable file all fall back to
      ' ApUniqueIDConfig.xml in the application path.
      If sXMLFile = "" Then
        bInitiated = False
      Else
        If fileExist(sXMLFile) Then
          Try
            xDoc.Load(sXMLFile)
            bInitiated = True
          Catch ex As Exception
            bInitiated = False
          End Try
        Else
          bInitiated = False
        End If
      End If
      If bInitiated = False Then
        sAppPath = CStr(IIf(sAppPath.EndsWith(IO.Path.DirectorySeparatorChar), sAppPath, sAppPath & IO.Path.DirectorySeparatorChar))
        xDoc.Load(sAppPath & ConfigFileName)
      End If
      Dim xRoot As XmlNode = xDoc.DocumentElement
      ConfigNodeName = xRoot.Name
      mUniqueIDs = New UniqueIDs()
      For Each xNode As XmlNode In xRoot.ChildNodes
        ' Looks for the child element named after the UniqueIDs type, "UniqueIDs". If none exists,
        ' the new collection stays empty.
        If xNode.Name = mUniqueIDs.GetType.Name Then
          bInitiated = mUniqueIDs.LoadXMLNode(xNode)
          Exit For
        End If
      Next
    Catch ex As Exception
      ' Any exception, including a missing fallback file, replaces whatever was partly loaded with
      ' a fresh collection holding one HYDROID definition, added under its IDName.
      mUniqueIDs = New UniqueIDs()
      Dim mUniqueID As New UniqueID
      mUniqueID.Name = "HYDROID"
      mUniqueID.IDName = "HYDROID"
      mUniqueID.FieldName = "HYDROID"
      HashtableAddValue(mUniqueIDs, mUniqueID.IDName, mUniqueID, True)
    End Try
    ' Callers get the number of loaded definitions; the collection itself is read through
    ' htUniqueIDs.
    Return mUniqueIDs.Count
  End Function

End Class

' Shared configuration and helper layer for an ArcMap extension built on the ApFramework9 program
' manager. initConfig finds the ApProgWorkMgr, loads an XML configuration through it, and caches
' the resulting config node name per file in m_htConfigs. It also opens the log and fills the K_
' resource-key strings once per process. Most other members read the shared state it sets (m_App,
' m_ApProgMgr, m_utilsGen, ProgDebugLevel) through the apProgMgr, pApp, pMap and pDoc properties,
' so initConfig or a constructor must run first. The remaining helpers resolve ApLayers against
' the focused map, load missing layers from a chosen folder, apply .lyr renderers, wrap edit
' sessions, copy feature classes and tables, convert coordinate units, and move between MSXML and
' System.Xml nodes. Many helpers catch exceptions and answer Nothing, False, -1 or an error string
' instead of throwing.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ApFramework9

Partial Public Class ApConfig
    Inherits ApConfigG

    ''' <summary>
    ''' Output units understood by Meter2OtherUnit and getDatasetLinearUnitConv. The numeric values
    ''' only select a branch in Meter2OtherUnit's Select Case and carry no conversion meaning of
    ''' their own.
    ''' </summary>
    Public Enum OtherUnit
        Inch = 0
        Foot = 1
        Mile = 2
        Millimeter = 3
        Centimeter = 4
        Kilometer = 5
        Meter = 6
        AcreD = 7
    End Enum

    ''' <summary>
    ''' initConfig places this ProgID in a UID to find the framework's ApProgWorkMgr extension on
    ''' the hosting application. If it does not match the registered extension, FindExtensionByCLSID
    ''' yields no manager and the rest of initConfig fails.
    ''' </summary>
    Public Const K_ApFramework9PROGID As String = "ApFramework9.ApProgWorkMgr"
    ''' <summary>The log file heading the part's commands start their configuration with.</summary>
    Public Const modelName As String = "ApN"
    ''' <summary>
    ''' Sub-folder names appended to an application or document folder path. They already end in a
    ''' backslash, so callers concatenate a file name directly, as setApLayerRenders does with
    ''' "lyrfiles\" plus a layer alias plus lyrFileExt.
    ''' </summary>
    Public Const lyrFilePathWBS As String = "lyrfiles\"
    Public Const xlsFilePathWBS As String = "xlsFiles\"
    Public Const lyrFileExt As String = ".lyr"
    Public Const MetersPerAcreD As Double = 63.6155999489085
    Public Const K_BS As String = "\"
    Public Const K_FS As String = "/"
    ''' <summary>
    ''' initConfig compares the configuration's LOGFILE program parameter to this text with a
    ''' case-sensitive equality. Only an exact match turns logging off; any other value, including
    ''' an empty one, turns it on.
    ''' </summary>
    Public Const K_NOLOG As String = "NOLOG"
    Public Const C_HandledErr As String = "HANDLEDERR"
    ''' <summary>
    ''' Key under which CopyTable2FC leaves its last progress message in the caller's htParams
    ''' table.
    ''' </summary>
    Public Const C_RETURNMSG As String = "RETURNMSG"
    Public Const SDE_SERVER As String = "SERVER"
    Public Const SDE_INSTANCE As String = "INSTANCE"
    Public Const SDE_DATABASE As String = "DATABASE"
    Public Const SDE_USER As String = "USER"
    Public Const SDE_PASSWORD As String = "PASSWORD"
    Public Const SDE_VERSION As String = "VERSION"
    ''' <summary>
    ''' Keys of the two entries RangeDomain2Hashtable puts in its result table.
    ''' </summary>
    Public Const K_MAX As String = "MAX"
    Public Const K_MIN As String = "MIN"

    ''' <summary>
    ''' Shared scratch variables. ProgDebug, initConfig and CopyTable2FC write s, and loadLayers
    ''' writes i, so their contents are overwritten by whichever of these runs next and carry
    ''' nothing between calls.
    ''' </summary>
    Public Shared s As String
    Public Shared i As Integer
    Public Shared j As Integer

    ''' <summary>
    ''' The K_ names are filled once by iniConstants from the framework's resource strings when
    ''' initConfig first runs. Before that they are Nothing, so code that builds XML paths from them
    ''' depends on initConfig having run.
    ''' </summary>
    Public Shared K_Title As String
    Public Shared K_HelpTopic As String
    Public Shared K_MapName As String
    Public Shared K_DefaultLocation As String
    Public Shared K_Verify As String
    Public Shared K_VectorLocation As String
    Public Shared K_RasterLocation As String
    Public Shared K_TimeSeriesLocation As String
    Public Shared K_SchemaDatabaseLocation As String
    Public Shared K_DllPath As String
    Public Shared K_RootNodeName As String
    Public Shared K_TemplateView As String
    Public Shared K_ProgParams As String
    Public Shared K_MapViews As String
    Public Shared K_LayersNode As String
    Public Shared K_LayerNode As String
    Public Shared K_Fields As String
    Public Shared K_Field As String
    Public Shared K_ConfigNodeName As String
    Public Shared K_DefaultNodeName As String
    Public Shared K_ApFunctions As String
    Public Shared K_ApFunction As String
    Public Shared K_HelpFileName As String
    Public Shared K_TargetLocation As String
    Public Shared K_TargetDatasets As String
    Public Shared K_TagName As String
    Public Shared K_Name As String
    Public Shared K_Alias As String
    Public Shared K_Desc As String
    Public Shared K_LayerType As String
    Public Shared K_FeatureType As String
    Public Shared K_ShapeType As String
    Public Shared K_CanCreate As String
    Public Shared K_Type As String
    Public Shared K_FieldWidth As String
    Public Shared K_Decimals As String
    Public Shared K_AllowNull As String
    Public Shared K_Null As String
    Public Shared K_DomainName As String
    Public Shared K_SubtypeName As String
    Public Shared K_HasZ As String
    Public Shared K_HasM As String
    Public Shared K_Value As String
    Public Shared K_UserForm As String
    Public Shared K_UserFormdParams As String
    Public Shared K_AdditionalParams As String
    Public Shared K_Required As String
    Public Shared K_ForInput As String
    ''' <summary>
    ''' Built by iniConstants as the root, default node and program-parameter node names joined with
    ''' "/" and ending in "/".
    ''' </summary>
    Public Shared DefaultConfigPath As String

    Public Const K_S As String = "/"
    Public Const C_DATAPATH As String = "DATAPATH"

    ''' <summary>
    ''' Process-wide state shared by all instances and shared members. initConfig sets the manager,
    ''' utilities, load flag, log flag, node name and help file name; the pApp, pDoc, pMap and
    ''' Editor properties read from here.
    ''' </summary>
    Protected Shared m_utilsGen As ApFramework9.ApUtilsGen
    Protected Shared m_xmlLoaded As Boolean
    Protected Shared m_logFileOpened As Boolean
    Protected Shared m_ConfigNodeName As String
    Protected Shared m_HelpFileName As String
    Protected Shared m_editor As ESRI.ArcGIS.Editor.IEditor
    Protected Shared m_ApProgMgr As ApProgWorkMgr
    Protected Shared m_App As ESRI.ArcGIS.Framework.IApplication

    Private Const FeetPerMeter As Single = 3.281

    ''' <summary>
    ''' Creates every missing folder of Dirpath, as IMAGEHLP's MakeSureDirectoryPathExists does (the
    ''' text after the last separator is a file name); nonzero on success, 0 on failure.
    ''' </summary>
    Public Shared Function MakeSureDirectoryPathExists(ByVal Dirpath As String) As Long
        Try
            ' Backslashes become the platform separator first, then Left keeps everything up to
            ' and including the last separator. So "C:\data\out\run.log" creates "C:\data\out\"
            ' with any missing parents. A path with no separator leaves an empty string,
            ' CreateDirectory throws on it, and the function answers 0.
            Dirpath = Dirpath.Replace("\"c, IO.Path.DirectorySeparatorChar)
            IO.Directory.CreateDirectory(Left(Dirpath, InStrRev(Dirpath, IO.Path.DirectorySeparatorChar)))
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Default for whether to log; initConfig overwrites it with its bCreateLog argument before
    ''' reading the configuration.
    ''' </summary>
    Public Shared bCreateLogFile As Boolean = True
    Public Shared TB_UNIQUEID As String = "APUNIQUEID"
    Public Shared FD_LASTID As String = "LASTID"
    Public Shared FD_IDNAME As String = "IDNAME"
    Public Shared FDV_LASTID As Integer = 0
    Public Shared FDV_IDTYPE As Integer = 1
    Public Shared FDV_IDNAME As String = "HYDROID"
    Public Shared FDV_IDTYPE_OTHERs As Integer = 100
    Public Shared FDV_IDNAME_OTHERs As String = "OTHERS"
    Public Shared FDV_LASTID_OTHERs As Integer = 0
    Private Shared m_UserForm As String = "USERFORM"
    ''' <summary>
    ''' Folder last chosen in loadLayers' folder dialog. It stays empty until the first browse, when
    ''' the map document's folder is used instead.
    ''' </summary>
    Protected Shared lastPath As String = ""
    ''' <summary>
    ''' Maps a configuration file name to the configuration node name LoadXml returned for it.
    ''' initConfig adds to it and skips all work for a file whose recorded name is not empty;
    ''' configNodeName reads it.
    ''' </summary>
    Protected Shared m_htConfigs As Hashtable = New Hashtable
    ''' <summary>
    ''' Set after iniConstants runs, so the resource constants are read only once per process.
    ''' </summary>
    Public Shared bIniConst As Boolean = False

    Public Shared ReadOnly Property htConfigs() As Hashtable
        Get
            Return m_htConfigs
        End Get
    End Property

    ''' <summary>
    ''' Returns the factor that converts meters into the chosen unit, so a value in meters is
    ''' multiplied by it. 1000 m times the Foot factor 3.281 gives about 3281 ft, and times the
    ''' Kilometer factor 0.001 gives 1 km. An enum value outside the listed cases leaves dConv at 0,
    ''' which multiplies any length to zero.
    ''' </summary>
    Public Shared Function Meter2OtherUnit(ByVal nOtherUnit As OtherUnit) As Double
        Dim dConv As Double
        Select Case nOtherUnit
            Case OtherUnit.Inch
                dConv = 39.37199783325195
            Case OtherUnit.Foot
                dConv = 3.2809998989105225
            Case OtherUnit.Mile
                dConv = 0.000621401472017169
            Case OtherUnit.Kilometer
                dConv = 0.001
            Case OtherUnit.Millimeter
                dConv = 1000
            Case OtherUnit.Centimeter
                dConv = 100
            Case OtherUnit.Meter
                dConv = 1
            Case OtherUnit.AcreD
                ' This factor is the reciprocal of MetersPerAcreD, so multiplying meters by it
                ' matches dividing by MetersPerAcreD.
                dConv = 0.015719414747375305
        End Select
        Return dConv
    End Function

    ''' <summary>
    ''' With no file name the getter returns the current node name. With one, it looks the file up
    ''' in htConfigs and falls back to the current name when the file is unknown. It also stores the
    ''' result as the current name, so a later parameterless read returns the node of the last file
    ''' asked about. For example, asking for "a.xml" recorded as "NodeA" makes later
    ''' configNodeName() calls return "NodeA".
    ''' </summary>
    Public Shared Property configNodeName(Optional ByVal configurationFileName As String = "") As String
        Get
            Dim sName As String
            If Trim(configurationFileName) = "" Then
                sName = m_ConfigNodeName
            Else
                sName = HashtableGetString(htConfigs, configurationFileName, "")
                If sName = "" Then
                    sName = m_ConfigNodeName
                End If
                m_ConfigNodeName = sName
            End If
            Return sName
        End Get
        Set(ByVal Value As String)
            m_ConfigNodeName = Value
        End Set
    End Property

    ''' <summary>
    ''' With a manager and a node name, the level comes from the node's ProgDebug parameter when it
    ''' parses as an integer, otherwise from the K_WEBDEBUG parameter when that parses. If neither
    ''' parses, the previous level is kept, and any exception while reading sets the level to 31.
    ''' The level found is cached in ProgDebugLevel, which is what a call without a node name
    ''' returns.
    ''' </summary>
    Public Shared Property ProgDebug(Optional ByVal NodeName As String = "") As Integer
        Get
            If apProgMgr IsNot Nothing AndAlso NodeName <> "" Then
                Dim nLevel As Integer
                Try
                    s = apProgMgr.GetProgramParam(NodeName, "ProgDebug", "")
                    If Integer.TryParse(s, nLevel) Then
                        ProgDebugLevel = nLevel
                        Return ProgDebugLevel
                    End If
                    s = apProgMgr.GetProgramParam(NodeName, K_WEBDEBUG, "")
                    If Integer.TryParse(s, nLevel) Then
                        ProgDebugLevel = nLevel
                    End If
                Catch ex As Exception
                    ProgDebugLevel = 31
                End Try
            End If
            Return ProgDebugLevel
        End Get
        Set(ByVal Value As Integer)
            ' The setter also copies the level to the manager as a Short, so with a manager
            ' present a value above 32767 throws an overflow.
            ProgDebugLevel = Value
            If apProgMgr IsNot Nothing Then
                apProgMgr.iProgDebug = CShort(ProgDebugLevel)
            End If
        End Set
    End Property

    Public Shared Property apProgMgr() As ApProgWorkMgr
        Get
            Return m_ApProgMgr
        End Get
        Set(ByVal value As ApProgWorkMgr)
            m_ApProgMgr = value
        End Set
    End Property

    Public Shared ReadOnly Property apUtilsGen() As ApFramework9.ApUtilsGen
        Get
            Return m_utilsGen
        End Get
    End Property

    ''' <summary>
    ''' Computed lazily: an empty m_AppPath is filled from getAppPath on the first read, and
    ''' assigning "" forces the next read to recompute it.
    ''' </summary>
    Public Shared Property appPath() As String
        Get
            If m_AppPath = "" Then
                m_AppPath = getAppPath()
            End If
            Return m_AppPath
        End Get
        Set(ByVal value As String)
            m_AppPath = value
        End Set
    End Property

    Public Shared Property pApp() As ESRI.ArcGIS.Framework.IApplication
        Get
            ' When no application was set, the manager's own application is adopted once and kept
            ' in m_App, which pDoc and pMap read directly.
            If m_App Is Nothing AndAlso m_ApProgMgr IsNot Nothing Then
                m_App = m_ApProgMgr.pApp
            End If
            Return m_App
        End Get
        Set(ByVal value As ESRI.ArcGIS.Framework.IApplication)
            Try
                m_App = value
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Shared ReadOnly Property pMap() As IMap
        Get
            ' pDoc casts m_App.Document without going through pApp. So pMap and pDoc need m_App
            ' set by a constructor, the pApp setter or an earlier pApp read; with m_App Nothing
            ' they throw.
            Return pDoc.FocusMap
        End Get
    End Property

    Public Shared ReadOnly Property pDoc() As IMxDocument
        Get
            Return CType(m_App.Document, IMxDocument)
        End Get
    End Property

    ''' <summary>
    ''' Reports m_xmlLoaded, which the second constructor sets from initConfig's result and
    ''' initConfig clears before loading a file it has not seen.
    ''' </summary>
    Public Shared ReadOnly Property xmlFileRead() As Boolean
        Get
            Return m_xmlLoaded
        End Get
    End Property

    ''' <summary>
    ''' Help file name read from the configuration by initConfig, with a .HLP ending already
    ''' switched to .CHM.
    ''' </summary>
    Public Shared ReadOnly Property helpFileName() As String
        Get
            Return m_HelpFileName
        End Get
    End Property

    Public Shared Property Editor() As ESRI.ArcGIS.Editor.IEditor
        Get
            ' The editor extension is found once through its ProgID string on pApp and cached.
            ' Later calls reuse it until the setter replaces it, so after an application change
            ' Editor must be reset to Nothing to be looked up again.
            If m_editor Is Nothing Then
                Dim pUID As UID = New UID
                pUID.Value = "esriCore.editor"
                m_editor = pApp.FindExtensionByCLSID(pUID)
                pUID = Nothing
            End If
            Return m_editor
        End Get
        Set(ByVal value As ESRI.ArcGIS.Editor.IEditor)
            m_editor = value
        End Set
    End Property

    ''' <summary>
    ''' Packs the title, help file, help topic, verify flag, map name and config node name into a
    ''' dCollection keyed by the framework's resource strings, then asks the manager to resolve the
    ''' layers. On success it returns Nothing and apLayers holds the resolved collection. When the
    ''' framework returns no layers, the result's second slot is read as an ApError whose
    ''' description becomes the returned exception; without one, the exception has an empty message.
    ''' </summary>
    Public Shared Function findLayers(ByRef apLayers As ApFramework9.ApLayers, ByVal sTitle As String, ByVal sHelpTopic As String, ByVal iVerify As Integer, ByVal sHelpFileName As String, _
                    Optional ByVal iDebug As Integer = 0, Optional ByVal sMapName As String = "", Optional ByVal sConfigNodeName As String = "") As System.ApplicationException
        Dim appErr As System.ApplicationException = Nothing
        Dim dParams As dCollection = New dCollection
        Dim dResult As dCollection
        Dim pErr As ApError
        Try
            If sMapName = "" Then
                ' An empty map name is replaced by the framework's element name for the focused
                ' map, which needs m_App set.
                sMapName = apProgMgr.GetElementName(pMap)
            End If
            dParams.Add(sTitle, apProgMgr.GetResString(ApKeyConstants.apResTitle))
            dParams.Add(sHelpFileName, apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            dParams.Add(sHelpTopic, apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            dParams.Add(iVerify, apProgMgr.GetResString(ApKeyConstants.apResVerify))
            dParams.Add(sMapName, apProgMgr.GetResString(ApKeyConstants.apResMapName))
            dParams.Add(sConfigNodeName, apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))
            dResult = apProgMgr.GetApLayersByCollection(apLayers, dParams)
            ' The returned collection replaces whatever the caller passed in apLayers, even with
            ' Nothing.
            apLayers = dResult.GetValue(0)
            If apLayers Is Nothing Then
                pErr = dResult.GetValue(1)
                If pErr IsNot Nothing Then
                    Return New System.ApplicationException(pErr.Description)
                End If
                Return New System.ApplicationException("")
            End If
            ' Or evaluates both sides. The modal list of found layers appears when the framework's
            ' debug level is exactly 1 or the caller passed any nonzero iDebug.
            If apProgMgr.iProgDebug = 1 Or iDebug <> 0 Then
                apProgMgr.ShowMsgBox(apLayers.toString(""), apLayers.Count & " returned.", Nothing, VBRUN.FormShowConstants.vbModal)
            End If
        Catch ex As Exception
            ' An ApplicationException is returned as it is; any other exception is wrapped with
            ' its message, so callers always get one exception type back.
            appErr = If(TryCast(ex, System.ApplicationException), New System.ApplicationException(ex.Message, ex))
            If iDebug <> 0 Then
                ShowMsg(ex.ToString & ", " & ex.Source, MsgBoxStyle.OkOnly, "WBDConfig.findLayers", False, -1)
            End If
        End Try
        Return appErr
    End Function

    ''' <summary>
    ''' Checks entries in order and stops at the first problem. An entry with no map layer but a
    ''' table counts as fine; one with neither, or whose layer is not Valid, sets False and adds its
    ''' name to sMsg. sMsg is appended to, not replaced: a caller's "x" becomes "xapLayers.count=0."
    ''' for an empty collection.
    ''' </summary>
    Public Shared Function allLayersOk(ByVal apLayers As ApFramework9.ApLayers, Optional ByRef sMsg As String = "") As Boolean
        Dim cApLayer As ApLayer
        Dim bOk As Boolean = True
        If apLayers Is Nothing Then
            sMsg = sMsg & "apLayers is nothing."
            bOk = False
        ElseIf apLayers.Count = 0 Then
            sMsg = sMsg & "apLayers.count=0."
            bOk = False
        Else
            For Each cApLayer In apLayers
                Dim pLayer As ILayer = cApLayer.pLayer
                If pLayer Is Nothing Then
                    Dim pTable As ITable = cApLayer.pTable
                    If pTable IsNot Nothing Then Continue For
                    sMsg = sMsg & " " & cApLayer.Name & "'s pLayer/pTable is nothing."
                    bOk = False
                    Exit For
                End If
                If Not pLayer.Valid Then
                    sMsg = sMsg & " " & cApLayer.Name & "'s pLayer is not valid."
                    bOk = False
                    Exit For
                End If
            Next
        End If
        Return bOk
    End Function

    ''' <summary>
    ''' Loads a configuration once per file name and sets up the shared state other members rely on.
    ''' For a file not yet recorded in m_htConfigs, it resolves the manager, loads the XML and
    ''' records the node name. It then reads the help file and logging parameters, opens the log and
    ''' reads the resource constants. A file already recorded returns True with nothing redone; the
    ''' result is False when no node name was resolved or any step throws.
    ''' </summary>
    Public Shared Function initConfig(ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "Ap", _
                    Optional ByVal iDebug As Integer = 0, Optional ByVal LogFilePath As String = "") As Boolean
        Dim tick0 As Long = Date.Now().Ticks
        initConfig = True
        Dim sNodeName As String, sAppPath As String
        Dim pUID As UID
        Try
            sNodeName = CStr(HashtableGetValue(m_htConfigs, configFileName, "", True))
            If sNodeName = "" Then
                ' This branch only runs for an unrecorded file, so sNodeName is empty here and
                ' m_xmlLoaded is set False, letting the block below run.
                m_xmlLoaded = Not (sNodeName = "")
                If Not m_xmlLoaded Then
                    ProgDebugLevel = iDebug
                    bCreateLogFile = bCreateLog
                    sAppPath = m_AppPath
                    If m_AppPath = "" Then
                        sAppPath = getAppPath()
                    End If
                    ' m_AppPath gets a trailing separator when it has none. sAppPath then takes
                    ' that value and is written back to m_AppPath after the manager is obtained,
                    ' since LoadXml below prefixes the file name with it.
                    m_AppPath = IIf(Right(m_AppPath, 1) = IO.Path.DirectorySeparatorChar, m_AppPath, m_AppPath & IO.Path.DirectorySeparatorChar)
                    sAppPath = m_AppPath
                    pUID = New UID
                    pUID.Value = K_ApFramework9PROGID
                    ' With a hosting application, the manager is the extension registered there.
                    ' Without one, a new ApProgWorkMgr is created only when none exists yet, so a
                    ' manager set earlier is reused. If the lookup finds nothing, reading pUtils
                    ' on Nothing throws and the function answers False.
                    If m_App IsNot Nothing Then
                        m_ApProgMgr = m_App.FindExtensionByCLSID(pUID)
                    ElseIf m_ApProgMgr Is Nothing Then
                        m_ApProgMgr = New ApProgWorkMgr
                    End If
                    m_utilsGen = m_ApProgMgr.pUtils
                    m_AppPath = sAppPath
                    If m_ApProgMgr IsNot Nothing Then
                        ' LoadXml returns the configuration node name. When that is empty or the
                        ' framework's default node name, the file is retried under the folder
                        ' getAppPath reports.
                        configNodeName = m_ApProgMgr.LoadXml(m_AppPath & configFileName)
                        If configNodeName = m_ApProgMgr.GetResString(ApKeyConstants.apResDefaultNodeName) Or configNodeName = "" Then
                            m_AppPath = ""
                            m_AppPath = getAppPath()
                            configNodeName = m_ApProgMgr.LoadXml(m_AppPath & configFileName)
                        End If
                        ' Records the node name so the next initConfig for this file goes straight
                        ' to returning True.
                        HashtableAddValue(m_htConfigs, configFileName, configNodeName, False)
                        m_HelpFileName = m_ApProgMgr.GetHelpFileName(m_ConfigNodeName)
                        ' A help file ending in .HLP is switched to the .CHM extension, matching
                        ' case-insensitively: "Hydro.hlp" becomes "Hydro.CHM".
                        If Right(Trim(UCase(m_HelpFileName)), 4) = ".HLP" Then
                            m_HelpFileName = Replace(m_HelpFileName, ".HLP", ".CHM", 1, -1, CompareMethod.Text)
                        End If
                        Try
                            ' The configuration decides logging and overrides the caller's
                            ' bCreateLog. LOGFILE equal to K_NOLOG turns it off and anything else
                            ' turns it on; a failure reading parameters also turns it on.
                            s = m_ApProgMgr.GetProgramParam(configNodeName, K_LOGFILE, "")
                            If s = K_NOLOG Then
                                bCreateLog = False
                            Else
                                bCreateLog = True
                            End If
                            ' A numeric K_WEBDEBUG parameter replaces the iDebug level set above.
                            s = m_ApProgMgr.GetProgramParam(configNodeName, K_WEBDEBUG, "")
                            If IsNumeric(s) Then
                                ProgDebugLevel = CInt(s)
                            End If
                        Catch ex As Exception
                            bCreateLog = True
                        End Try
                        ' True only when a configuration node name was resolved; the second
                        ' constructor stores this result as m_xmlLoaded.
                        initConfig = Not (m_ConfigNodeName = "")
                    End If
                    ' The log file is opened once per process; later calls with logging on reuse
                    ' it.
                    If Not m_logFileOpened And bCreateLog Then
                        m_logFileOpened = openLogFile(LogFileHd, LogFilePath, True)
                    End If
                    If Not bIniConst Then
                        iniConstants()
                        bIniConst = True
                    End If
                    If bCreateLog Then
                        write2Log("In ApConfig.init ConfigNodeName=" & configNodeName)
                        write2Log("In ApConfig.init DebugLevel=" & ProgDebugLevel)
                        write2Log("XMLFileLocation: " & m_AppPath & configFileName)
                    End If
                    ' Bit 1 of iDebug writes the time elapsed since tick0 once the log is open:
                    ' iDebug 3 logs it and iDebug 2 does not.
                    If (iDebug And 1) = 1 AndAlso m_logFileOpened Then
                        write2Log("ApConfig.iniConifg", True, tick0)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception leaves the result False.
            initConfig = False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Only records the application and loads no configuration, so callers must run initConfig
    ''' before using members that need the manager.
    ''' </summary>
    Public Sub New(ByVal pApp As ESRI.ArcGIS.Framework.IApplication)
        MyBase.New()
        If pApp IsNot Nothing Then m_App = pApp
    End Sub

    Public Sub New(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "Ap", Optional ByVal LogFilePath As String = "")
        MyBase.New()
        If pApp IsNot Nothing Then m_App = pApp
        ' m_xmlLoaded is shared, so the configuration is loaded by the first instance that
        ' succeeds. Later instances skip loading even when given another file name. The debug
        ' level passed is always 0.
        If m_xmlLoaded = False Then
            m_xmlLoaded = ApConfig.initConfig(configFileName, bCreateLog, LogFileHd, 0, LogFilePath)
        End If
    End Sub

    Public Shared Sub copyLayerFiles(Optional ByVal srcLocation As String = "", Optional ByVal targetLocation As String = "", Optional ByVal pattern As String = "", Optional ByVal bOverwrite As Boolean = False)

        ' By default, files are copied from the application's lyrFiles folder to a lyrFiles folder
        ' beside the current map document.
        If srcLocation = "" Then
            srcLocation = getAppPath() & "lyrFiles\"
        End If
        If targetLocation = "" Then
            targetLocation = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) & "lyrFiles\"
        End If
        copyFiles(srcLocation, targetLocation, "*.*", False)

    End Sub

    Public Function getMXDPath() As String
        Return apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
    End Function

    ''' <summary>
    ''' Copies files matching pattern from srcLocation into targetLocation, making sure the target
    ''' folder exists first. Without overwrite, files already at the target are skipped: with a.lyr
    ''' already there, only b.lyr of a.lyr and b.lyr is copied. A missing source folder copies
    ''' nothing, and the first exception is logged and ends the remaining copies.
    ''' </summary>
    Public Shared Sub copyFiles(ByVal srcLocation As String, ByVal targetLocation As String, Optional ByVal pattern As String = "*.*", Optional ByVal bOverwrite As Boolean = False)
        Dim bCreated As Boolean
        Dim dirInfo As System.IO.DirectoryInfo
        Dim fileInfo As System.IO.FileInfo, fileArray() As System.IO.FileInfo
        Dim nCnt As Integer, i As Integer
        Dim bOkay As Boolean
        Try
            Call ApConfig.makeSureDirExist(targetLocation, bCreated)

            '-- add back the backslash
            targetLocation = IIf(Right(targetLocation, 1) = "\", targetLocation, targetLocation & "\")
            ' When makeSureDirExist reports bCreated False, overwriting is forced, so existing
            ' target files are replaced.
            If Not bCreated Then bOverwrite = True

            dirInfo = New System.IO.DirectoryInfo(srcLocation)
            If dirInfo.Exists Then
                ' An empty pattern means all files.
                If pattern = "" Then pattern = "*.*"
                fileArray = dirInfo.GetFiles(pattern)
                nCnt = fileArray.Length
                If nCnt > 0 Then
                    For i = 0 To nCnt - 1
                        fileInfo = fileArray(i)
                        If bOverwrite Then
                            bOkay = True
                        Else
                            If ApConfig.fileExist(targetLocation & fileInfo.Name) Then
                                bOkay = False
                            Else
                                bOkay = True
                            End If
                        End If
                        If bOkay Then fileInfo.CopyTo(targetLocation & fileInfo.Name, bOverwrite)
                    Next
                End If
            End If

        Catch ex As Exception
            write2Log("Apconfig.copyFiles. " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' For each entry with a map layer, picks a layer file by trying Alias, Name and TagName plus
    ''' ".lyr", first in layerFilesPath and then in the application's lyrfiles folder, and takes the
    ''' first that exists. If none exists, the last candidate (TagName in the application folder) is
    ''' still passed on, and setLayerRenderer retries its file name under alternatePath. An
    ''' exception ends the loop silently.
    ''' </summary>
    Public Shared Sub setApLayerRenders(ByVal apLayers As ApFramework9.ApLayers, Optional ByVal layerFilesPath As String = "", Optional ByVal alternatePath As String = "")
        Dim apl As ApLayer, bRet As Boolean, lFileName As String
        Dim aPath As String
        Try
            aPath = getAppPath() & ApConfig.lyrFilePathWBS
            If layerFilesPath = "" Then
                layerFilesPath = aPath
            Else
                ' A layerFilesPath that does not exist is replaced by the application's lyrfiles
                ' folder, which is created if needed.
                If Not dirExist(layerFilesPath) Then
                    layerFilesPath = getAppPath() & ApConfig.lyrFilePathWBS
                    ApConfig.makeSureDirExist(layerFilesPath, bRet)
                End If
            End If
            For Each apl In apLayers
                If apl.pLayer IsNot Nothing Then
                    lFileName = layerFilesPath & apl.Alias & ApConfig.lyrFileExt
                    If Not fileExist(lFileName) Then
                        lFileName = layerFilesPath & apl.Name & ApConfig.lyrFileExt
                        If Not fileExist(lFileName) Then
                            lFileName = layerFilesPath & apl.TagName & ApConfig.lyrFileExt
                            If Not fileExist(lFileName) Then
                                lFileName = aPath & apl.Alias & ApConfig.lyrFileExt
                                If Not fileExist(lFileName) Then
                                    lFileName = aPath & apl.Name & ApConfig.lyrFileExt
                                    If Not fileExist(lFileName) Then
                                        lFileName = aPath & apl.TagName & ApConfig.lyrFileExt
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ApConfig.setLayerRenderer(apl.pLayer, lFileName, Nothing, alternatePath)

                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Without a layerFile, the file is located, falling back to the same file name in
    ''' alternatePath, and read when it exists. Only the first annotation class of each layer is
    ''' read.
    ''' </summary>
    Public Shared Function setLayerRenderer(ByVal pLayerIn As ILayer, ByVal fullFileName As String, Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        ' Copies symbology from a layer file onto pLayerIn when it is a feature layer. It copies
        ' the renderer, the first label class's where clause, expression and symbol, the display
        ' field and whether labels show. The target's first annotation class is renamed "Default".
        ' Failures inside the copy are logged.
        Dim bRet As Boolean, bOkay As Boolean, pGLayer As IGeoFeatureLayer, nFields As Integer
        Dim pGFileLayer As IGeoFeatureLayer, pRenderer As IFeatureRenderer
        Dim pUnqRen As IUniqueValueRenderer, sName As String, sPrevFileName As String = ""

        Try
            If layerFile Is Nothing Then
                bOkay = fileExist(fullFileName)
                If Not bOkay AndAlso dirExist(alternatePath) Then
                    alternatePath = IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\")
                    ' On fallback, fullFileName becomes the file's name under alternatePath
                    ' whether or not it exists there; bOkay alone decides whether it is opened.
                    sName = getFileName(fullFileName, sPrevFileName, "", "")
                    bOkay = fileExist(alternatePath & sName)
                    fullFileName = alternatePath & sName
                End If
                If bOkay Then
                    layerFile = New GxLayer
                    CType(layerFile, IGxFile).Path = fullFileName
                End If
            End If
            If layerFile IsNot Nothing Then
                Try
                    If TypeOf pLayerIn Is FeatureLayer Then
                        pGLayer = pLayerIn
                        pGFileLayer = layerFile.Layer
                        ' An invalid target layer leaves the inner Try at once, so nothing is
                        ' copied.
                        If pGLayer.Valid = False Then Exit Try
                        pRenderer = pGFileLayer.Renderer

                        ' A unique-value renderer is copied only when the last of its value fields
                        ' exists in the target's feature class. A renderer keyed on a field the
                        ' target lacks leaves the target's renderer unchanged, while other
                        ' renderer types are copied unconditionally.
                        If TypeOf pRenderer Is UniqueValueRenderer Then
                            '-- make sure the renderer field does exist in the layer
                            pUnqRen = pRenderer
                            nFields = pUnqRen.FieldCount()
                            If nFields > 0 Then
                                If pGLayer.FeatureClass.FindField(pUnqRen.Field(nFields - 1)) >= 0 Then
                                    pGLayer.Renderer = pGFileLayer.Renderer
                                End If
                            End If
                        Else
                            pGLayer.Renderer = pGFileLayer.Renderer
                        End If

                        Dim avPropColl As IAnnotateLayerPropertiesCollection, value As IAnnotateLayerProperties
                        Dim apPropColl As IAnnotateLayerPropertiesCollection, prop As IAnnotateLayerProperties
                        Dim pLabelEngine As ILabelEngineLayerProperties
                        Dim pLabelEngineFileLayer As ILabelEngineLayerProperties
                        avPropColl = pGFileLayer.AnnotationProperties
                        apPropColl = pGLayer.AnnotationProperties
                        ' QueryItem(0) reads only the first label class of each layer, so further
                        ' classes are neither read nor matched.
                        avPropColl.QueryItem(0, value, Nothing, Nothing)
                        apPropColl.QueryItem(0, prop, Nothing, Nothing)

                        '-- potential issue
                        prop.Class = "Default"
                        prop.WhereClause = value.WhereClause

                        'Set QI's for Label Engine Layer Properties
                        pLabelEngineFileLayer = value
                        pLabelEngine = prop
                        pLabelEngine.Expression = pLabelEngineFileLayer.Expression
                        pLabelEngine.Symbol = pLabelEngineFileLayer.Symbol
                        pGLayer.DisplayField = pGFileLayer.DisplayField
                        pGLayer.DisplayAnnotation = pGFileLayer.DisplayAnnotation
                    Else
                        pGFileLayer.Renderer = pGFileLayer.Renderer

                    End If
                Catch ex As Exception
                    write2Log("ApConfig.setLayerRenderer: " & ex.ToString)
                    bRet = False
                End Try
            End If
            bRet = True
        Catch ex As Exception
            write2Log("ApConfig.setLayerRenderer: " & ex.ToString)
            bRet = False
        End Try
        Return bRet

    End Function

    ''' <summary>
    ''' Opens a coverage workspace folder and returns it as IWorkspace; any failure answers Nothing.
    ''' </summary>
    Public Function openAIWorkspace(ByVal sPath As String) As IWorkspace
        Dim pWSF As IWorkspaceFactory, pFWorkspace As IFeatureWorkspace
        Try
            pWSF = New ArcInfoWorkspaceFactory
            pFWorkspace = pWSF.OpenFromFile(sPath, 0)
        Catch ex As Exception
        End Try
        Return pFWorkspace
    End Function


    'Opens an ArcInfo coverage Feature Class
    '<sCoverName> Coverage Name
    '<sPath> Location to coverage
    '<sType> "polygon","polyline","point" <empty = "point">
    '<sCovFCName> Feature Class in coverage to be opened

    'Returns IFeatureClass object if successful, otherwise nothing
    Public Function openAICoverage(ByVal sCoverName As String, ByVal sPath As String, ByVal sType As String, ByVal sCovFCName As String, Optional ByVal pWorkspace As IFeatureWorkspace = Nothing) As IFeatureClass
        '---------------------------------------------------------------------------
        'Status: Implemented COM
        '--------------------------------------------------------------------------
        Dim pAIFeatureWorkspace As IFeatureWorkspace, pAIFeatureClass As IFeatureClass, pAIFeatureDataset As IFeatureDataset, _
            pEnumDataset As IEnumDataset
        Dim pFeatureClass As IFeatureClass
        '---------------------------------------------------------------------------
        Try
            ' A passed workspace takes precedence; sPath is only used to open one when none is
            ' given. With neither, the search is skipped and Nothing is returned.
            If pWorkspace Is Nothing AndAlso sPath <> "" Then
                pAIFeatureWorkspace = openAIWorkspace(sPath)
            Else
                pAIFeatureWorkspace = pWorkspace
            End If
            If pAIFeatureWorkspace IsNot Nothing Then
                pAIFeatureDataset = pAIFeatureWorkspace.OpenFeatureDataset(sCoverName)
                ' When a class name is given, the coverage's subsets are first scanned for an
                ' alias equal to it ignoring case, so "arc" matches "ARC".
                If sCovFCName <> "" Then  'Get subtype which is asked for and return it
                    sCovFCName = UCase(sCovFCName)
                    pEnumDataset = pAIFeatureDataset.Subsets
                    pAIFeatureClass = pEnumDataset.Next
                    Do While Not (pAIFeatureClass Is Nothing)
                        If sCovFCName = UCase(pAIFeatureClass.AliasName) Then
                            pFeatureClass = pAIFeatureClass
                            Exit Do
                        End If
                        pAIFeatureClass = pEnumDataset.Next
                    Loop
                End If

                ' Without a named match, the class is chosen by type. An empty sType becomes
                ' "point" and is compared in lower case to each alias. Reset is needed because the
                ' first scan may have used up the enumeration; when no name was given, the
                ' enumeration is fetched here.
                If pFeatureClass Is Nothing Then
                    If sType = "" Then sType = "point"
                    sType = LCase(Trim(sType))
                    'iterate through the enum dataset for a featureclass of that type
                    If pEnumDataset Is Nothing Then pEnumDataset = pAIFeatureDataset.Subsets
                    pEnumDataset.Reset()
                    pAIFeatureClass = pEnumDataset.Next
                    Do While Not (pAIFeatureClass Is Nothing)
                        If sType = LCase(pAIFeatureClass.AliasName) Then
                            pFeatureClass = pAIFeatureClass
                            Exit Do
                        End If
                        pAIFeatureClass = pEnumDataset.Next
                    Loop
                End If
            End If

        Catch ex As Exception
        End Try
        Return pFeatureClass
    End Function 'openAICoverage 

    ''' <summary>
    ''' Maps a geometry type to the coverage class alias openAICoverage expects: line-like types
    ''' give "arc", area-like types and bags give "polygon", and points and multipoints give
    ''' "point". Any other type returns Nothing, which openAICoverage treats as empty and so
    ''' searches for "point".
    ''' </summary>
    Public Function getTypeName(ByVal geomType As esriGeometryType) As String
        Dim sType As String, nType As Integer
        nType = geomType
        Select Case nType
            Case esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPath, esriGeometryType.esriGeometryLine, esriGeometryType.esriGeometryCircularArc, esriGeometryType.esriGeometryBezier3Curve, esriGeometryType.esriGeometryEllipticArc, esriGeometryType.esriGeometryRay
                sType = "arc"
            Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryEnvelope, esriGeometryType.esriGeometryBag
                sType = "polygon"
            Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                sType = "point"
        End Select
        Return sType
    End Function

    ''' <summary>
    ''' For workspaces that are neither file-system nor local database, an edit session already
    ''' running returns True untouched. Otherwise pFC's feature dataset, or pFC itself when it has
    ''' none, is registered as versioned before editing starts. For file-system and local
    ''' workspaces, editing starts only when none is running. Both paths start an operation right
    ''' after the session so stopEditor can close it; Editor needs pApp.
    ''' </summary>
    Public Shared Function startEditor(ByRef pWorkspace As IWorkspace, Optional ByVal pFC As IFeatureClass = Nothing) As Boolean
        'Status: Implemented COM
        Dim bRet As Boolean = True

        Try
            'Check if the workspace is a remote (SDE) database
            If (pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace) And (pWorkspace.Type <> esriWorkspaceType.esriLocalDatabaseWorkspace) Then

                If Not (ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing) Then Return bRet

                If pFC IsNot Nothing Then
                    Dim pFDS As IFeatureDataset
                    pFDS = pFC.FeatureDataset
                    If (pFDS Is Nothing) Then
                        apProgMgr.pUtils.Try2RegisterAsVersioned(pFC, True)
                    Else
                        apProgMgr.pUtils.Try2RegisterAsVersioned(pFDS, True)
                    End If
                End If

                ApConfig.Editor.StartEditing(pWorkspace)
                ApConfig.Editor.StartOperation()

            Else

                If ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then

                    ApConfig.Editor.StartEditing(pWorkspace)
                    ApConfig.Editor.StartOperation()

                End If

            End If
        Catch ex As Exception
            write2Log("startEditor: " & ex.ToString, True)
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' File-system workspaces are left alone, and only an active session is ended. The open
    ''' operation is stopped under sMsg first, then the session stops saving or discarding per
    ''' bSave. Exceptions answer False.
    ''' </summary>
    Public Shared Function stopEditor(ByRef pWorkspace As IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String) As Boolean
        Dim bRet As Boolean = True

        Try
            If Not (pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace) Then
                If ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    ApConfig.Editor.StopOperation(sMsg)
                    ApConfig.Editor.StopEditing(bSave)
                End If
            End If
        Catch ex As Exception
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Looks up the command with the fixed UID in the document's command bars and executes it. If
    ''' the command is not found, pCmd is Nothing and Execute throws to the caller, as there is no
    ''' handler here.
    ''' </summary>
    Public Sub zoom2Selected()
        Dim pdoc As IDocument, pCmd As ICommandItem, pUID As UID
        pdoc = apProgMgr.pApp.Document

        pUID = New UID
        pUID.Value = "{AB073B49-DE5E-11D1-AA80-00C04FA37860}"
        pCmd = pdoc.CommandBars.Find(pUID, False, False)
        pCmd.Execute()
    End Sub

    ''' <summary>
    ''' Finds the size of one coordinate unit of the dataset (meters per linear unit, or the angular
    ''' unit's conversion factor), then converts it to eOutUnit. A projected dataset in feet has
    ''' MetersPerUnit 0.3048, so eOutUnit Meter gives 0.3048 and Kilometer gives 0.0003048. zFactor
    ''' is the Z unit's factor over the XY factor: Z in meters over XY in feet gives 1/0.3048, about
    ''' 3.281. An unknown or missing XY unit returns False with dMapUnit2OutUnit 1 and a message.
    ''' </summary>
    Public Shared Function getDatasetLinearUnitConv(ByRef pDataset As IGeoDataset, ByRef eOutUnit As OtherUnit, ByRef dMapUnit2OutUnit As Double, Optional ByRef zFactor As Double = 1, Optional ByRef sMsg As String = "", Optional ByRef sZUnitMsg As String = "") As Boolean
        Dim dColl As dCollection, nDataType As Integer = 0

        zFactor = 1
        dMapUnit2OutUnit = 1
        getDatasetLinearUnitConv = True
        sMsg = ""
        sZUnitMsg = ""
        dMapUnit2OutUnit = -1

        Dim pSpRef As ISpatialReference
        Dim pPrjSpRef As IProjectedCoordinateSystem
        Dim pGeoSpRef As IGeographicCoordinateSystem
        Dim pLinearUnit As ILinearUnit
        Dim pAngularUnit As IAngularUnit
        Try
            If pDataset IsNot Nothing Then
                pSpRef = pDataset.SpatialReference()
                dMapUnit2OutUnit = -1
                If pSpRef IsNot Nothing Then
                    ' Select Case True runs the first case whose test is True; Or evaluates every
                    ' TypeOf test in a case.
                    Select Case True
                        Case TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Or _
                             TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem2 Or _
                             TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem3
                            pPrjSpRef = pSpRef
                            pLinearUnit = pPrjSpRef.CoordinateUnit
                            If pLinearUnit IsNot Nothing Then
                                dMapUnit2OutUnit = pLinearUnit.MetersPerUnit
                            End If

                        Case TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Or _
                             TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem2
                            pGeoSpRef = pSpRef
                            pAngularUnit = pGeoSpRef.CoordinateUnit
                            If pAngularUnit IsNot Nothing Then
                                dMapUnit2OutUnit = pAngularUnit.ConversionFactor()
                            End If

                        ' An unknown coordinate system keeps the -1 marker, which the check below
                        ' turns into a failure.
                        Case TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IUnknownCoordinateSystem
                            dMapUnit2OutUnit = -1
                    End Select

                    '-- get the z-unit; if not set, the XY unit is used as Z-unit
                    pLinearUnit = pSpRef.ZCoordinateUnit
                    If pLinearUnit Is Nothing Then
                        zFactor = 1
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        zFactor = pLinearUnit.ConversionFactor() / Math.Abs(dMapUnit2OutUnit)
                    End If
                    '--- end getting z-factor

                End If
                If dMapUnit2OutUnit = -1 Then
                    If sMsg = "" Then
                        sMsg = "XY coordinate unit is not set "
                    Else
                        sMsg = sMsg & vbCrLf & "XY coordinate unit is not set "
                    End If
                    ' The -1 marker is replaced by 1 before returning False, so callers that
                    ' ignore the result still multiply by a neutral factor.
                    dMapUnit2OutUnit = 1    'don't want to return a zero value
                    Return False
                End If
            End If
            getDatasetLinearUnitConv = True
            dMapUnit2OutUnit = dMapUnit2OutUnit * Meter2OtherUnit(eOutUnit)

        Catch ex As Exception
            write2Log("getDatasetLinearUnitConv " & ex.ToString)
            Return False
        Finally
            dColl = Nothing
            pSpRef = Nothing
            pPrjSpRef = Nothing
            pGeoSpRef = Nothing
            pLinearUnit = Nothing
            pAngularUnit = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Does nothing until m_App is set; otherwise clears the focused map's selection.
    ''' </summary>
    Public Shared Sub clearSelection()
        Dim pMap As IMap, pMxDoc As IMxDocument
        If m_App IsNot Nothing Then
            pMxDoc = m_App.Document
            pMap = pMxDoc.FocusMap
            pMap.ClearSelection()
        End If
    End Sub

    'Refreshes Display of Map's graphics and TOC
    '<bMapRefresh> default = TRUE; if either map or TOC needs to be refreshed, set FALSE
    '<bTOCRefresh> default = TRUE; if either map or TOC needs to be refreshed, set FALSE
    Public Shared Sub refreshMap(Optional ByVal bMapRefresh As Boolean = True, Optional ByVal bTOCRefresh As Boolean = True)
        'Status: Implemented COM
        Dim pActView As IActiveView

        ' The map is redrawn through its IActiveView and the table of contents through the
        ' document; each flag skips its own half.
        If bMapRefresh Then
            pActView = pMap
            pActView.Refresh()
        End If

        If bTOCRefresh Then
            pDoc.UpdateContents()
        End If
    End Sub

    'Zooms to the extent of the layer,
    '<flTarget> is the layer to be zoomed in the Map
    Public Sub zoom2Layer(ByVal flTarget As ILayer)
        'Status: Implemented COM
        Try
            ' The layer must also be a geodataset, and its extent becomes the map view's extent. A
            ' failed cast or missing map is logged instead of thrown.
            If flTarget IsNot Nothing Then
                Dim pGdSTarget As IGeoDataset, pExtent As IEnvelope
                pGdSTarget = flTarget
                pExtent = pGdSTarget.Extent
                Dim pActView As IActiveView
                pActView = pMap
                pActView.Extent = pExtent
            End If
        Catch ex As Exception
            write2Log(Me.GetType.ToString & ": " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same lookup-and-execute pattern as zoom2Selected with another fixed UID, but a
    ''' missing command or other error is logged instead of thrown.
    ''' </summary>
    Public Sub zoom2FullExtent()
        'Zoom to Full Extent of Map
        Dim pdoc As IDocument, pCmd As ICommandItem
        Dim pUID As UID = New UID
        Try
            pdoc = apProgMgr.pApp.Document
            pUID.Value = "{0830FB35-7EE6-11D0-87EC-080009EC732A}"
            pCmd = pdoc.CommandBars.Find(pUID, False, False)
            pCmd.Execute()
        Catch ex As Exception
            write2Log(Me.GetType().ToString & ", " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Uses a factor of 250 for the temporary coarsening done by the two-argument overload.
    ''' </summary>
    Public Function SimplifyGeometry(ByVal inGeom As IGeometry) As IGeometry
        Return SimplifyGeometry(inGeom, 250)
    End Function

    ''' <summary>
    ''' Simplifies first on a temporarily coarser coordinate grid, then twice on the original grid.
    ''' GetFalseOriginAndUnits returns the false origin and, in dZ, the XY units per map unit.
    ''' Dividing those units by nFactor widens the grid: 1000 units with 250 gives 4, so coordinates
    ''' snap to 0.25 map units during the first pass. The original units are restored before the
    ''' last two passes. A negative factor becomes 250, zero skips coarsening, and any exception
    ''' returns Nothing.
    ''' </summary>
    Public Function SimplifyGeometry(ByVal inGeom As IGeometry, ByVal nFactor As Double) As IGeometry
        Dim pArea As IArea, pSpRef As ISpatialReference, dX As Double, dY As Double, zFactor As Double
        Dim dZ As Double, dxy As Double
        Dim pTopoOp As ITopologicalOperator2

        Try
            If nFactor < 0 Then nFactor = 250
            If nFactor <> 0 Then
                pSpRef = inGeom.SpatialReference
                pSpRef.GetFalseOriginAndUnits(dX, dY, dZ)
                dxy = dZ / nFactor
                pSpRef.SetFalseOriginAndUnits(dX, dY, dxy)
            End If

            pTopoOp = inGeom
            pArea = pTopoOp
            ' IsKnownSimple is cleared before every Simplify, so each pass runs in full rather
            ' than trusting an earlier simple flag.
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()

            If nFactor <> 0 Then pSpRef.SetFalseOriginAndUnits(dX, dY, dZ)
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()
            'do it twice
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()

            Return pTopoOp

        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps only the longest ring or rings of a multi-ring polygon and drops all others, including
    ''' holes. Lengths are held in Long, so they are rounded to whole map units, and rings that
    ''' round to the same length are all kept: rings of 120.4 and 119.6 both become 120. A
    ''' single-ring polygon comes back unchanged.
    ''' </summary>
    Public Shared Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        Dim pLen As Long, nLen As Long, pPoly As IPolygon, pGeomColl As IGeometryCollection
        Try
            pPoly = pGeom
            pGeomColl = pPoly
            If pGeomColl.GeometryCount > 1 Then
                Dim pLRing As IRing, pRing As IRing, i As Integer
                For i = 0 To pGeomColl.GeometryCount - 1
                    pRing = pGeomColl.Geometry(i)
                    If i = 0 Then
                        pLRing = pRing
                        pLen = pRing.Length
                    ElseIf pRing.Length > pLen Then
                        pLRing = pRing
                        pLen = pRing.Length
                    End If
                Next
                ' Removal runs from the last index down, so removing a ring does not shift the
                ' indexes still to be visited.
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl.Geometry(i)
                    nLen = pRing.Length
                    If nLen <> pLen Then pGeomColl.RemoveGeometries(i, 1)
                Next
            End If
        Catch ex As Exception
            pPoly = pGeom
        End Try
        Return pPoly
    End Function

    ''' <summary>
    ''' Without a color, the selection is drawn with red and green set to 255. Errors, such as a
    ''' layer without IFeatureSelection, are ignored.
    ''' </summary>
    Public Sub setSelectionColor(ByVal pFeatureLayer As IFeatureLayer, Optional ByVal pColor As IRgbColor = Nothing)
        Try
            If pColor Is Nothing Then
                pColor = New RgbColor
                pColor.Red = 255
                pColor.Green = 255
            End If
            CType(pFeatureLayer, IFeatureSelection).SelectionColor = pColor
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A passed field takes precedence over the name lookup, and the field is removed through the
    ''' fields collection's edit interface. Returns True when a field was found and removed, and
    ''' False when the name is not found or on an error, which is logged.
    ''' </summary>
    Public Function deleteField(ByVal pFC As IFeatureClass, ByVal sFieldName As String, Optional ByVal pField As IField = Nothing) As Boolean

        Try
            Dim pFields As IFields, pFieldsEdit As IFieldsEdit, nIdx As Integer
            pFields = pFC.Fields
            pFieldsEdit = pFields
            If pField Is Nothing Then
                nIdx = pFields.FindField(sFieldName)
                If nIdx >= 0 Then pField = pFields.Field(nIdx)
            End If
            If pField IsNot Nothing Then
                pFieldsEdit.DeleteField(pField)
                Return True
            End If

            Return False
        Catch ex As Exception
            write2Log(Me.GetType.Name & ", " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensures every layer described under pNode is in pMap. Entries are first matched by dataset
    ''' name; if all match, the method returns True at once. Otherwise the user picks a folder whose
    ''' last segment is taken as the HUC number. Missing layers are opened from that folder as
    ''' rasters, or as feature classes from its vector workspace, an .mdb file named after the
    ''' folder, or a coverage. The number is then saved as the function's location parameter,
    ''' renderers are applied, and sMsg reports how many layers were added.
    ''' </summary>
    Public Function loadLayers(ByVal pMap As IMap, ByVal pNode As MSXML2.IXMLDOMNode, ByVal sConfigNodeNameIn As String, ByVal apFunctionName As String, _
                    ByVal sLocationNodeName As String, ByRef sMsg As String, Optional ByVal bRefreshMap As Boolean = True) As Boolean
        Dim cApLayers As ApLayers, cApLayer As ApLayer, bMapUpdated As Boolean = False, bret As Boolean
        Dim pFD As Windows.Forms.FolderBrowserDialog, sPath As String
        Dim sMxdPath As String, sHUCNbr As String, sFolderName As String, sResult As Integer, nCnt As Long
        Dim sFCName As String, sShapeType As String
        Dim pFC As IFeatureClass, pFLayer As IFeatureLayer, pLayer As ILayer, pCursor As IMouseCursor
        Dim pNewNode As MSXML2.IXMLDOMNode
        Dim pRD As IRasterDataset, pRL As IRasterLayer
        Dim pRstWS As IRasterWorkspace, pWS As IWorkspace, pWSAI As IWorkspace, pWSAccess As IWorkspace
        Dim layerCntAdded As Integer = 0
        '
        loadLayers = False
        ' An empty node name means the current configuration node.
        If sConfigNodeNameIn = "" Then sConfigNodeNameIn = configNodeName
        Try
            '1st copy the lyrfiles to the mxd path if not there, so it will not point to the AppData
            copyLayerFiles()
            nCnt = 2
            If pNode IsNot Nothing Then
                cApLayers = apProgMgr.GetApLayers(pNode, "TagName")
                bret = True
                For Each cApLayer In cApLayers
                    pLayer = apProgMgr.pUtils.GetpLayerByDatasetName(pMap, cApLayer.Name, "")
                    If pLayer IsNot Nothing Then
                        cApLayer.pLayer = pLayer
                    Else
                        bret = False    'at least one layer is missing from the map
                    End If
                Next
            End If
            If Not bret Then
                '-- we want to initiate the folder browser with the mxd Path
                sMxdPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                If lastPath = "" Then
                    lastPath = sMxdPath
                End If
                pFD = New Windows.Forms.FolderBrowserDialog
                pFD.Description = "Select the 8-digit HUC directory"
                pFD.SelectedPath = lastPath
                pFD.ShowNewFolderButton = False
                sResult = pFD.ShowDialog
                ' Cancelling the dialog returns False with nothing loaded.
                If sResult = Windows.Forms.DialogResult.Cancel Then
                    pFD = Nothing
                    Exit Function
                End If
                sPath = pFD.SelectedPath
                lastPath = sPath    'save this location for next call

                pRstWS = apProgMgr.pUtils.OpenRasterWorkspace(sPath)
                pWS = apProgMgr.pUtils.OpenVectorWorkSpace(sPath, m_App.hWnd)

                ' The folder's last path segment, with any trailing backslash removed, is the
                ' default HUC number: "D:\data\12030102\" gives "12030102".
                sFolderName = IIf(Right(sPath, 1) = "\", Left(sPath, Len(sPath) - 1), sPath)
                i = InStrRev(sFolderName, "\")
                sFolderName = Right(sFolderName, Len(sFolderName) - i)
                sHUCNbr = sFolderName
                ' A non-numeric folder name makes the user type a number. An empty entry, which is
                ' also what Cancel gives, exits with False; a non-numeric entry is refused and
                ' asked for again.
                If Not IsNumeric(sHUCNbr) Then
                    Do While True
                        sHUCNbr = InputBox("Please enter a base HUC number:", "Draft Lines Definition", sHUCNbr)
                        If sHUCNbr = "" Then Exit Function
                        If IsNumeric(sHUCNbr) Then Exit Do
                        ShowMsg("Invalid base HUC number is entered.", MsgBoxStyle.OkOnly, "", False, -1)
                    Loop
                End If
                pCursor = New MouseCursor
                pCursor.SetCursor(2)

                ' The .mdb path is the chosen folder plus its own last segment:
                ' "D:\data\12030102\12030102.mdb".
                pWSAccess = apProgMgr.pUtils.OpenAccessWorkSpace(GetPathNameWithBackSlash(sPath) & sFolderName & ".mdb", m_App.hWnd)
                pWSAI = openAIWorkspace(sPath)
                For Each cApLayer In cApLayers
                    ' Every entry is re-matched by its trimmed Alias among layer names; only
                    ' entries still without a layer are opened by the two loops below.
                    cApLayer.pLayer = apProgMgr.pUtils.GetpLayerByName(pMap, Trim(cApLayer.Alias), False)
                Next
                ' Rasters are tried first, by name, for every missing entry regardless of the
                ' entry's layer type.
                For Each cApLayer In cApLayers
                    If cApLayer.pLayer Is Nothing Then
                        pRD = apProgMgr.pUtils.OpenRasterDataset(Trim(cApLayer.Name), "", pRstWS)
                        If pRD IsNot Nothing Then
                            pRL = New RasterLayer
                            pRL.CreateFromDataset(pRD)
                            pRL.Name = cApLayer.Name
                            cApLayer.pLayer = pRL
                            pMap.AddLayer(pRL)
                            layerCntAdded = layerCntAdded + 1
                        End If
                    End If
                Next
                For Each cApLayer In cApLayers
                    If cApLayer.pLayer Is Nothing Then
                        apProgMgr.SetMsg("Loading " & cApLayer.Name)
                        If cApLayer.LayerType = ApLayerType.apFeatureLayer Then
                            ' Feature layers fall back from the vector workspace to the .mdb
                            ' workspace and then to a coverage, whose class is picked by the
                            ' entry's Desc and then its shape type. The new layer is named after
                            ' the Alias or, when that is empty, the TagName.
                            pFC = apProgMgr.pUtils.OpenFeatureClass(pWS, Trim(cApLayer.Name))
                            If pFC Is Nothing Then
                                pFC = apProgMgr.pUtils.OpenFeatureClass(pWSAccess, cApLayer.Name)
                                If pFC Is Nothing Then
                                    sShapeType = getTypeName(cApLayer.ShapeType)
                                    pFC = openAICoverage(cApLayer.Name, sPath, sShapeType, cApLayer.Desc, pWSAI)
                                End If
                            End If
                            If pFC IsNot Nothing Then
                                pFLayer = New FeatureLayer
                                pFLayer.FeatureClass = pFC
                                pMap.AddLayer(pFLayer)
                                cApLayer.pLayer = pFLayer
                                sFCName = cApLayer.Alias
                                sFCName = IIf(sFCName = "", cApLayer.TagName, sFCName)
                                pFLayer.Name = sFCName
                                layerCntAdded = layerCntAdded + 1
                            End If
                        End If
                    Else
                        apProgMgr.SetMsg("Layer " & cApLayer.Name & " already exists.")
                    End If
                Next

                ' The HUC number is saved as the function's location parameter. When that
                ' parameter does not exist yet, a new element holding the number is inserted under
                ' the function node.
                loadLayers = apProgMgr.SetFunctionParam(sConfigNodeNameIn, apFunctionName, sLocationNodeName, sHUCNbr, "")
                If Not loadLayers Then
                    pNode = apProgMgr.GetFunctionNode(sConfigNodeNameIn, apFunctionName, "")
                    pNewNode = apProgMgr.pXMLMgr.CreateNode(sLocationNodeName, Nothing, MSXML2.tagDOMNodeType.NODE_ELEMENT, Nothing)
                    pNewNode.text = sHUCNbr
                    apProgMgr.pXMLMgr.InsertNodeUnder(pNode, pNewNode, True)

                    apProgMgr.SetMsg("Save the data location ...")
                End If


                ' Renderers come from the lyrfiles folder beside the map document, with the
                ' application's lyrfiles folder as the alternate path.
                setApLayerRenders(cApLayers, apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) & ApConfig.lyrFilePathWBS, ApConfig.getAppPath & ApConfig.lyrFilePathWBS)

                If bRefreshMap Then refreshMap(True, True)
                sMsg = layerCntAdded & " layer(s) loaded" & IIf(sPath = "", ".", " from " & sPath)
            End If

            Return True
        Catch ex As Exception
            write2Log(Me.GetType.Name & ". " & ex.ToString)
            Return False
        End Try
    End Function

    'Returns All Workspace Names in the ApplicationNames node
    '<ApplicationNames>
    '   <nodeHydro>
    '      <nodeLayer2></nodeLayer2>
    '      <!-- Comments is encouraged to leave notes or make comments -->
    '   </nodeHydro>
    '</ApplicationNames>
    '
    '<After Execution it returns>  the names of the child nodes of the root node
    'Status: Implemented COM
    Public Shared Function GetApplicationNames() As System.Collections.ArrayList
        ' Child nodes are walked with nextNode, so every kind of child counts: the comment in the
        ' example above is returned as "#comment" next to "nodeHydro". Without a manager or root
        ' node, the list is empty.
        Dim pChildNode As MSXML2.IXMLDOMNode, pElement As MSXML2.IXMLDOMNode, pElemList As MSXML2.IXMLDOMNodeList
        Dim sRootNode As String
        Const C_PROCNAME As String = "GetApplicationNames"
        Dim tick1 As Long = Date.Now().Ticks
        Dim aryReturn As New System.Collections.ArrayList
        Try
            If apProgMgr IsNot Nothing Then
                sRootNode = apProgMgr.GetResString(ApKeyConstants.apResRootNodeName)
                pElement = apProgMgr.pXMLMgr.GetNodeByName(sRootNode, Nothing)
                If pElement IsNot Nothing Then
                    pElemList = pElement.childNodes
                    If pElemList IsNot Nothing Then
                        pChildNode = pElemList.nextNode
                        While pChildNode IsNot Nothing
                            aryReturn.Add(pChildNode.nodeName)
                            pChildNode = pElemList.nextNode
                        End While
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return aryReturn
    End Function

    ''' <summary>
    ''' Only element nodes take attributes; for other node types the cast fails and the call is
    ''' silently ignored.
    ''' </summary>
    Public Shared Sub setAttribute(ByVal pNode As MSXML2.IXMLDOMNode, ByVal sName As String, ByVal sValue As String)
        Try
            Dim pElement As MSXML2.IXMLDOMElement
            pElement = pNode
            pElement.setAttribute(sName, sValue)
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub iniConstants()
        Dim tick0 As Long = Date.Now().Ticks
        ' On Error Resume Next lets each lookup fail on its own: a failed one leaves its constant
        ' unchanged and the rest are still read.
        On Error Resume Next
        K_Title = apProgMgr.GetResString(ApKeyConstants.apResTitle)
        K_HelpTopic = apProgMgr.GetResString(ApKeyConstants.apResHelpTopic)
        K_MapName = apProgMgr.GetResString(ApKeyConstants.apResMapName)
        K_DefaultLocation = apProgMgr.GetResString(ApKeyConstants.apResDefaultLocation)
        K_Verify = apProgMgr.GetResString(ApKeyConstants.apResVerify)
        K_VectorLocation = apProgMgr.GetResString(ApKeyConstants.apResVectorLocation)
        K_RasterLocation = apProgMgr.GetResString(ApKeyConstants.apResRasterLocation)
        K_TimeSeriesLocation = apProgMgr.GetResString(ApKeyConstants.apResTimeSeriesLocation)
        K_SchemaDatabaseLocation = apProgMgr.GetResString(ApKeyConstants.apResSchemaDatabaseLocation)
        K_DllPath = apProgMgr.GetResString(ApKeyConstants.apResDllPath)
        K_RootNodeName = apProgMgr.GetResString(ApKeyConstants.apResRootNodeName)
        K_TemplateView = apProgMgr.GetResString(ApKeyConstants.apResTemplateView)
        K_ProgParams = apProgMgr.GetResString(ApKeyConstants.apResProgParams)
        K_MapViews = apProgMgr.GetResString(ApKeyConstants.apResMapViews)
        K_LayersNode = apProgMgr.GetResString(ApKeyConstants.apResLayersNode)
        K_LayerNode = apProgMgr.GetResString(ApKeyConstants.apResLayerNode)
        K_Fields = apProgMgr.GetResString(ApKeyConstants.apResFields)
        K_Field = apProgMgr.GetResString(ApKeyConstants.apResField)
        K_TargetLocation = apProgMgr.GetResString(ApKeyConstants.apResTargetLocation)
        K_TargetDatasets = apProgMgr.GetResString(ApKeyConstants.apResTargetDatasets)
        K_TagName = apProgMgr.GetResString(ApKeyConstants.apResTagName)
        K_Name = apProgMgr.GetResString(ApKeyConstants.apResName)
        K_Alias = apProgMgr.GetResString(ApKeyConstants.apResAlias)
        K_Desc = apProgMgr.GetResString(ApKeyConstants.apResDesc)
        K_LayerType = apProgMgr.GetResString(ApKeyConstants.apResLayerType)
        K_FeatureType = apProgMgr.GetResString(ApKeyConstants.apResFeatureType)
        K_ShapeType = apProgMgr.GetResString(ApKeyConstants.apResShapeType)
        K_CanCreate = apProgMgr.GetResString(ApKeyConstants.apResCanCreate)
        K_Type = apProgMgr.GetResString(ApKeyConstants.apResType)
        K_FieldWidth = apProgMgr.GetResString(ApKeyConstants.apResFieldWidth)
        K_Decimals = apProgMgr.GetResString(ApKeyConstants.apResDecimals)
        K_AllowNull = apProgMgr.GetResString(ApKeyConstants.apResAllowNull)
        K_Null = apProgMgr.GetResString(ApKeyConstants.apResNull)
        K_DomainName = apProgMgr.GetResString(ApKeyConstants.apResDomainName)
        K_SubtypeName = apProgMgr.GetResString(ApKeyConstants.apResSubtypeName)
        K_ConfigNodeName = apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName)
        K_DefaultNodeName = apProgMgr.GetResString(ApKeyConstants.apResDefaultNodeName)
        K_ApFunctions = apProgMgr.GetResString(ApKeyConstants.apResApFunctions)
        K_ApFunction = apProgMgr.GetResString(ApKeyConstants.apResApFunction)
        K_HelpFileName = apProgMgr.GetResString(ApKeyConstants.apResHelpFileName)
        K_HasZ = apProgMgr.GetResString(ApKeyConstants.apResHasZ)
        K_HasM = apProgMgr.GetResString(ApKeyConstants.apResHasM)
        K_Value = apProgMgr.GetResString(ApKeyConstants.apResValue)
        K_UserForm = apProgMgr.GetResString(ApKeyConstants.apResUserForm)
        K_UserFormdParams = apProgMgr.GetResString(ApKeyConstants.apResUserFormdParams)
        K_AdditionalParams = apProgMgr.GetResString(ApKeyConstants.apResAdditionalParams)
        K_Required = apProgMgr.GetResString(ApKeyConstants.apResRequired)
        K_ForInput = apProgMgr.GetResString(ApKeyConstants.apResForInput)

        ' For example, root "R", default node "D" and parameters node "P" give "R/D/P/".
        DefaultConfigPath = K_RootNodeName & "/" & K_DefaultNodeName & "/" & K_ProgParams & "/"
        write2Log("iniConstangs: ", False, tick0)

    End Sub

    ''' <summary>
    ''' XML element names cannot begin with a digit, so numeric map names get a "Z" prefix:
    ''' "12030102" becomes "Z12030102". IsNumeric also accepts " 12 ", which Trim turns into "Z12".
    ''' Other names are returned unchanged.
    ''' </summary>
    Public Shared Function GetXMLMapName(ByVal strMapName As String) As String
        If IsNumeric(strMapName) Then
            GetXMLMapName = "Z" & Trim(strMapName)
        Else
            GetXMLMapName = strMapName
        End If
    End Function

    ''' <summary>
    ''' Only a backslash counts as a trailing separator, so a path ending in "/" still gets "\"
    ''' appended.
    ''' </summary>
    Public Shared Function GetPathNameWithBackSlash(ByVal strPath As String) As String
        GetPathNameWithBackSlash = IIf(Right(strPath, 1) = "\", strPath, strPath & "\")
    End Function

    ''' <summary>
    ''' Removes one trailing backslash only: "C:\a\\" becomes "C:\a\".
    ''' </summary>
    Public Shared Function GetPathNameWithoutBackSlash(ByVal strPath As String) As String
        GetPathNameWithoutBackSlash = IIf(Right(strPath, 1) = "\", Left(strPath, Len(strPath) - 1), strPath)
    End Function


    'Gets Datasets Name-Value pairs in dCollection object and moves
    '   it into a Hashtable object.  Key as Name (string), Value as Object
    '<dcol> is the dCollection object to iterate
    '<htParams> Hashtable object that receives the name-value pairs, 
    '<bAppend> optional, default = TRUE; if False, htParams will be emptied
    Public Shared Function dCollectionToHashTable(ByVal dcol As dCollection, ByVal htParams As Hashtable, Optional ByRef bAppend As Boolean = True) As Boolean

        ' Copies each key of dcol, as text, with its value into htParams. A key already present
        ' keeps its old value because the Add exception is swallowed; with bAppend False the table
        ' is cleared first, so dcol's values win. Returns False only when something outside the
        ' per-key Add throws.
        Dim key As Object
        Dim sKey As String
        Dim x As Object

        Try
            If htParams Is Nothing Then htParams = New Hashtable
            If Not bAppend Then htParams.Clear()
            If dcol IsNot Nothing Then
                For Each key In dcol.ReturnKeys
                    sKey = CStr(key)
                    x = dcol.GetValue(sKey)
                    Try
                        htParams.Add(sKey, x)
                    Catch ex As Exception

                    End Try
                Next
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function


    ' Summary:
    '     Find the IDataset by the given name if it exists in a given workspace.
    '
    ' Parameters:
    '   pWorkspace:
    '     the workspace within which the dataset is resides.
    '
    '   strDatasetName:
    '     the dataset name of the dataset to be returned.
    '
    ' Returns:
    '     Unless an error occurs, a reference to the IDataset interface. Otherwise,
    '     null (nothing in VB; 0 in VC++).
    Public Shared Function GetpDataset(ByVal pWorkspace As IWorkspace, ByVal strDatasetName As String, Optional ByVal intDataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
        'Status: Implemented COM
        Dim pDataset As IDataset, pSubDataset As IDataset, sDatasetName As String, bFound As Boolean
        ' Matches case-insensitively on the whole trimmed name or on the name's ending. "FLOWLINE"
        ' matches "OWNER.FLOWLINE" and also "MAINFLOWLINE", since the ending need not follow a
        ' dot. Top-level datasets are checked first, then the contents of each feature dataset.
        ' Returns Nothing when nothing matches or on an error.
        Dim pEnumDataset As IEnumDataset

        Try
            'Check if the entered name exists in the workspace
            ' Get the enum dataset
            pEnumDataset = pWorkspace.Datasets(intDataType)
            sDatasetName = UCase(strDatasetName)

            pDataset = pEnumDataset.Next
            Do Until pDataset Is Nothing
                If (UCase(Trim(pDataset.Name)) = sDatasetName) Or _
                     (UCase(strDatasetName) = UCase(Right(pDataset.Name, Len(strDatasetName)))) Then
                    GetpDataset = pDataset
                    Exit Function
                End If
                pDataset = pEnumDataset.Next
            Loop

            ' The second pass restarts the same enumeration and descends only into feature
            ' datasets.
            If GetpDataset Is Nothing Then  'Check Feature Dataset w/in Workspace
                pEnumDataset.Reset()
                pDataset = pEnumDataset.Next
                Do While Not (pDataset Is Nothing)
                    If pDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                        pSubDataset = GetpDatasetInFDS(pDataset, sDatasetName)
                        If pSubDataset IsNot Nothing Then
                            GetpDataset = pSubDataset
                            Exit Function
                        End If
                    End If
                    pDataset = pEnumDataset.Next
                Loop
            End If

            Exit Function

        Catch ex As Exception
        Finally

        End Try

    End Function


    ''' <summary>
    ''' Uses the same whole-name or ending match as GetpDataset over the feature dataset's subsets.
    ''' </summary>
    Public Shared Function GetpDatasetInFDS(ByVal pFeatureDataset As IFeatureDataset, ByVal sName As String) As IDataset
        '---------------------------------------------------------------------------
        'Inputs: pFeatureDataset as IFeatureDataset
        'Outputs: IDataset object of the DatasetName argument
        'Summary: Iterates through datasets of the incoming FeatureDataset and finds
        '   the dataset that coresponds with the DatasetName argument. Returns null if
        '   the dataset cannot be found.
        'Date: 10/22/2005
        'Called By GetpDataset
        '---------------------------------------------------------------------------
        Dim tick1 As Long = Date.Now().Ticks
        Dim pDataset As IDataset, pEnumDataset As IEnumDataset, s As String
        Try
            pEnumDataset = pFeatureDataset.Subsets
            pDataset = pEnumDataset.Next
            s = UCase(sName)
            Do Until pDataset Is Nothing
                If (UCase(Trim(pDataset.Name)) = s) Or (UCase(sName) = UCase(Right(pDataset.Name, Len(sName)))) Then
                    GetpDatasetInFDS = pDataset
                    Exit Function
                End If
                If (pDataset.Type = esriDatasetType.esriDTFeatureDataset) Then
                    GetpDatasetInFDS = GetpDatasetInFDS(pDataset, pDataset.Name)
                End If
                pDataset = pEnumDataset.Next
            Loop
        Catch ex As Exception
            write2Log("GetpDatasetInFDS: " & ex.ToString)
            GetpDatasetInFDS = Nothing
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Buffers the point by nSearchDist, fetches the features intersecting the buffer, and measures
    ''' the distance from the point to each shape without extending it. The smallest distance wins
    ''' and is returned in dAway, and a distance of 0 ends the search early. Shapes must be curves.
    ''' With no feature found the result is Nothing, and the cursor is released in every case.
    ''' </summary>
    Public Shared Function GetClosestFeature(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal fcLine As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal nSearchDist As Double, ByRef dAway As Double) As ESRI.ArcGIS.Geodatabase.IFeature
        '---------------------------------------------------------------------------
        'Summary: Returns the closest IFeature object to a given point based on the
        '   passed search distance and feature class. If the fc argument is a polygon
        '   feature class, make sure to cast it to an IPolyline object first.
        'Inputs: 
        '   pPoint  = the point (location) from which to search for closest line
        '   fcLine  = the IFeatureClass object of where the line output should be coming from
        '   distance= a search distance to limit the search
        'Outputs: IFeature object
        'Date: 10/21/2005
        'Calls: none
        '---------------------------------------------------------------------------
        Dim tick1 As Long = Date.Now().Ticks
        Dim pGeom As ESRI.ArcGIS.Geometry.IGeometry = Nothing
        Dim pCurve As ESRI.ArcGIS.Geometry.ICurve = Nothing
        Dim pClosestFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
        Dim dAfterDistance As Double = Nothing
        Dim dMinDist As Double = Nothing
        Dim bRightSide As Boolean = Nothing
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = Nothing
        Dim iDistance As Double
        Dim pPoint1 As ESRI.ArcGIS.Geometry.IPoint
        Dim pTopologicalOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator

        Try
            'Start by making a buffer around the point
            pTopologicalOperator = pPoint
            pGeom = pTopologicalOperator.Buffer(nSearchDist)
            'set up a spatial filter
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With pSpatialFilter
                .Geometry = pGeom
                .GeometryField = fcLine.ShapeFieldName
                .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            'Set the initial distance to something ridiculous
            iDistance = 999999999
            'cycle through the features an calculate their distance
            'in case any are coinsident
            pFeatureCursor = fcLine.Search(pSpatialFilter, False)
            pFeature = pFeatureCursor.NextFeature
            Do Until pFeature Is Nothing
                pCurve = pFeature.Shape
                pPoint1 = New ESRI.ArcGIS.Geometry.Point
                'Do the math
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPoint1, dMinDist, dAway, bRightSide)
                If dAway < iDistance Then
                    'Reset the distance variable to the new shorter distance
                    iDistance = dAway
                    'If we had the current shortest, set our return value to the current one
                    pClosestFeature = pFeature
                    'If 0, there is no closer feature
                    If iDistance = 0 Then Exit Do
                End If
                pFeature = pFeatureCursor.NextFeature
            Loop
            If Not pClosestFeature Is Nothing Then dAway = iDistance
        Catch ex As Exception
            write2Log("GetClosestFeature: " & ex.ToString, True)
        Finally
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

        End Try
        Return pClosestFeature
    End Function

    ''' <summary>
    ''' Opens the geodatabase connection described by pPropertySet; failures are logged and answer
    ''' Nothing.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal pPropertySet As ESRI.ArcGIS.esriSystem.IPropertySet) As ESRI.ArcGIS.Geodatabase.IWorkspace
        '---------------------------------------------------------------------------
        'Summary: Opens an SDE workspace, given property set information
        'Inputs: 
        '   pPropertySet as IPropertySet -- Database connection property set (not set to user/pwd)
        'Outputs: IWorkspace object 
        'Date: 11/07/2005
        '---------------------------------------------------------------------------
        Dim tick1 As Long = Date.Now().Ticks
        Dim pWSF As IWorkspaceFactory
        Dim pWorkspace As IWorkspace

        Try

            pWSF = New ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactory
            pWorkspace = pWSF.Open(pPropertySet, 0)

        Catch ex As Exception
            write2Log("OpenSDEWorkspace:" & ex.ToString, True)
            Return Nothing
        End Try
        Return pWorkspace

        '---------------------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Each key=value pair becomes one property of the connection: "SERVER=s1;INSTANCE=5151" sets
    ''' SERVER to "s1" and INSTANCE to "5151". Empty separators fall back to ";" and "=", and
    ''' failures answer Nothing.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal strProperties As String, Optional ByVal Deliminator As String = ";", Optional ByVal KeyValueSep As String = "=") As ESRI.ArcGIS.Geodatabase.IWorkspace
        '---------------------------------------------------------------------------
        'Summary: Opens an SDE workspace, given sde database connection properties.
        'Inputs: 
        '   strProperties: database connection properties string (not set to user/pwd),
        '       of the form: "Server=myServerName; Instance=port:myinstance:5151; Database=db1;
        '       user=;password=; Version=SDE.DEFAULT"
        '   Deliminator: Delimination character(s) between Key-Value pairs, optional, default = ";"
        '   KeyValueSep: Charcter(s) that separate the Key from Value, optional, default="="
        'Outputs: IWorkspace object 
        'Date: 11/07/2005
        '---------------------------------------------------------------------------
        Dim tick1 As Long = Date.Now().Ticks
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim hs As Hashtable = New Hashtable

        Try
            Dim dc As System.Collections.DictionaryEntry

            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            hs = String2Hashtable(strProperties, Deliminator, KeyValueSep)

            Dim pProperties As IPropertySet

            pProperties = New PropertySet
            With pProperties
                For Each dc In hs
                    .SetProperty(CStr(dc.Key), dc.Value)
                Next
            End With

            pWorkspace = OpenSDEWorkspace(pProperties)

        Catch ex As Exception
            Return Nothing
        End Try
        Return pWorkspace

        '---------------------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Splits inString into pairs with the manager's StringParser, then each pair into a key and a
    ''' value. A repeated key makes Add throw; any error is logged, and the table is returned
    ''' holding the pairs added before it. Needs the manager.
    ''' </summary>
    Public Shared Function String2Hashtable(ByVal inString As String, Optional ByVal Deliminator As String = ";", Optional ByVal KeyValueSep As String = "=") As Hashtable
        Dim tick1 As Long = Date.Now().Ticks
        Dim ht As Hashtable = New Hashtable


        Try
            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            Dim strLine As String, c As Integer, nCount As Integer, strKeyValues() As String, i As Integer, strPair() As String
            'Parse into an array
            nCount = apProgMgr.pUtilsSup.StringParser(inString, Deliminator, strKeyValues)
            For i = 0 To nCount - 1
                strLine = strKeyValues(i)
                c = apProgMgr.pUtilsSup.StringParser(strLine, KeyValueSep, strPair)
                'Key Field
                Dim s As String, v As String
                s = strPair(0)
                v = strPair(1)
                ht.Add(s, v)
            Next i
        Catch ex As Exception
            write2Log("String2Hashtable:" & ex.ToString & vbCrLf & "inString=" & inString, True)
        End Try

        Return ht
        '---------------------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Alternates attempts to stop editing with reconciling the edit version against itself,
    ''' retrying until a stop succeeds. One counter covers both kinds of attempt, and the sub gives
    ''' up silently once it passes 51. The count is logged with the elapsed time when bit 2 of
    ''' ProgDebugLevel is set: level 3 logs it and level 1 does not.
    ''' </summary>
    Public Shared Sub StopEditing(ByVal pWSE As IWorkspaceEdit, ByVal bSaveEdits As Boolean)
        Dim tick1 As Long = Date.Now().Ticks
        Dim i As Integer, pVersion As IVersion = Nothing
        i = 0
        Try
            While Not TryToStopEditing(pWSE, bSaveEdits)
                i = i + 1
                If i > 51 Then Exit Sub
                ' The edit workspace must also be a version; otherwise this cast throws and the
                ' loop ends in the handler below.
                pVersion = pWSE
                While Not ReconcileWithSelf(pVersion)
                    i = i + 1
                    If i > 51 Then Exit Sub
                End While
            End While
        Catch ex As Exception
            write2Log("StopEditing: n" & i & " " & ex.ToString, True)

        Finally
            If (ApConfig.ProgDebugLevel And 2) = 2 Then write2Log("nStopEditing=" & i, True, tick1)
        End Try

    End Sub

    ''' <summary>
    ''' Reconciles the version with its own name without aborting on conflicts. It returns what
    ''' Reconcile3 returns and refreshes the version when that is True. Exceptions are logged and
    ''' answer False.
    ''' </summary>
    Public Shared Function ReconcileWithSelf(ByVal pVersion As IVersion) As Boolean
        Dim pVersionEdit As IVersionEdit3

        ReconcileWithSelf = False
        Try
            pVersionEdit = pVersion
            ReconcileWithSelf = pVersionEdit.Reconcile3(pVersion.VersionName, False, False)
            If ReconcileWithSelf Then pVersion.RefreshVersion()
        Catch ex As Exception
            write2Log("ReconcileWithSelf: " & ex.ToString, True)
            ReconcileWithSelf = False
        End Try

    End Function

    ''' <summary>
    ''' Stops the edit session, saving or not, then refreshes the version when the workspace is
    ''' versioned. An exception is logged and answers False, so callers such as StopEditing can
    ''' retry.
    ''' </summary>
    Public Shared Function TryToStopEditing(ByVal pWSE As IWorkspaceEdit, ByVal bSaveEdit As Boolean) As Boolean
        Dim pVersion As IVersion = Nothing

        Try
            pWSE.StopEditing(bSaveEdit)
            If TypeOf pWSE Is IVersion Then
                pVersion = pWSE
                pVersion.RefreshVersion()
            End If

            Return True
        Catch ex As Exception
            write2Log("try2stopediting: " & ex.ToString, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' First matches each entry to a map layer by dataset name, then layer name, then alias, and
    ''' counts the matches. Then, for entries still without a layer or table, it opens feature
    ''' classes from pFWorkspace or rasters from pRWorkspace. These new layers are attached to the
    ''' entries but not added to the map. The count covers map matches only: 5 entries, 3 in the map
    ''' and 2 opened, gives 3. Errors give -1.
    ''' </summary>
    Public Shared Function GetPLayers(ByVal pMap As IMap, ByRef cApLayers As ApLayers, ByVal pApProgMgr As ApProgWorkMgr, Optional ByVal pFWorkspace As IFeatureWorkspace = Nothing, Optional ByVal pRWorkspace As IRasterWorkspace2 = Nothing) As Integer
        Dim tick1 As Long = Date.Now().Ticks
        Dim cApLayer As ApLayer, pFeatureClass As IFeatureClass, pFeatureLayer As IFeatureLayer
        Dim pLayer As ILayer, pRaster As IRaster, pRasterDataset As IRasterDataset
        Dim pRasterLayer As RasterLayer, i As Integer

        Try
            For Each cApLayer In cApLayers
                '-- check using the dataset name
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, cApLayer.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, cApLayer.Name, False)

                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, cApLayer.Alias, False)

                If pLayer IsNot Nothing Then
                    cApLayer.pLayer = pLayer
                    i = i + 1
                End If
            Next cApLayer

            For Each cApLayer In cApLayers
                If cApLayer.pLayer Is Nothing AndAlso cApLayer.pTable Is Nothing Then
                    If cApLayer.LayerType = ApLayerType.apFeatureLayer Then
                        If pFWorkspace IsNot Nothing Then
                            pFeatureClass = pApProgMgr.pUtils.OpenFeatureClass(pFWorkspace, cApLayer.Name)
                            If pFeatureClass IsNot Nothing Then
                                pFeatureLayer = New FeatureLayer
                                pFeatureLayer.FeatureClass = pFeatureClass
                                pFeatureLayer.Name = pFeatureClass.AliasName
                                cApLayer.pLayer = pFeatureLayer
                            End If
                        End If
                    ElseIf cApLayer.LayerType = ApLayerType.apRasterLayer Then
                        If Not pRWorkspace Is Nothing Then
                            pRasterDataset = pApProgMgr.pUtils.OpenRasterDataset(Trim(cApLayer.Name), "", pRWorkspace)
                            If Not pRasterDataset Is Nothing Then
                                pRasterLayer = New RasterLayer
                                pRaster = pRasterDataset.CreateDefaultRaster
                                pRasterLayer.CreateFromRaster(pRaster)
                                pLayer = pRasterLayer
                                pLayer.Name = cApLayer.Name
                                cApLayer.pLayer = pLayer
                            End If
                        End If


                    End If
                End If
            Next cApLayer
            Return i

        Catch ex As Exception
            write2Log("GetPLayers: " & ex.ToString, True)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The map-matching pass of GetPLayers alone, by dataset name, then layer name, then alias;
    ''' returns the number matched, or -1 on an error.
    ''' </summary>
    Public Function GetpLayersViaFramework(ByVal pMap As IMap, ByRef cApLayers As ApLayers, ByVal pApProgMgr As ApProgWorkMgr) As Integer
        Dim tick1 As Long = Date.Now().Ticks
        Dim cApLayer As ApLayer, pLayer As ILayer, i As Integer

        Try
            For Each cApLayer In cApLayers
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, cApLayer.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, cApLayer.Name, False)

                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, cApLayer.Alias, False)

                If pLayer IsNot Nothing Then
                    cApLayer.pLayer = pLayer
                    i = i + 1
                End If
            Next cApLayer
            Return i

        Catch ex As Exception
            write2Log("GetPLayersViaFramework: " & ex.ToString, True)

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the class named TONAME, or the source alias, when the target workspace already has
    ''' it, and sets bExist True. Otherwise it copies the source's fields, renames fields per
    ''' TRNFIELDS and drops cExcludedFields. It creates the class inside the feature dataset named
    ''' FDNAME or after the source's own dataset, creating that dataset when missing. A source
    ''' outside any dataset with no FDNAME is created at the workspace root. Exceptions return
    ''' Nothing.
    ''' </summary>
    Public Shared Function CopyFeatureClass(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, _
                        ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal pSpRefIn As ISpatialReference = Nothing) As IFeatureClass

        Try
            Dim pUtils As ApFramework9.ApUtilsGen, pClone As IClone, trnF As TrnField
            Dim pTrnFields As TrnFields, cField As ApField, nIndex As Long
            Dim pFClassFields As IFields, pField As IField, pFieldEdit As IFieldEdit, pFields As IFields, pFieldsOut As IFields
            Dim pFieldsEdit As IFieldsEdit, pGD As IGeoDataset
            Dim sToName As String, sFDName As String, sKeyword As String, pFWorkspace As IFeatureWorkspace
            Dim pFDS As IFeatureDataset, pFDSOut As IFeatureDataset

            Dim pFClass As IFeatureClass

            pUtils = apProgMgr.pUtils
            sToName = ""
            sKeyword = ""
            If dParams IsNot Nothing Then
                ' dParams keys: TRNFIELDS for field renames, SPATIALREF (used only when pSpRefIn
                ' is not given), TONAME, FDNAME and CONFIGKEYWORD.
                pTrnFields = dParams.GetValue("TRNFIELDS")
                If pSpRefIn Is Nothing Then pSpRefIn = dParams.GetValue("SPATIALREF")
                sToName = dParams.GetValueString("TONAME")
                sFDName = dParams.GetValueString("FDNAME")
                sKeyword = dParams.GetValueString("CONFIGKEYWORD")
            End If
            If sToName = "" Then
                sToName = pFeatureClass.AliasName
            End If

            pFWorkspace = pWorkspace
            pFClass = pUtils.OpenFeatureClass(pWorkspace, sToName)
            If pFClass Is Nothing Then
                bExist = False
                pFClassFields = pFeatureClass.Fields
                pClone = pFClassFields
                pFields = pClone.Clone
                If pTrnFields IsNot Nothing Then
                    For Each trnF In pTrnFields
                        nIndex = pFields.FindField(trnF.FromField)
                        If nIndex >= 0 Then
                            pField = pFields.Field(nIndex)
                            ' A rename sets both the name and the alias of the cloned field,
                            ' leaving the source class untouched; pairs naming a missing field are
                            ' skipped.
                            If trnF.FromField <> trnF.ToField Then
                                pFieldEdit = pField
                                pFieldEdit.AliasName = trnF.ToField
                                pFieldEdit.Name = trnF.ToField
                            End If
                        End If
                    Next
                End If
                pFDS = pFeatureClass.FeatureDataset
                If pFDS IsNot Nothing Then
                    ' The dataset name is the source dataset's name after its last dot:
                    ' "OWNER.Hydrography" gives "Hydrography".
                    If sFDName = "" Then sFDName = GetLayerBaseName(pFDS.Name)
                End If
                pClone = pFields
                If cExcludedFields IsNot Nothing AndAlso cExcludedFields.Count > 0 Then
                    pFieldsOut = pClone.Clone()
                    pFieldsEdit = pFieldsOut
                    For Each cField In cExcludedFields
                        ' Each excluded field's index property is overwritten with its position in
                        ' the cloned fields (-1 when absent), so the caller's ApField objects are
                        ' changed by this call.
                        cField.index = pFieldsOut.FindField(cField.Name)
                        If cField.index >= 0 Then
                            pField = pFieldsOut.Field(cField.index)
                            pFieldsEdit.DeleteField(pField)
                        End If
                    Next
                End If

                If pFieldsOut Is Nothing Then pFieldsOut = pClone.Clone
                If sFDName <> "" Then 'check if the feature dateset exist
                    pFDSOut = pUtils.GetDatasetByName(0, pUtils.getWorkspacePath(pWorkspace, Nothing, Nothing), "", sFDName, esriDatasetType.esriDTFeatureDataset, pWorkspace)
                    If pFDSOut Is Nothing Then  'need to create it
                        bExist = False
                        ' A new dataset takes pSpRefIn, or the source dataset's spatial reference
                        ' when none was given.
                        If pSpRefIn Is Nothing AndAlso pFDS IsNot Nothing Then
                            pGD = pFDS
                            pSpRefIn = pGD.SpatialReference
                        End If
                        pFDSOut = pFWorkspace.CreateFeatureDataset(sFDName, pSpRefIn)
                    End If
                    If pFDSOut Is Nothing Then
                        '-- Do not write the feature class to the workspace root when the feature dataset is not available
                        Exit Function
                    Else
                        bExist = False
                        pFClass = pFDSOut.CreateFeatureClass(sToName, pFieldsOut, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sKeyword)
                    End If
                Else
                    bExist = False
                    pFClass = pFWorkspace.CreateFeatureClass(sToName, pFieldsOut, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sKeyword)
                End If
            Else
                bExist = True
            End If
            CopyFeatureClass = pFClass
        Catch ex As Exception

        End Try
    End Function 'CopyFeatureClass

    Public Shared Function CopyFeatureClassRoot(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, _
                        ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal pSpRefIn As ISpatialReference = Nothing) As IFeatureClass
        '---------------------------------------------------------------------------
        'Inputs: 
        '   pFeatureClass as IFeatureClass
        '   pWorkspace to copy featureclass into
        'Outputs: IFeatureClass as the copied FeatureClass, Nothing if failure
        'Summary: Copies feature class into the root of the workspace, 
        '   if FClass with ToName already exists, it is returned and
        '   bExist gets set True.
        'Date: 6/23/2005 
        'Status: Implemented COM
        '---------------------------------------------------------------------------
        Try
            Dim pUtils As ApFramework9.ApUtilsGen, pClone As IClone, trnF As TrnField
            Dim pTrnFields As TrnFields, cField As ApField, nIndex As Long
            Dim pFClassFields As IFields, pField As IField, pFieldEdit As IFieldEdit, pFields As IFields, pFieldsOut As IFields
            Dim pFieldsEdit As IFieldsEdit
            Dim sToName As String, sFDName As String, sKeyword As String, pFWorkspace As IFeatureWorkspace

            Dim pFClass As IFeatureClass

            ' Reads the same dParams keys as CopyFeatureClass and applies field renames and
            ' exclusions the same way before creating the class at the workspace root.
            pUtils = apProgMgr.pUtils
            If dParams IsNot Nothing Then
                pTrnFields = dParams.GetValue("TRNFIELDS")
                If pSpRefIn Is Nothing Then pSpRefIn = dParams.GetValue("SPATIALREF")
                sToName = dParams.GetValueString("TONAME")
                sFDName = dParams.GetValueString("FDNAME")
                sKeyword = dParams.GetValueString("CONFIGKEYWORD")
            End If
            If sToName = "" Then
                sToName = pFeatureClass.AliasName
            End If

            pFWorkspace = pWorkspace
            pFClass = pUtils.OpenFeatureClass(pWorkspace, sToName)
            If pFClass Is Nothing Then
                bExist = False
                pFClassFields = pFeatureClass.Fields
                pClone = pFClassFields
                pFields = pClone.Clone
                If pTrnFields IsNot Nothing Then
                    For Each trnF In pTrnFields
                        nIndex = pFields.FindField(trnF.FromField)
                        If nIndex >= 0 Then
                            pField = pFields.Field(nIndex)
                            If trnF.FromField <> trnF.ToField Then
                                pFieldEdit = pField
                                pFieldEdit.AliasName = trnF.ToField
                                pFieldEdit.Name = trnF.ToField
                            End If
                        End If
                    Next
                End If
                pClone = pFields
                If cExcludedFields IsNot Nothing AndAlso cExcludedFields.Count > 0 Then
                    pFieldsOut = pClone.Clone()
                    pFieldsEdit = pFieldsOut
                    For Each cField In cExcludedFields
                        cField.index = pFieldsOut.FindField(cField.Name)
                        If cField.index >= 0 Then
                            pField = pFieldsOut.Field(cField.index)
                            pFieldsEdit.DeleteField(pField)
                        End If
                    Next
                End If
                If pFieldsOut Is Nothing Then pFieldsOut = pClone.Clone
                bExist = False
                pFClass = pFWorkspace.CreateFeatureClass(sToName, pFieldsOut, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sKeyword)
            Else
                bExist = True
            End If
            CopyFeatureClassRoot = pFClass
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Appends one feature per row of pTable to pFC. Values are copied between fields of the same
    ''' name, except into OID and geometry fields, and when both ShapeXFld and ShapeYFld exist each
    ''' row's values become a point shape. Per-field and per-store errors are skipped, so the return
    ''' value is the table's row count, not the number stored. The last progress text, such as
    ''' "Processing 10 of 10 recs, 8 shapes added.", is left in htParams under C_RETURNMSG. Other
    ''' errors show a message and return -1.
    ''' </summary>
    Public Shared Function CopyTable2FC(ByVal pFC As IFeatureClass, ByVal pTable As ITable, ByVal bDeleteExistingRecords As Boolean, _
                                            ByVal ShapeXFld As String, ByVal ShapeYFld As String, ByVal htParams As Hashtable) As Integer

        Dim pFeature As IFeature = Nothing
        Dim pCursr As ICursor = Nothing
        Dim iFld As Integer, i As Integer, j As Integer, k As Integer
        Dim pSrcFlds As IFields, pTagFlds As IFields
        Dim nShpXFldIdx As Integer, nShpYFldIdx As Integer, dShpX As Double, dShpY As Double
        Dim pPointOut As IPoint, htTagSrcFlds As Hashtable = New Hashtable
        Dim pRow As IRow, pTableOut As ITable, pField As IField, pFieldTo As IField
        Dim nShapeCount As Integer, nRowsInTable As Integer
        Dim tick1 As Long = Date.Now().Ticks
        Try
            If htParams Is Nothing Then htParams = New Hashtable

            ' Existing features are removed through the class's ITable view; a Nothing filter
            ' means all rows.
            If bDeleteExistingRecords Then
                pTableOut = pFC
                pTableOut.DeleteSearchedRows(Nothing)
            End If
            nShpXFldIdx = pTable.Fields.FindField(ShapeXFld)
            nShpYFldIdx = pTable.Fields.FindField(ShapeYFld)
            pSrcFlds = pTable.Fields
            pTagFlds = pFC.Fields
            iFld = pTable.Fields.FieldCount
            ' The map from target field name to target index is built once, so each row needs only
            ' one lookup per source field.
            For i = 0 To iFld - 1
                pField = pSrcFlds.Field(i)
                j = pTagFlds.FindField(pField.Name)
                If j >= 0 Then
                    pFieldTo = pTagFlds.Field(j)
                    If (pFieldTo.Type <> esriFieldType.esriFieldTypeOID) And (pFieldTo.Type <> esriFieldType.esriFieldTypeGeometry) Then
                        htTagSrcFlds.Add(pFieldTo.Name, j)
                    End If
                End If
            Next i
            ' The row count is taken before the loop and serves as both the progress denominator
            ' and the return value.
            nRowsInTable = pTable.RowCount(Nothing)
            i = 0
            pCursr = pTable.Search(Nothing, False)
            pRow = pCursr.NextRow
            k = 0
            While Not pRow Is Nothing
                ' DoEvents keeps the application responsive and lets progress messages repaint
                ' during long copies.
                System.Windows.Forms.Application.DoEvents()
                i = i + 1
                pFeature = pFC.CreateFeature
                For j = 0 To iFld - 1
                    pField = pTable.Fields.Field(j)
                    If htTagSrcFlds.ContainsKey(pField.Name) Then
                        Try
                            pFeature.Value(htTagSrcFlds.Item(pField.Name)) = pRow.Value(j)
                        Catch ex As Exception

                        End Try
                    End If
                Next
                ' A row whose X or Y cannot be converted to Double, such as a null, gets no shape
                ' but is still stored.
                If nShpXFldIdx >= 0 And nShpYFldIdx >= 0 Then
                    'If the XFld exist, then 
                    Try
                        dShpX = pRow.Value(nShpXFldIdx)
                        dShpY = pRow.Value(nShpYFldIdx)
                        pPointOut = New ESRI.ArcGIS.Geometry.Point
                        pPointOut.X = dShpX
                        pPointOut.Y = dShpY
                        pFeature.Shape = pPointOut
                        k = k + 1
                    Catch ex As Exception
                        pPointOut = Nothing
                    End Try
                End If
                s = "Processing " & i & " of " & nRowsInTable & " recs, " & k & " shapes added."
                If apProgMgr IsNot Nothing Then apProgMgr.SetMsg(s)
                Try
                    pFeature.Store()
                Catch ex As Exception
                    If apProgMgr IsNot Nothing Then
                        s = "Processing " & i & " of " & nRowsInTable & " recs. err:" & ex.ToString
                        apProgMgr.SetMsg(s)
                    End If
                End Try
                pRow = pCursr.NextRow
            End While
            HashtableAddValue(htParams, ApConfig.C_RETURNMSG, s, False)

            CopyTable2FC = nRowsInTable

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        Finally
            If Not pCursr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursr)
                pCursr = Nothing
            End If
        End Try

    End Function

    ' Summary:
    '     Get the Layer Base Name for the given Layer Alias Name
    '
    ' Parameters:
    '   sName:
    '     the dataset name of the dataset to be returned.
    '
    ' Returns:
    '     Unless an error occurs, a reference to the LayerBaseName.
    Public Shared Function GetLayerBaseName(ByVal sName As String) As String
        ' Keeps the text after the last dot: "DB.OWNER.Catchment" gives "Catchment", and a name
        ' without a dot is returned as it is.
        Dim i As String
        i = InStrRev(sName, ".")
        If i > 0 Then
            sName = Right(sName, Len(sName) - i)
        End If
        Return sName
    End Function

    'Adds an individual node and its child nodes to a Windows treeview control
    '   Note: Doesn't check if multiple attributes exist,
    '       if first attr is wrong, then use node.name as display
    'Inputs:
    '   <oTreeView> as TreeView -- The tree view control to which this node should be added.
    '   <oElem> as IXMLDOMNode -- The current node to be added to the tree view.
    '   <oTreeNode> as TreeNode -- Parent node in TreeView
    '       (If Nothing, is treated as root, and makes decisions about what to do)
    '       Note that it will return the treenode that ultimately receives the data
    '
    '   <sExclude> comma separated node names to exclude; a trailing "*" matches by prefix
    '<DisplayField> optional, default = "TagName";  Specifies the attribute field to use as a display name
    '   if TagName exists, use TagName
    '   else use Name attribute, unless = TagName
    '   else use the node name followed by the names of all attributes in parentheses
    'ex: "tagName (name, attr1, attr2...)"
    Public Shared Sub addNode2TreeView(ByRef oTreeView As System.Windows.Forms.TreeView, ByRef oElem As MSXML2.IXMLDOMNode, ByRef oTreeNode As System.Windows.Forms.TreeNode, ByVal sExclude As String, _
                                        Optional ByVal DisplayField As String = "TagName", Optional ByVal sSkipNodeNames As String = "")
        ' Splits both comma lists and calls the array overload. Exclusion entries are trimmed when
        ' compared, but skip names are compared exactly, so "A, B" skips "A" and " B" but not "B".
        Dim arExclude() As String, arSkipNodeNames() As String

        If sExclude <> "" Then
            arExclude = sExclude.Split(",")
        End If
        If sSkipNodeNames <> "" Then
            arSkipNodeNames = sSkipNodeNames.Split(",")
        End If
        Call addNode2TreeView(oTreeView, oElem, oTreeNode, arExclude, DisplayField, arSkipNodeNames)

    End Sub

    ''' <summary>
    ''' Adds oElem and, depth first, its children to the tree. Without oTreeNode, oElem becomes a
    ''' root node; otherwise it becomes a child of oTreeNode. If its name is in arSkipNodeNames, it
    ''' gets no node of its own and its children attach to oTreeNode. Child names matching
    ''' arExclude, exactly or by a prefix ending in "*", are left out with their subtrees. Each
    ''' added tree node keeps its XML node in Tag.
    ''' </summary>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As System.Windows.Forms.TreeView, ByRef oElem As MSXML2.IXMLDOMNode, Optional ByRef oTreeNode As System.Windows.Forms.TreeNode = Nothing, _
                                    Optional ByVal arExclude() As String = Nothing, Optional ByVal DisplayField As String = "TagName", Optional ByVal arSkipNodeNames() As String = Nothing)
        Dim bToadd As Boolean = False, bSkipAdd As Boolean = False
        Dim l As Long, i As Integer, oNodeToAdd As System.Windows.Forms.TreeNode
        Dim oNodeList As MSXML2.IXMLDOMNodeList, oAttr As MSXML2.IXMLDOMAttribute
        Dim oNamedNodeMap As MSXML2.IXMLDOMNamedNodeMap
        Dim sDisplay As String, sDisplayN As String, sDisplayT As String
        If oTreeNode Is Nothing Then
            '-- if oTreeNode is nothing then this is the first time add a node to the treeview control
            '-- Need to add the root node in the first call
            If DisplayField = "" Then
                sDisplay = oElem.nodeName
            Else
                ' The root's text first comes from DisplayField or the node name, and is
                ' overwritten below with the full display text.
                sDisplay = apProgMgr.pXMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                If sDisplay = "" Then sDisplay = oElem.nodeName
            End If
            oNodeToAdd = oTreeView.Nodes.Add(sDisplay)
        Else    '--Scenario 1: Not first time and not root then add it to the current node in TreeView
            If Not arSkipNodeNames Is Nothing AndAlso arSkipNodeNames.Length > 0 Then
                For Each sDisplay In arSkipNodeNames
                    If oElem.nodeName = sDisplay Then
                        bSkipAdd = True
                        Exit For
                    End If
                Next
            End If
            If Not bSkipAdd Then
                ' The new child briefly carries its parent's text until it is replaced by the
                ' display text below.
                oNodeToAdd = oTreeNode.Nodes.Add(oTreeNode.Text)
            Else
                oNodeToAdd = oTreeNode
            End If
        End If
        If oElem IsNot Nothing Then
            If Not bSkipAdd Then
                oNamedNodeMap = oElem.attributes
                '-- Do we want to add this node or do we look into the children
                If oNamedNodeMap IsNot Nothing AndAlso oNamedNodeMap.length > 0 Then
                    sDisplayT = ""
                    sDisplayN = ""
                    ' Only the TagName and Name attributes feed the display text, and the scan
                    ' stops once both are found.
                    For Each oAttr In oNamedNodeMap
                        If oAttr.name = "TagName" Then
                            sDisplayT = oAttr.value
                        ElseIf oAttr.name = "Name" Then
                            sDisplayN = oAttr.value
                        End If
                        If sDisplayT <> "" And sDisplayN <> "" Then Exit For
                    Next
                End If
                ' Display text: with DisplayField "", an element <Layer TagName="Flow"
                ' Name="FlowLine"> shows "Layer (Flow,FlowLine)"; with DisplayField "TagName" it
                ' shows "Flow (Flow,FlowLine)". Name is left out when empty or equal to TagName,
                ' giving "Layer (Flow)".
                If DisplayField = "" Then
                    If sDisplayT = "" Then
                        sDisplayN = oElem.nodeName & IIf(sDisplayN = "" Or sDisplayN = sDisplayT, "", "(" & sDisplayN & ")")
                    Else
                        sDisplayN = oElem.nodeName & " (" & sDisplayT & IIf(sDisplayN = "" Or sDisplayN = sDisplayT, ")", "," & sDisplayN & ")")
                    End If
                Else
                    sDisplay = apProgMgr.pXMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                    If sDisplay = "" Then sDisplay = oElem.nodeName
                    sDisplayN = sDisplay & " (" & sDisplayT & IIf(sDisplayN = "" Or sDisplayN = sDisplayT, ")", "," & sDisplayN & ")")
                End If
            End If
            If Not oNodeToAdd Is Nothing Then
                If Not bSkipAdd Then
                    oNodeToAdd.Text = sDisplayN
                    oNodeToAdd.Tag = oElem
                End If
                oNodeList = oElem.childNodes
                For l = 0 To oNodeList.length - 1
                    bToadd = True
                    If Not arExclude Is Nothing Then
                        For i = 0 To arExclude.Length - 1
                            sDisplayN = Trim(arExclude(i))
                            ' An entry ending in "*" excludes by prefix, so "Layer*" drops
                            ' "Layers" and "LayerX"; other entries must match the child's name
                            ' exactly.
                            If sDisplayN.EndsWith("*") Then
                                If oNodeList.item(CInt(l)).nodeName.StartsWith(sDisplayN.Substring(0, sDisplayN.Length - 1)) Then
                                    bToadd = False
                                    Exit For
                                End If
                            Else
                                If oNodeList.item(CInt(l)).nodeName = sDisplayN Then
                                    bToadd = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If bToadd Then addNode2TreeView(oTreeView, oNodeList.item(CInt(l)), oNodeToAdd, arExclude, DisplayField, arSkipNodeNames)
                Next l
            End If
        End If

    End Sub


    ''' <summary>
    ''' Copies the node by serializing it and loading the text into a new System.Xml document, then
    ''' selecting the element with the node's name; the result belongs to that new document. Text
    ''' that is not a single well-formed element makes LoadXml throw and answers Nothing.
    ''' </summary>
    Public Shared Function XMLNodeFromIXMLNode(ByVal pXMLNode As MSXML2.IXMLDOMNode) As System.Xml.XmlNode
        Dim pXMLDoc As System.Xml.XmlDocument

        Try
            pXMLDoc = New System.Xml.XmlDocument()
            Dim s As String = pXMLNode.xml
            pXMLDoc.LoadXml(s)
            XMLNodeFromIXMLNode = pXMLDoc.SelectSingleNode(pXMLNode.nodeName)
        Catch ex As Exception
            XMLNodeFromIXMLNode = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The reverse copy. It loads synchronously (async False) so the document is complete before
    ''' the select, and any failure answers Nothing.
    ''' </summary>
    Public Shared Function XMLNodeToIXMLNode(ByVal pXMLNode As System.Xml.XmlNode) As MSXML2.IXMLDOMNode
        XMLNodeToIXMLNode = Nothing

        Try
            Dim pXMLDoc As MSXML2.DOMDocument
            Dim sTxt As String
            pXMLDoc = New MSXML2.DOMDocument()
            pXMLDoc.async = False
            sTxt = pXMLNode.OuterXml
            pXMLDoc.loadXML(sTxt)
            XMLNodeToIXMLNode = pXMLDoc.selectSingleNode(pXMLNode.Name)
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Calls stopEditor up to nTry times, sleeping between attempts, and stops at the first
    ''' success. nTry is held to 1..10, with 0 or less meaning 2; the sleep is held to 1..5000 ms,
    ''' with 0 or less meaning 500. So nTry 0 gives two attempts 500 ms apart. The stop message is
    ''' chosen from bSave. The result is True whenever no exception escapes, whether or not an
    ''' attempt succeeded.
    ''' </summary>
    Public Shared Function tryToStopEditor(ByRef pWorkspace As IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String, Optional ByVal nTry As Integer = 2, Optional ByVal nSleepIntervel As Integer = 500) As Boolean
        Dim i As Integer

        Try
            If nTry <= 0 Then nTry = 2
            If nTry > 10 Then nTry = 10
            If nSleepIntervel <= 0 Then nSleepIntervel = 500
            If nSleepIntervel > 5000 Then nSleepIntervel = 5000
            For i = 1 To nTry
                If stopEditor(pWorkspace, bSave, IIf(bSave, "Editing Saved.", "Editing Aborted.")) Then Exit For
                System.Threading.Thread.Sleep(nSleepIntervel)
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' With no selection set, creates one from pFC using pQF, SelType and SelOption in the class's
    ''' own workspace, then adds each id. Ids are converted with CInt, so a non-numeric entry throws
    ''' and ends the adding: {"3","x","5"} adds only 3. The set is returned either way.
    ''' </summary>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As String, ByVal pSelectionSet As ISelectionSet, _
                    Optional ByVal pQF As IQueryFilter = Nothing, Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, _
                    Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        Dim s As String, pDS As IDataset, j As Integer

        Try
            If pSelectionSet Is Nothing Then
                pDS = CType(pFC, IDataset)
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            For Each s In aOIDs
                pSelectionSet.Add(CInt(s))
            Next

        Catch ex As Exception

        End Try
        Return pSelectionSet
    End Function

    ''' <summary>
    ''' Same as the string overload, but the ids need no conversion.
    ''' </summary>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As Integer, ByVal pSelectionSet As ISelectionSet, _
                    Optional ByVal pQF As IQueryFilter = Nothing, Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, _
                    Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        Dim nID As Integer, pDS As IDataset

        Try
            If pSelectionSet Is Nothing Then
                pDS = CType(pFC, IDataset)
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            For Each nID In aOIDs
                pSelectionSet.Add(nID)
            Next

        Catch ex As Exception

        End Try
        Return pSelectionSet
    End Function

    ''' <summary>
    ''' Maps each code's value, as text, to its description. A repeated value text makes Add throw
    ''' and ends the loop, returning the pairs read so far.
    ''' </summary>
    Public Shared Function CodedDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain) As Hashtable
        Dim tick1 As Long = Date.Now().Ticks
        Dim ht As Hashtable = New Hashtable
        Dim sName As String, sValue As String, i As Long
        Try
            For i = 0 To pCVDomain.CodeCount - 1
                sValue = CStr(pCVDomain.Value(i))
                sName = pCVDomain.Name(i)
                ht.Add(sValue, sName)
            Next
        Catch ex As Exception
        End Try
        Return ht
    End Function

    'converts the range domain to a hash table of two entries (Min, Max)
    'return min, max values via passing value reference in MinVal, MaxVal
    Public Shared Function RangeDomain2Hashtable(ByVal pCVDomain As IRangeDomain, ByRef MinVal As Long, ByRef MaxVal As Long) As Hashtable
        ' Bounds are rounded with CLng, which rounds halves to even: 2.5 becomes 2 and 3.5 becomes
        ' 4. Both are stored as Long under K_MIN and K_MAX.
        Dim ht As Hashtable = New Hashtable
        Try
            MinVal = CLng(pCVDomain.MinValue)
            MaxVal = CLng(pCVDomain.MaxValue)
            ht.Add(K_MIN, MinVal)
            ht.Add(K_MAX, MaxVal)
        Catch ex As Exception
        End Try
        Return ht
    End Function

    ''' <summary>
    ''' Finds the code whose description matches sCodeName, ignoring case and surrounding spaces,
    ''' and returns that code as text: for a domain {1: "Stream"}, " stream " gives "1". A non-coded
    ''' domain, no match or an error returns sCodeName unchanged.
    ''' </summary>
    Public Shared Function GetDomainValue(ByVal pDomain As IDomain, ByVal sCodeName As String) As String
        Dim tick1 As Long = Date.Now().Ticks
        Dim nLen As Integer, i As Integer, pCVDomain As ICodedValueDomain, sName As String, sValue As String

        Try
            sValue = sCodeName
            sName = Trim(UCase(sCodeName))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then
                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    If sName = Trim((UCase(pCVDomain.Name(i)))) Then
                        sValue = CStr(pCVDomain.Value(i))
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            sValue = sCodeName
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' The reverse lookup: code text in, description out, with the same matching and the same
    ''' fallback to the input.
    ''' </summary>
    Public Shared Function GetDomainName(ByVal pDomain As IDomain, ByVal sCodeValue As String) As String
        Dim tick1 As Long = Date.Now().Ticks
        Dim nLen As Integer, i As Integer, pCVDomain As ICodedValueDomain, sName As String, sValue As String

        Try
            sName = sCodeValue
            sValue = Trim(UCase(sCodeValue))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then
                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    If sValue = Trim(UCase(pCVDomain.Value(i))) Then
                        sName = pCVDomain.Name(i)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            sName = sCodeValue
        End Try
        Return sName
    End Function

    ''' <summary>
    ''' Names and Keys are filled only when the caller passes arrays; they are then resized to the
    ''' code count, so any array, even an empty one, works as a request for them. Value text keys
    ''' the table, and the description is the stored value.
    ''' </summary>
    Public Shared Function CodedValueDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain, Optional ByRef Names() As String = Nothing, _
                Optional ByRef Keys() As String = Nothing) As Hashtable
        Dim ht As Hashtable, sName As String, sValue As String, i As Integer, nCodeCnt As Integer

        Try
            ht = New Hashtable
            nCodeCnt = pCVDomain.CodeCount
            If Names IsNot Nothing Then ReDim Names(nCodeCnt - 1)
            If Keys IsNot Nothing Then ReDim Keys(nCodeCnt - 1)
            For i = 0 To nCodeCnt - 1
                sValue = CStr(pCVDomain.Value(i))
                sName = pCVDomain.Name(i)
                If Names IsNot Nothing Then Names(i) = sName
                If Keys IsNot Nothing Then Keys(i) = sValue
                HashtableAddValue(ht, sValue, sName, False)
            Next
        Catch ex As Exception
        End Try
        Return ht
    End Function

    ''' <summary>
    ''' Writes obj as ArcObjects XML to the file, replacing any existing file; binGeometry asks for
    ''' binary geometry. Returns False on any error.
    ''' </summary>
    Public Shared Function SerializeObject(ByVal obj As Object, ByVal [file] As String, Optional ByVal binGeometry As Boolean = False) As Boolean

        Dim xmlFlags As IXMLFlags

        SerializeObject = False

        Try
            Dim xmlW As IXMLWriter = New XMLWriter
            Dim xmlS As IXMLStream = New XMLStream
            xmlW.WriteTo(xmlS)

            If (binGeometry = True) Then
                xmlFlags = New XMLFlags
                xmlFlags.SetFlag("XMLBinary", True)
            End If

            Dim xmlSer As IXMLSerializer = New XMLSerializer
            xmlSer.WriteObject(xmlW, Nothing, xmlFlags, "", "", obj)

            If (System.IO.File.Exists([file])) Then
                System.IO.File.Delete([file])
            End If

            xmlS.SaveToFile([file])
            SerializeObject = True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The same serialization into a string. On an error the returned string is the exception's
    ''' message and stack trace, so callers must tell the two apart by content.
    ''' </summary>
    Public Shared Function SerializeObject(ByVal obj As Object, Optional ByVal binGeometry As Boolean = False) As String

        Dim xmlFlags As IXMLFlags
        Dim xmlS As IXMLStream
        Dim xmlSer As IXMLSerializer

        Try
            Dim xmlW As IXMLWriter = New XMLWriter
            xmlS = New XMLStream
            xmlW.WriteTo(xmlS)

            If (binGeometry = True) Then
                xmlFlags = New XMLFlags
                xmlFlags.SetFlag("XMLBinary", True)
            End If

            xmlSer = New XMLSerializer
            xmlSer.WriteObject(xmlW, Nothing, xmlFlags, "", "", obj)

            Return xmlS.SaveToString

        Catch ex As Exception
            Return ex.Message & ", " & ex.StackTrace
        End Try
    End Function


    ''' <summary>
    ''' Reads an object written by the file overload. There is no handler, so a missing or
    ''' unreadable file throws to the caller.
    ''' </summary>
    Public Shared Function DeserializeObject(ByVal [file] As String) As Object
        Dim xmlR As IXMLReader = New XMLReader
        Dim xmlS As IXMLStream = New XMLStream
        xmlS.LoadFromFile([file])
        xmlR.ReadFrom(xmlS)

        Dim xmlSer As IXMLSerializer = New XMLSerializer
        Dim xmlu As Object = xmlSer.ReadObject(xmlR, Nothing, Nothing)

        Return xmlu
    End Function

    ''' <summary>
    ''' Lets the user pick a workspace and creates the unique-id tables there. The browse starts at
    ''' the configured vector location unless that is the framework's default-location marker.
    ''' Without an application, the browse dialog gets window handle 0. A cancelled browse leaves
    ''' the result True; exceptions give False.
    ''' </summary>
    Public Shared Function CreateIDTable(ByRef sMsg As String, Optional ByVal ConfigName As String = "HydroConfig", Optional ByVal MapName As String = "") As Boolean
        Dim pWorkspace As IWorkspace, sPath As String, nWndHandle As Integer

        CreateIDTable = True
        Try
            sPath = apProgMgr.GetVectorLocation(ConfigName, MapName)
            If sPath = apProgMgr.GetResString(ApKeyConstants.apResDefaultLocation) Then sPath = ""
            If pApp Is Nothing Then
                nWndHandle = 0
            Else
                nWndHandle = pApp.hWnd
            End If
            pWorkspace = apProgMgr.pUtils.BrowseForWorkSpace(nWndHandle, sPath, "Browse for workspace", False, "Browse Workspace")
            If pWorkspace IsNot Nothing Then
                CreateIDTable = CreateIDTable(pWorkspace, sMsg)
            End If
        Catch ex As Exception
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Creates the unique-id tables in pWorkspace with fixed table and field names; returns True
    ''' unless the call throws.
    ''' </summary>
    Public Shared Function CreateIDTable(ByVal pWorkspace As IWorkspace, ByRef sMsg As String) As Boolean
        '-- Given a database path, create a table and link all layers/tables now in the db
        Dim bRet As Boolean = False
        CreateIDTable = True

        Try
            apProgMgr.CreateUniqueIdTables(pWorkspace, Nothing, Nothing, "LAYERKEY", "HYDROID", "LAYERNAME", "", "IDNAME")
            '-- this call will create the IDTable, in the vector layer location
            CreateIDTable = True
        Catch ex As Exception
            sMsg = sMsg & vbCrLf & (sMsg)
            Return False
        Finally

        End Try

    End Function

    'Returns ArrayList of layers that are present in the map's TOC
    '<pMap>:  Map object to get layers from
    '<bGroupLayersOnly> Optional, default = FALSE; (NOT TESTED)
    '<bDatasetName> Optional, default = FALSE; (not used)
    Public Shared Function getLayersInMap(ByVal pMap As IMap, Optional ByVal bGroupLayersOnly As Boolean = False, Optional ByVal bDatasetName As Boolean = False) As ArrayList
        ' Returns the map's valid top-level layers, replacing each group layer with its valid leaf
        ' layers, found recursively. With bGroupLayersOnly True, group layers are added themselves
        ' instead of their contents, and non-group layers are still added. Errors stop the walk
        ' and return what was collected.
        Dim tick1 As Long = Date.Now().Ticks
        Dim r As ArrayList = New ArrayList


        Try
            Dim i As Integer, nCount As Integer, ply As ILayer = Nothing
            nCount = pMap.LayerCount
            If nCount > 0 Then
                For i = 0 To nCount - 1
                    ply = pMap.Layer(i)
                    If ply.Valid Then
                        If TypeOf ply Is IGroupLayer Then
                            If bGroupLayersOnly Then
                                r.Add(ply)
                            Else
                                Call getLayersInGroupLayer(ply, r)
                            End If
                        Else
                            r.Add(ply)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Appends the valid non-group layers of a group layer to arReturn in order, descending into
    ''' nested groups; an invalid group adds nothing.
    ''' </summary>
    Public Shared Function getLayersInGroupLayer(ByVal pLayerIn As IGroupLayer, ByVal arReturn As ArrayList) As Integer
        Dim pCompositeLayer As ICompositeLayer, ply As ILayer = Nothing, nRetValue As Integer = Nothing
        Dim i As Integer, nCount As Integer

        Try
            If pLayerIn.Valid Then
                pCompositeLayer = pLayerIn 'QI
                nCount = pCompositeLayer.Count
                For i = 0 To nCount - 1
                    ply = pCompositeLayer.Layer(i)
                    If ply.Valid Then
                        If TypeOf ply Is IGroupLayer Then
                            nRetValue = getLayersInGroupLayer(ply, arReturn)
                        Else
                            arReturn.Add(ply)
                            nRetValue = nRetValue + 1
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return nRetValue
    End Function

    ''' <summary>
    ''' Opens the dataset by name through OpenDatasetByName and returns it as a table. A dataset
    ''' that is not a table, or no match, answers Nothing.
    ''' </summary>
    Public Shared Function OpenTableByName(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable
        Dim pDataSet As IDataset, pTable As ITable = Nothing

        Try
            pDataSet = OpenDatasetByName(pWorkspace, sName, esriDatasetType.esriDTAny)
            pTable = pDataSet
        Catch ex As Exception
        End Try
        Return pTable
    End Function

    ''' <summary>
    ''' Matches the full name or its last part after a dot, ignoring case: "catchment" matches
    ''' "OWNER.Catchment". Only datasets of DataType are enumerated.
    ''' </summary>
    Public Shared Function OpenDatasetByName(ByVal pWorkspace As IWorkspace, ByVal sName As String, Optional ByVal DataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
        ' Returns the first match in enumeration order, or Nothing when the enumeration ends
        ' without one. There is no handler, so a Nothing workspace throws to the caller.
        Dim dataset As IDataset
        Dim enum_dataset As IEnumDataset, s As String = Nothing
        Dim pDataset As IDataset = Nothing

        sName = sName.ToLower.Trim
        enum_dataset = pWorkspace.Datasets(DataType)
        dataset = enum_dataset.Next
        While Not dataset Is Nothing
            s = dataset.Name
            s = s.ToLower
            If (s = sName) Or (s.EndsWith("." & sName)) Then
                pDataset = dataset
                Exit While
            End If
            dataset = enum_dataset.Next
        End While
        Return dataset
    End Function

    'Adds a raster dataset to the map
    '<app> IApplication, must have the Map available
    '<rasterDataset> IRasterDataset
    '<name> the name to give to the raster layer to be added
    '<visible> = TRUE is raster layer is to be turn on; FALSE is raster layer is to be turned off
    '<expand> = TRUE if expand the raster layer in the TOC; FALSE if group the raster layer in the TOC
    Function AddRasterDatasetToMap(ByVal app As ESRI.ArcGIS.Framework.IApplication, ByVal rasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset, ByVal name As String, ByVal visible As Boolean, ByVal expand As Boolean)

        ' Builds a raster layer from the dataset and sets its visibility, name and legend
        ' expansion before adding it through the framework utilities. Failures are swallowed, and
        ' the function returns Nothing in every case.
        Dim rasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
        Try
            'instantiate the raster layer
            rasterLayer = New ESRI.ArcGIS.Carto.RasterLayer
            'create the raster layer from the rasterdataset
            rasterLayer.CreateFromDataset(rasterDataset)
            'set the raster layer visibility
            rasterLayer.Visible = visible
            'sets the raster layer's name in the TOC
            rasterLayer.Name = name
            'expand raster layer
            ExpandLayer(rasterLayer, expand)
            'add to map
            apUtilsGen.AddLayer(app, rasterLayer)
        Catch ex As Exception
        End Try

    End Function

    ' Summary:
    '     Expand or Group a Raster Layer when adding to Map
    '
    ' Parameters:
    '   layer:
    '     The dataset to be visibly expanded or grouped.
    '   isExpand:
    '     If TRUE Expand the layer, if FALSE group the layer
    Function ExpandLayer(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal isExpand As Boolean)
        'Gets the legend information
        Dim legendInfor As ESRI.ArcGIS.Carto.ILegendInfo
        ' Expansion is the visibility of the layer's first legend group; a layer without legend
        ' info throws to the caller.
        legendInfor = layer
        'gets the legend
        Dim legendGroup As ESRI.ArcGIS.Carto.ILegendGroup
        legendGroup = legendInfor.LegendGroup(0) 'expand or group layer.    
        'Set Visibility based on isExpand parameter - TRUE = expand; FALSE = group
        legendGroup.Visible = isExpand
    End Function

    ''' <summary>
    ''' Dissolves the layer's features on dissolveField with SummaryFields into a new class named
    ''' sOutputName in the same workspace. The output factory ProgID is chosen from the workspace
    ''' type, and workspace types other than the three listed leave it unset. The result is wrapped
    ''' in a new feature layer named after its alias. Errors show a message box and return Nothing.
    ''' </summary>
    Public Shared Function DissolveFeatures(ByVal pLayer As IFeatureLayer, ByVal pWS As IWorkspace, ByVal dissolveField As String, _
                                            ByVal SummaryFields As String, ByVal sOutputName As String) As IFeatureLayer

        On Error GoTo ErrHandler
        Dim pBasicGyPrc As IBasicGeoprocessor
        Dim pOutputName As IDatasetName, pOutPutFCName As IFeatureClassName
        Dim pOutputFC As IFeatureClass, pTable As ITable = pLayer
        Dim pDissolveFC As IFeatureClass
        Dim pDissolveTable As ITable, pWSName As IWorkspaceName

        pDissolveFC = pLayer.FeatureClass
        If pTable Is Nothing Then Return Nothing
        pOutPutFCName = New FeatureClassName

        With pOutPutFCName
            .FeatureType = esriFeatureType.esriFTSimple
            .ShapeFieldName = pDissolveFC.ShapeFieldName
            .ShapeType = pDissolveFC.ShapeType
        End With

        pWSName = New WorkspaceName
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
            pWSName.WorkspaceFactoryProgID = "esriCore.AccessWorkspaceFactory"
        End If
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
            pWSName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"
        End If
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
            pWSName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"
        End If
        ' The output is addressed by the input workspace's path, so the dissolved class is written
        ' beside the input data.
        pWSName.PathName = pWS.PathName

        pOutputName = pOutPutFCName
        pOutputName.Name = sOutputName
        pOutputName.WorkspaceName = pWSName

        pBasicGyPrc = New BasicGeoprocessor

        pDissolveTable = pBasicGyPrc.Dissolve(pTable, False, dissolveField, SummaryFields, pOutputName)

        pOutputFC = pDissolveTable
        If pOutputFC Is Nothing Then
            MsgBox("IFeatureClass QI Failed")
            Exit Function
        End If

        DissolveFeatures = New FeatureLayer
        DissolveFeatures.FeatureClass = pOutputFC
        DissolveFeatures.Name = pOutputFC.AliasName
        Exit Function

ErrHandler:
        MsgBox("error" & Err.Description)
        Return Nothing

    End Function

    'Given a FeatureLayer, this will create a FeatureCursor containing the selected
    'features in the FeatureLayer, or all features if nothing is selected.
    '<featureLayer> IFeatureLayer to get cursor of
    '<featureCursor> IFeatureCursor set to the cursor of selected features in featureLayer
    '<selCount> total number of features selected in featureLayer
    '<selectedAll> True if there was no selection and all features are used, else False
    'Returns Nothing if successful, otherwise the error text
    Public Function GetSelectionFeatureLayer(ByVal featureLayer As IFeatureLayer, ByRef featureCursor As IFeatureCursor, ByRef selCount As Long, _
                                        Optional ByRef selectionSet As ISelectionSet = Nothing, Optional ByRef selectedAll As Boolean = False) As String

        ' With an empty selection, all features are selected into an ID set in the default scratch
        ' workspace and the cursor runs over them. In that case selCount is the class's row count
        ' and selectedAll is True. Otherwise the cursor covers the layer's own selection.
        ' selectionSet is returned to the caller in both cases, and errors return their text.
        GetSelectionFeatureLayer = Nothing

        Try
            Dim featureClass As IFeatureClass, fSelection As IFeatureSelection, table As ITable
            Dim workspace As IWorkspace, ScratchWorkspace As IScratchWorkspaceFactory
            featureClass = featureLayer.FeatureClass
            fSelection = featureLayer
            selectionSet = fSelection.SelectionSet
            If selectionSet.Count = 0 Then
                'there is no selection
                ScratchWorkspace = New ScratchWorkspaceFactory
                workspace = ScratchWorkspace.DefaultScratchWorkspace
                selectionSet = featureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, _
                                                   esriSelectionOption.esriSelectionOptionNormal, workspace)
                selectionSet.Search(Nothing, False, featureCursor)

                table = featureClass
                selCount = table.RowCount(Nothing)
                selectedAll = True
                Exit Function
            Else
                selectionSet.Search(Nothing, False, featureCursor)
                selCount = selectionSet.Count

            End If ' Selection Count > 0 Then

            Return Nothing

        Catch ex As Exception
            Return ex.ToString
        End Try

    End Function

    'Re-assigns the selection set to the feature layer's selection
    'Returns True if re-assignment is succesful, else returns FALSE
    Public Function ReAssignSelectionSet(ByVal map As IMap, ByVal featureLayer As IFeatureLayer, ByVal selectionset As ISelectionSet) As Boolean

        ' Replaces the layer's selection and raises the map's SelectionChanged event so that views
        ' and listeners update; returns False on an error.
        Try
            Dim featureSelection As IFeatureSelection, selectionEvent As ISelectionEvents

            featureSelection = featureLayer
            featureSelection.SelectionSet = selectionset
            selectionEvent = map
            selectionEvent.SelectionChanged()

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Deletes every graphic element whose name equals name, ignoring case. After each deletion the
    ''' enumeration restarts from the first element, so the loop ends only after a full pass with no
    ''' match. Returns Nothing, or the error text.
    ''' </summary>
    Public Function DeleteElementsByName(ByVal graphContainer As IGraphicsContainer, ByVal name As String) As String
        Try
            Dim pElement As IElement, pElementProps As IElementProperties

            graphContainer.Reset()
            pElement = graphContainer.Next
            While Not pElement Is Nothing
                pElementProps = pElement
                If UCase(pElementProps.Name) = UCase(name) Then
                    graphContainer.DeleteElement(pElement)
                    graphContainer.Reset()
                End If
                pElement = graphContainer.Next
            End While

        Catch ex As Exception
            Return ex.ToString
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Sets an element's name through IElementProperties; returns Nothing on success, otherwise the
    ''' error text.
    ''' </summary>
    Public Function SetElementName(ByVal element As IElement, ByVal name As String) As String
        Try
            Dim elementProps As IElementProperties

            elementProps = element
            elementProps.Name = name
        Catch ex As Exception
            Return ex.ToString
        End Try

        Return Nothing
    End Function

    'Given a FeatureClass and geometry, this will return a FeatureCursor selected using the provided
    'spatial relationship to the polygon.
    '<featureClass> IFeatureClass to perform spatial query on
    '<geometry> IGeometry object for use with spatial filter
    '<SpatialRelation> esriSpatialRelEnum
    Function SpatialQuery(ByRef featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef geometry As ESRI.ArcGIS.Geometry.IGeometry, _
                            ByVal SpatialRelation As esriSpatialRelEnum, ByRef featureCount As Long) As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        ' Returns a cursor over features related to geometry by SpatialRelation, and sets
        ' featureCount with a second query using the same filter. Returns Nothing on an error.
        Dim spatialFilter As ISpatialFilter, pFCursor As IFeatureCursor

        Try
            'setup spatial filter to use polygon search geometry
            spatialFilter = New SpatialFilter
            With spatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            pFCursor = featureClass.Search(spatialFilter, False)
            featureCount = featureClass.FeatureCount(spatialFilter)
            Return pFCursor

        Catch ex As Exception
            Return Nothing
        Finally
            spatialFilter = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses the same filter, but selects the matches into the default scratch workspace and returns
    ''' them as a selection set; Nothing on an error.
    ''' </summary>
    Function SpatialQuery(ByRef featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef geometry As ESRI.ArcGIS.Geometry.IGeometry, _
                            ByVal SpatialRelation As esriSpatialRelEnum) As ESRI.ArcGIS.Geodatabase.ISelectionSet

        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter, pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet

        Try
            'setup spatial filter to use polygon search geometry
            spatialFilter = New SpatialFilter
            With spatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            Dim pScrWS As ESRI.ArcGIS.Geodatabase.IWorkspace
            Dim pScrWSFactory As ESRI.ArcGIS.Geodatabase.IScratchWorkspaceFactory
            pScrWSFactory = New ESRI.ArcGIS.DataSourcesGDB.ScratchWorkspaceFactory
            pScrWS = pScrWSFactory.DefaultScratchWorkspace
            pSelSet = featureClass.Select(CType(spatialFilter, IQueryFilter), CType(0, ESRI.ArcGIS.Geodatabase.esriSelectionType), ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, pScrWS)
            Return pSelSet

        Catch ex As Exception
            Return Nothing
        Finally
            spatialFilter = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Searches within an existing selection set, with the filter's geometry field fixed to
    ''' "SHAPE"; Nothing on an error.
    ''' </summary>
    Function SpatialQueryFromSelectionSet(ByVal selectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet, ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry, _
                           ByVal SpatialRelation As esriSpatialRelEnum) As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter, pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        Try
            'setup spatial filter to use polygon search geometry
            spatialFilter = New SpatialFilter
            With spatialFilter
                .Geometry = geometry
                .GeometryField = "SHAPE"
                .SpatialRel = SpatialRelation
            End With
            selectionSet.Search(spatialFilter, False, pFCursor)
            Return pFCursor

        Catch ex As Exception
            Return Nothing
        Finally
        End Try

    End Function

    'Iterates through subtype table and returns subtype code given name argument
    Function ReturnSubTypeCode(ByVal subTypes As ESRI.ArcGIS.Geodatabase.ISubtypes, ByVal subTypeName As String) As Long
        '---------------------------------------------------------------------------
        'Inputs: subtypes of a feature class, and the subtype name
        'Outputs: the subtype code, -1 if not found
        'Date: 3/23/2006
        '---------------------------------------------------------------------------
        'Status: Implemented COM
        '---------------------------------------------------------------------------
        Dim trsubtype As Long
        ' Subtypes are enumerated until Next returns an empty name. Names are compared ignoring
        ' case, and -1 means not found or an error.
        Dim enumSubtypes As ESRI.ArcGIS.Geodatabase.IEnumSubtype
        Dim iCode As Long
        Dim strSubtypeName As String

        Dim bFound As Boolean = False
        Try

            enumSubtypes = subTypes.Subtypes

            strSubtypeName = enumSubtypes.Next(iCode)
            While Len(strSubtypeName) > 0
                If StrComp((subTypeName), strSubtypeName, CompareMethod.Text) = 0 Then
                    bFound = True
                    trsubtype = iCode
                    Exit While
                End If
                strSubtypeName = enumSubtypes.Next(iCode)
            End While

            If bFound = False Then trsubtype = -1

        Catch ex As Exception
            trsubtype = -1
        Finally

        End Try
        Return trsubtype

    End Function

    ''' <summary>
    ''' Enumerates subtypes the same way and returns the name whose code equals subTypeCode, or ""
    ''' when none does.
    ''' </summary>
    Function ReturnSubTypeName(ByVal subTypes As ESRI.ArcGIS.Geodatabase.ISubtypes, ByVal subTypeCode As Long) As String
        '---------------------------------------------------------------------------
        'Inputs: subtypes of a feature class, and the subtype code
        'Outputs: the subtype name, "" if not found
        'Date: 3/23/2006
        '---------------------------------------------------------------------------
        Dim iCode As Long
        Dim enumSubtypes As ESRI.ArcGIS.Geodatabase.IEnumSubtype
        Dim strSubtypeName As String
        Dim returnStr As String
        Dim bFound As Boolean = False
        Try

            enumSubtypes = subTypes.Subtypes

            strSubtypeName = enumSubtypes.Next(iCode)
            While Len(strSubtypeName) > 0
                If (iCode = subTypeCode) Then
                    bFound = True
                    returnStr = strSubtypeName
                    Exit While
                End If
                strSubtypeName = enumSubtypes.Next(iCode)
            End While

            If bFound = False Then returnStr = ""

        Catch ex As Exception
            returnStr = ""
        Finally

        End Try
        Return returnStr
    End Function

    'Summary: Given an ApLayers object, this will return the first table object based on specified Table Name
    'Inputs: Aplayers, TableName as string
    'Outputs: iTable or Nothing if cannot find table
    Public Shared Function GetTableFromApLayers(ByVal cApLayers As ApLayers, ByVal sTblName As String) As ITable
        '---------------------------------------------------------------------------
        Dim cApLayer As ApLayer, pFLayer As IFeatureLayer
        '---------------------------------------------------------------------------
        Try
            ' Looks the entry up by name, then tag name, then alias. An entry without a map layer
            ' returns its table; one with a layer returns that layer's feature class. A layer that
            ' is not a feature layer throws here and returns Nothing, as does no match.
            cApLayer = cApLayers.GetApLayerByName(sTblName)
            If cApLayer Is Nothing Then cApLayer = cApLayers.GetApLayerByTagName(sTblName)
            If cApLayer Is Nothing Then cApLayer = cApLayers.GetApLayerByAlias(sTblName)
            If cApLayer IsNot Nothing Then
                If cApLayer.pLayer Is Nothing Then
                    GetTableFromApLayers = cApLayer.pTable
                Else
                    pFLayer = cApLayer.pLayer
                    GetTableFromApLayers = pFLayer.FeatureClass()
                End If
            End If
        Catch ex As Exception
        End Try

    End Function

    'Returns Polygon object from the coordinate definitions (see paramater spec)
    '<xMin> = minimum x coordinate (left edge)
    '<yMin> = minimum y coordinate (bottom edge)
    '<xMax> = maximum x coordinate (right edge)
    '<yMax> = maximum y coordinate (top edge)
    Public Function MakePolygon(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) As IGeometry

        ' Builds the ring lower-left, upper-left, upper-right, lower-right and back to lower-left,
        ' which is clockwise, the orientation ArcObjects uses for outer rings. For example, (0, 0,
        ' 10, 5) gives an area of 50.
        Dim ptColl As IPointCollection, p1 As IPoint, p2 As IPoint, p3 As IPoint, p4 As IPoint

        'Create points that define your polygon
        ptColl = New ESRI.ArcGIS.Geometry.Polygon
        p1 = New ESRI.ArcGIS.Geometry.Point
        p2 = New ESRI.ArcGIS.Geometry.Point
        p3 = New ESRI.ArcGIS.Geometry.Point
        p4 = New ESRI.ArcGIS.Geometry.Point
        p1.PutCoords(xMin, yMin)
        p2.PutCoords(xMin, yMax)
        p3.PutCoords(xMax, yMax)
        p4.PutCoords(xMax, yMin)

        'Add points to the polygon
        ptColl.AddPoint(p1)
        ptColl.AddPoint(p2)
        ptColl.AddPoint(p3)
        ptColl.AddPoint(p4)
        ptColl.AddPoint(p1)

        Return ptColl

    End Function

    'Returns Polygon object from the coordinate definitions (see paramater spec)
    '<p1> = Lower left corner
    '<p2> = Upper left corner
    '<p3> = Upper right corner
    '<p4> = Lower right corner
    Public Function MakePolygon(ByVal p1 As IPoint, ByVal p2 As IPoint, ByVal p3 As IPoint, ByVal p4 As IPoint) As IGeometry

        ' Adds the four points in the order given and closes the ring with p1; points passed in
        ' the documented corner order give a clockwise ring.
        Dim ptColl As IPointCollection

        'Create points that define your polygon
        ptColl = New ESRI.ArcGIS.Geometry.Polygon
        'Add points to the polygon
        ptColl.AddPoint(p1)
        ptColl.AddPoint(p2)
        ptColl.AddPoint(p3)
        ptColl.AddPoint(p4)
        ptColl.AddPoint(p1)

        Return ptColl

    End Function

    'Returns an Layer whose DatasetName is the sLayerDatabaseName
    '<map> IMap object in which matching layers will search for
    '<sLayerDatabaseName> must be the  DatasetName of the layer as found in the database
    Public Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) As IFeatureLayer

        ' Compares the last dot segment of each feature class alias with sLayerDatabaseName,
        ' ignoring case. The search covers top-level layers and the direct children of top-level
        ' group layers. Exactly one match is returned; more than one shows a message and returns
        ' Nothing, as does no match.
        Try
            Dim sDatabaseLayerSplit() As String, nCount As Integer, nTotalCount As Integer
            Dim fc As IFeatureClass, pGroupLayer As IGroupLayer, pFeatureLayer As IFeatureLayer, pLayer As ILayer
            Dim pCompositeLayer As ICompositeLayer, i As Integer, j As Integer

            For i = 0 To map.LayerCount() - 1
                pLayer = map.Layer(i)
                If TypeOf pLayer Is IGroupLayer Then
                    pGroupLayer = pLayer
                    pCompositeLayer = pGroupLayer
                    For j = 0 To pCompositeLayer.Count - 1
                        If TypeOf pCompositeLayer.Layer(j) Is IFeatureLayer Then
                            pFeatureLayer = pCompositeLayer.Layer(j)
                            fc = pFeatureLayer.FeatureClass
                            If Not fc Is Nothing Then
                                sDatabaseLayerSplit = fc.AliasName.Split(".")
                                nCount = sDatabaseLayerSplit.GetLength(0) - 1   'starts at 0
                                If StrComp(sDatabaseLayerSplit(nCount), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                                    ReturnFeatureLayerByDatabaseName = pFeatureLayer
                                    nTotalCount = nTotalCount + 1
                                End If
                            End If
                        End If
                    Next j
                End If

                If TypeOf pLayer Is IFeatureLayer Then
                    pFeatureLayer = pLayer
                    fc = pFeatureLayer.FeatureClass
                    If Not fc Is Nothing Then
                        sDatabaseLayerSplit = fc.AliasName.Split(".")
                        nCount = sDatabaseLayerSplit.GetLength(0) - 1   'starts at 0
                        If StrComp(sDatabaseLayerSplit(nCount), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                            ReturnFeatureLayerByDatabaseName = pFeatureLayer
                            nTotalCount = nTotalCount + 1
                        End If
                    End If
                End If

            Next i
            If nTotalCount > 1 Then
                ShowMsg("More than one layer with same feature class name found in the map. Please remove the layer(s) and try again!", MsgBoxStyle.Information, "ReturnFeatureLayerByDatabaseName", False, -1)
                ReturnFeatureLayerByDatabaseName = Nothing
            End If

        Catch ex As System.Exception
            write2Log(ex.ToString, True)
            Return Nothing
        Finally

        End Try

    End Function

    'Summary: Opens objectclass given its workspace and featureclass name
    'Input: workspace as IWorkspace to look in
    '       featureClassName as string featureclass name
    'Output: IObjectClass or nothing
    Public Function OpenObjectClass(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal featureClassName As String) As ESRI.ArcGIS.Geodatabase.IObjectClass
        '---------------------------------------------------------------------------

        Try
            ' Searches the subsets of each feature dataset first, then every top-level dataset. It
            ' looks for an object class whose name's last dot segment equals featureClassName
            ' ignoring case, so "Catchment" matches "OWNER.Catchment". The first such match is
            ' returned; errors are logged and give Nothing.
            Dim pWorkspace As IFeatureWorkspace, enumDataset As IEnumDataset, sDatasetName() As String
            Dim pDataset As IDataset, pSubset As IEnumDataset, pSubDataset As IDataset, nCount As Integer, pObjectClass As IObjectClass
            pWorkspace = workspace
            enumDataset = workspace.Datasets(esriDatasetType.esriDTFeatureDataset)

            pDataset = enumDataset.Next
            Do Until pDataset Is Nothing
                pSubset = pDataset.Subsets
                pSubDataset = pSubset.Next
                Do Until pSubDataset Is Nothing
                    sDatasetName = pSubDataset.Name.Split(".")
                    nCount = sDatasetName.Length
                    If StrComp(featureClassName, sDatasetName(nCount - 1), CompareMethod.Text) = 0 Then
                        If TypeOf pSubDataset Is IObjectClass Then
                            pObjectClass = pSubDataset
                            OpenObjectClass = pObjectClass
                            Exit Function
                        End If
                    End If
                    pSubDataset = pSubset.Next
                Loop
                pDataset = enumDataset.Next
            Loop

            enumDataset = workspace.Datasets(esriDatasetType.esriDTAny)
            pDataset = enumDataset.Next
            Do Until pDataset Is Nothing
                sDatasetName = pDataset.Name.Split(".")
                nCount = sDatasetName.Length
                If StrComp(featureClassName, sDatasetName(nCount - 1), CompareMethod.Text) = 0 Then
                    If TypeOf pDataset Is IObjectClass Then
                        pObjectClass = pDataset
                        OpenObjectClass = pObjectClass
                        Exit Function
                    End If
                End If
                pDataset = enumDataset.Next
            Loop

        Catch ex As Exception
            write2Log(ex.ToString, True)
            OpenObjectClass = Nothing
        Finally

        End Try

    End Function

End Class

' Provides Shared helper routines used across the program, plus one instance method,
' ObjectToXMLNode. A single process-wide log file is opened by openLogFile, written through the
' write2Log overloads and closed by CloseLogFile. ShowMsg and showErrorMsg send their text to that
' log instead of a dialog whenever bSilent is True. Around the log sit helpers for Hashtables,
' registry values, file and folder paths, string splitting and escaping, elapsed time computed
' from DateTime ticks, and checks for whether database tables and columns exist, using
' DbProviderFactories. Reflection helpers move object state to and from XML, with child objects
' loading and saving themselves through methods named LoadXMLNode and ToXMLNode. Until openLogFile
' succeeds, every write2Log call writes nothing and returns 0.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports System.Reflection

Public Class ApConfigBasic
    ''' <summary>
    ''' Bound through Declare with an ANSI alias, so VB marshals the string arguments as ANSI text.
    ''' </summary>
    Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Long, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Long) As Long
    ''' <summary>
    ''' WinHelpA is exposed here as WinHelpSearch; OpenHelp calls it for .HLP files with
    ''' HELP_PARTIALKEY, passing the help topic as the dwData string.
    ''' </summary>
    Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hwnd As IntPtr, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer

    ''' <summary>
    ''' WinHelp command codes. Of these, only HELP_PARTIALKEY is used in this class, and it is
    ''' narrowed with CInt before being passed to WinHelpSearch.
    ''' </summary>
    Public Const HELP_PARTIALKEY As Long = &H105
    Public Const HELP_HELPONHELP As Integer = &H4
    Public Const HELP_QUIT As Integer = &H2
    Public Const HELP_INDEX As Integer = &H3
    ''' <summary>
    ''' OpenHelp calls this with command 0 and data 0 and returns its result to the caller.
    ''' </summary>
    Public Declare Function HtmlHelp Lib "hhctrl.ocx" Alias "HtmlHelpA" (ByVal hwndCaller As IntPtr, ByVal pszFile As String, ByVal uCommand As Integer, ByVal dwData As Integer) As Integer
    Public Const SW_SHOWNORMAL As Int32 = 1

    Public Const QT As String = "'"
    Public Const EQ As String = "="

    Public Const K_WEBDEBUG = "WebDebug"
    Public Const K_LOGFILE = "LogFile"
    Public Const K_Debug = "Debug"

    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const HKEY_USERS As Integer = &H80000003
    Private Const HKEY_CURRENT_CONFIG As Integer = &H80000005
    Private Const HKEY_DYN_DATA As Integer = &H80000006


    ''' <summary>
    ''' Maps friendly names onto the predefined registry root handles. RegValueSet and RegValueGet
    ''' act only on LocalMachine, CurrentUser and Users; Classes and CurrentConfig pass through
    ''' their Select Case without opening any key.
    ''' </summary>
    Public Enum E_REGROOT As Integer
        Classes = HKEY_CLASSES_ROOT
        CurrentUser = HKEY_CURRENT_USER
        LocalMachine = HKEY_LOCAL_MACHINE
        Users = HKEY_USERS
        CurrentConfig = HKEY_CURRENT_CONFIG
    End Enum
    ''' <summary>
    ''' Prefix that RegValueSet and RegValueGet place before any subkey that starts with a
    ''' backslash. It is a Shared field rather than a Const, so assigning it at run time redirects
    ''' all later registry calls.
    ''' </summary>
    Public Shared SUBKEY_ESRI As String = "Software\ESRI\"

    ''' <summary>
    ''' fLog and wLog form the one log shared by the whole process. openLogFile fills them only
    ''' while wLog is Nothing, write2Log writes through wLog, and CloseLogFile closes wLog and
    ''' resets both, so LogFileOpened and every logging call depend on this pair.
    ''' </summary>
    Protected Shared fLog As System.IO.FileStream
    Protected Shared wLog As System.IO.TextWriter
    ''' <summary>
    ''' Full path of the most recently opened log. CloseLogFile does not clear it, so LogFileName
    ''' still reports the old path after the log is closed.
    ''' </summary>
    Protected Shared m_LogFileName As String
    ''' <summary>
    ''' Cache filled on the first getAppPath call and reused afterwards.
    ''' </summary>
    Protected Shared m_AppPath As String

    ''' <summary>
    ''' Bit set of DebugType flags. It changes only through ProgDebugLevel or its alias WebDebug,
    ''' and neither can return it to 0 once it is set.
    ''' </summary>
    Private Shared mProgDebugLevel As Integer = 0

    ''' <summary>
    ''' When True, ShowMsg writes the message to the log with a time stamp instead of opening a
    ''' dialog. showErrorMsg goes through ShowMsg, so the same redirection applies to it.
    ''' </summary>
    Public Shared bSilent As Boolean = False

    ''' <summary>
    ''' Each member is a distinct power of two so flags can be OR-ed together into ProgDebugLevel;
    ''' for example, LogDSTime Or LogError gives 33.
    ''' </summary>
    Public Enum DebugType As Integer
        LogDSTime = 1
        ShowMsg1 = 2
        ShowMsg2 = 4
        WebDebug = 8
        WebDebugAppend = 16

        LogError = 32
    End Enum

    ''' <summary>
    ''' Rows of {find, replace} pairs that MakeString4Web applies in row order. None of the
    ''' replacement words contains a find character, so a later row never rewrites the output of an
    ''' earlier one.
    ''' </summary>
    Public Shared K_Value2Replace(,) As String = { _
                                                    {"&", "AND"}, _
                                                    {"=", "EQ"}, _
                                                    {"@", "AT"}, _
                                                    {"|", "Pipe"} _
                                                }


    ''' <summary>
    ''' Single-row table used by MakeString4SQL: each single quote becomes two single quotes.
    ''' </summary>
    Public Shared K_Value2ReplaceSQL(,) As String = { _
                                                    {"'", "''"} _
                                                }
    ''' <summary>
    ''' Returns sMsg with every single quote doubled, so it:s becomes it''s when the text is placed
    ''' inside a quoted SQL literal. Nothing and empty input come back unchanged.
    ''' </summary>
    Public Shared Function MakeString4SQL(ByVal sMsg As String) As String
        Dim i, n As Integer
        Dim FindValue, ReplaceValue As String
        Dim s As String = ""
        Try
            s = sMsg
            If Not sMsg Is Nothing AndAlso sMsg.Length > 0 Then
                ' Length of a two-dimensional array counts every cell, so halving it gives the
                ' number of {find, replace} rows: 1 for this table and 4 for K_Value2Replace.
                n = K_Value2ReplaceSQL.Length / 2
                For i = 0 To n - 1
                    FindValue = K_Value2ReplaceSQL(i, 0)
                    ReplaceValue = K_Value2ReplaceSQL(i, 1)
                    ' Text that lacks the find value skips Replace entirely.
                    If sMsg.Contains(FindValue) Then
                        sMsg = sMsg.Replace(FindValue, ReplaceValue)
                    End If
                Next
                s = sMsg
            End If
        Catch ex As Exception
            ' On failure, the message as rewritten so far is returned rather than an empty string.
            s = sMsg
        End Try
        Return s
    End Function
    ''' <summary>
    ''' Replaces &amp;, =, @ and | with AND, EQ, AT and Pipe, so a&amp;b=c becomes aANDbEQc and the
    ''' result contains none of those four characters. Nothing and empty input are returned as
    ''' given.
    ''' </summary>
    Public Shared Function MakeString4Web(ByVal sMsg As String) As String
        Dim i, n As Integer
        Dim FindValue, ReplaceValue As String
        Dim s As String = ""
        Try
            s = sMsg
            If Not sMsg Is Nothing AndAlso sMsg.Length > 0 Then
                ' 8 cells divided by 2 gives the 4 rows of K_Value2Replace.
                n = K_Value2Replace.Length / 2
                For i = 0 To n - 1
                    FindValue = K_Value2Replace(i, 0)
                    ReplaceValue = K_Value2Replace(i, 1)
                    If sMsg.Contains(FindValue) Then
                        sMsg = sMsg.Replace(FindValue, ReplaceValue)
                    End If
                Next
                s = sMsg
            End If
        Catch ex As Exception
            s = sMsg
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Process-wide debug level stored in mProgDebugLevel. WebDebug reads and writes this same
    ''' value.
    ''' </summary>
    Public Shared Property ProgDebugLevel() As Integer
        Get
            Return mProgDebugLevel
        End Get
        Set(ByVal Value As Integer)
            ' Zero and negative values are ignored. The first positive value is taken as is; after
            ' that, a new value is accepted only if it keeps every bit already set. From 3,
            ' setting 7 works because 7 And 3 = 3, while setting 1 is ignored because 1 And 7 = 1,
            ' which is not 7.
            If Value > 0 Then
                If mProgDebugLevel = 0 Then
                    mProgDebugLevel = Value
                Else
                    If (Value And mProgDebugLevel) = mProgDebugLevel Then
                        mProgDebugLevel = Value
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True between a successful openLogFile and CloseLogFile; this is the same test write2Log uses
    ''' before writing.
    ''' </summary>
    Public Shared ReadOnly Property LogFileOpened() As Boolean
        Get
            Return Not wLog Is Nothing
        End Get
    End Property
    ''' <summary>
    ''' Opens help according to the file extension and returns the HtmlHelp result, or -9999 when
    ''' HtmlHelp is not called: that is, for an empty file name or a .HLP file.
    ''' </summary>
    Public Shared Function OpenHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String, ByVal hwnd As Long, ByVal sOtherParams As String) As Long
        Dim rtn As Long = -9999
        Dim f As IntPtr
        Dim sFullHlp As String
        ' With no help file, the topic text itself is shown in a message box.
        If sHelpFileName = "" Then
            MsgBox(sHelpTopic)
        Else
            ' The extension test upper-cases the name and looks for .CHM anywhere in it, so the
            ' match ignores case.
            If InStr(UCase(sHelpFileName), ".CHM") > 0 Then
                If Trim(sHelpTopic) <> "" Then
                    f = 0
                    ' File name, topic and .htm are joined with nothing in between, so any
                    ' separator needed between the compiled help file and the page must already
                    ' end sHelpFileName or start sHelpTopic.
                    sFullHlp = sHelpFileName & sHelpTopic & ".htm"
                    rtn = HtmlHelp(f, sFullHlp, 0, 0)
                Else
                    rtn = HtmlHelp(0, sHelpFileName, 0, 0)
                End If
            ElseIf InStr(UCase(sHelpFileName), ".HLP") > 0 Then
                ' The WinHelp result is not stored, so this branch returns -9999; the topic is
                ' searched as a partial keyword.
                WinHelpSearch(New IntPtr(hwnd), sHelpFileName, CInt(HELP_PARTIALKEY), sHelpTopic)
            Else
                ' Any other extension is handed to HtmlHelp as a plain file with no topic.
                rtn = HtmlHelp(0, sHelpFileName, 0, 0)
            End If
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Opens the shared log in append mode and writes a start line. It returns True when a log is
    ''' open at the end, including when one was already open, in which case nothing changes. It
    ''' returns False only when both the chosen folder and the TEMP fallback fail.
    ''' </summary>
    Public Shared Function openLogFile(Optional ByVal LogFileHD As String = "Ap", Optional ByVal FilePath As String = "", Optional ByVal bAddTime As Boolean = True) As Boolean
        Dim bExist As Boolean
        Dim sPath As String
        Dim tNow As DateTime = DateTime.Now
        Dim sTime As String
        Dim sAppName As String

        Try
            ' With bAddTime, a padded time stamp from getDateTimeAsString is put into the file
            ' name, so each run at a different second gets its own file.
            If bAddTime Then
                sTime = getDateTimeAsString(tNow, True)
            Else
                sTime = ""

            End If
            ' An empty FilePath uses the TEMP folder, then the Personal folder if TEMP gives an
            ' empty string.
            If Trim(FilePath) = "" Then
                sPath = GetTempFolder()
                If sPath = "" Then
                    sPath = GetWindowFolder(Environment.SpecialFolder.Personal)
                End If
            Else
                sPath = FilePath
            End If

            ' A logfiles subfolder is added under sPath. The spelling is LogFiles when sPath
            ' already ends in a separator and logfiles otherwise; the case difference does not
            ' matter on a case-insensitive file system.
            sPath = IIf(Right(sPath, 1) = IO.Path.DirectorySeparatorChar, sPath & "LogFiles" & IO.Path.DirectorySeparatorChar, sPath & IO.Path.DirectorySeparatorChar & "logfiles" & IO.Path.DirectorySeparatorChar)

            sAppName = getAppName()
            ' A second call while a log is open keeps the earlier file and its name.
            If wLog Is Nothing Then
                Try
                    makeSureDirExist(sPath, bExist)
                    ' A header that already ends in .log, in any case, is used as the complete
                    ' file name, with no time stamp.
                    If LogFileHD.ToUpper().EndsWith(".LOG") Then
                        m_LogFileName = sPath & LogFileHD
                    Else
                        m_LogFileName = sPath & LogFileHD & sTime & ".log"
                    End If
                    ' Append mode keeps earlier content when the same file name is reused, as
                    ' happens with a fixed .log header or with bAddTime False.
                    fLog = New IO.FileStream(m_LogFileName, IO.FileMode.Append)
                    wLog = New IO.StreamWriter(fLog)

                    ' Flushing right after the start line puts it on disk even if the process ends
                    ' before the next write.
                    wLog.WriteLine(sAppName & " started @" & DateTime.Now & " " & sPath)
                    wLog.Flush()
                Catch ex As Exception

                    ' Fallback when the first folder fails: TEMP\LogFiles, or Personal\LogFiles if
                    ' TEMP does not exist. Here the time stamp and .log are added even when the
                    ' header already ends in .log.
                    sPath = Environment.GetEnvironmentVariable("TEMP")
                    If Not dirExist(sPath) Then
                        sPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                    End If

                    sPath = IIf(sPath.EndsWith("\"), sPath, sPath & "\")
                    sPath = sPath & "LogFiles\"
                    makeSureDirExist(sPath, bExist)
                    m_LogFileName = sPath & LogFileHD & sTime & ".log"
                    fLog = New IO.FileStream(m_LogFileName, IO.FileMode.Append)
                    wLog = New IO.StreamWriter(fLog)
                    wLog.WriteLine(sAppName & " started @" & DateTime.Now & ", " & sPath)
                    wLog.Flush()
                End Try
            End If

            Return True
        Catch ex As Exception

        End Try
        Return False

    End Function


    ''' <summary>
    ''' Builds a digits-only stamp from year, month, day, hour, minute and second, and also returns
    ''' each component, milliseconds included, through the ByRef arguments. Milliseconds are not
    ''' written into the string.
    ''' </summary>
    Public Shared Function getDateTimeAsString(ByVal d As DateTime, Optional ByVal bPad0 As Boolean = False, Optional ByRef yr As Integer = 0, Optional ByRef mon As Integer = 0, Optional ByRef day As Integer = 0, Optional ByRef hr As Integer = 0, Optional ByRef min As Integer = 0, Optional ByRef s As Integer = 0, Optional ByRef ms As Integer = 0) As String
        Dim sSB As System.Text.StringBuilder

        yr = d.Year
        mon = d.Month
        day = d.Day
        hr = d.Hour
        min = d.Minute
        s = d.Second
        ms = d.Millisecond

        sSB = New System.Text.StringBuilder(CStr(yr))
        ' Padding covers month, day, hour and minute but not seconds. For month 3, day 5, hour 7,
        ' minute 8 and second 9, the year is followed by 03050708 and then 9; without bPad0 it is
        ' followed by 35789.
        If bPad0 Then
            sSB.Append(IIf(mon < 10, "0" & mon, CStr(mon)))
            sSB.Append(IIf(day < 10, "0" & day, CStr(day)))
            sSB.Append(IIf(hr < 10, "0" & hr, CStr(hr)))
            sSB.Append(IIf(min < 10, "0" & min, CStr(min)))
            sSB.Append(CStr(s))
        Else
            sSB.Append(CStr(mon))
            sSB.Append(CStr(day))
            sSB.Append(CStr(hr))
            sSB.Append(CStr(min))
            sSB.Append(CStr(s))
        End If

        Return sSB.ToString
    End Function

    ''' <summary>
    ''' Adds an optional time stamp and elapsed time to the message, then hands it to ShowMsg. A
    ''' dialog therefore appears unless bSilent is set, in which case ShowMsg writes the message to
    ''' the log.
    ''' </summary>
    Public Shared Sub showErrorMsg(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1)
        Try
            Dim bWrite2Log As Boolean = False
            If bAddTime Then
                sMsg = sMsg & " @" & DateTime.Now
            End If
            If nTime > 0 Then
                'add ds time
                Dim dsTime As DateTime = DateTime.Now
                ' nTime is a DateTime.Ticks value taken earlier. The tick difference divided by
                ' 10^7 gives seconds, so 25,000,000 elapsed ticks append ds=2.5s.
                sMsg = sMsg & " ds=" & (dsTime.Ticks - nTime) / (10 ^ 7) & "s"
            End If

            If Not bWrite2Log Then
                ApConfigBasic.ShowMsg(sMsg, MsgBoxStyle.OkOnly)
            Else
                write2Log(sMsg)
            End If
        Catch ex As Exception
            write2Log("showErrorMsg: " & ex.ToString, True)
        End Try
    End Sub
    ''' <summary>
    ''' Forwards to the three-argument write2Log, which puts any time stamp before the message.
    ''' </summary>
    Public Shared Function logTheTime(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1) As Integer
        write2Log(sMsg, bAddTime, nTime)
    End Function
    ''' <summary>
    ''' The shorter overloads fill in defaults (no time stamp, nTime -1, time before message) and
    ''' end in the four-argument version.
    ''' </summary>
    Public Shared Function write2Log(ByVal sMsg As String) As Integer
        Return write2Log(sMsg, False)
    End Function
    Public Shared Function write2Log(ByVal sMsg As String, ByVal bAddTime As Boolean) As Integer
        Return write2Log(sMsg, bAddTime, -1)
    End Function
    Public Shared Function write2Log(ByVal sMsg As String, ByVal bAddTime As Boolean, ByVal nTime As Long) As Integer
        Return write2Log(sMsg, bAddTime, nTime, True)
    End Function

    ''' <summary>
    ''' Writes one line to the shared log and returns its length in characters. It returns -1 if
    ''' writing fails and 0 when no log is open, because the function then ends without a Return.
    ''' </summary>
    Public Shared Function write2Log(ByVal sMsg As String, ByVal bAddTime As Boolean, ByVal nTime As Long, ByVal bTimeBeforeMsg As Boolean) As Integer
        Dim nLen As Integer
        If Not wLog Is Nothing Then
            Try
                ' bTimeBeforeMsg chooses between a leading time stamp followed by a space and a
                ' trailing @ time stamp.
                If bAddTime Then
                    If Not bTimeBeforeMsg Then
                        sMsg = sMsg & " @" & DateTime.Now
                    Else
                        sMsg = DateTime.Now & " " & sMsg
                    End If
                End If
                ' Same tick arithmetic as showErrorMsg: a non-positive nTime adds nothing, a
                ' positive one appends elapsed seconds.
                If nTime > 0 Then
                    'add ds time
                    Dim dsTime As DateTime = DateTime.Now
                    sMsg = sMsg & " ds=" & (dsTime.Ticks - nTime) / (10 ^ 7) & "s"
                End If
                wLog.WriteLine(sMsg)
                ' Every line is flushed at once, so the file shows each message even if the
                ' process stops before CloseLogFile.
                wLog.Flush()
                nLen = Len(sMsg)
            Catch ex As Exception
                nLen = -1
            End Try
            Return nLen
        End If
    End Function

    ''' <summary>
    ''' Folder of the executing assembly, ending with a directory separator; it is computed once and
    ''' then served from m_AppPath.
    ''' </summary>
    Public Shared Function getAppPath() As String
        If m_AppPath = "" Then
            Dim p As String
            p = System.Reflection.Assembly.GetExecutingAssembly.Location
            ' Left up to the last separator keeps that separator, so callers can append a file
            ' name directly.
            p = Left(p, InStrRev(p, IO.Path.DirectorySeparatorChar))
            m_AppPath = p
        End If
        Return m_AppPath
    End Function

    ''' <summary>
    ''' Returns the part of the executing assembly path after the last directory separator, that is,
    ''' the assembly file name with its extension.
    ''' </summary>
    Public Shared Function getAppName() As String
        Dim sPara As String
        Dim sPath As String
        sPath = System.Reflection.Assembly.GetExecutingAssembly.Location
        sPara = Right(sPath, Len(sPath) - InStrRev(sPath, IO.Path.DirectorySeparatorChar))
        Return sPara
    End Function
    ''' <summary>
    ''' Cuts the assembly file name at its first dot, so a name of the form A.B.dll gives A. This
    ''' value is the namespace prefix that ObjectFromXMLNode tries when a child type name alone does
    ''' not resolve.
    ''' </summary>
    Public Shared Function getAppNameBase() As String
        Dim sName As String = getAppName()
        Try
            ' IndexOf > 0 leaves a name that starts with a dot, or has no dot, unchanged.
            If sName.IndexOf(".") > 0 Then
                sName = sName.Substring(0, sName.IndexOf("."))
            End If
        Catch ex As Exception
        End Try
        Return sName
    End Function

    ''' <summary>
    ''' Returns False both for a missing folder and for a path DirectoryInfo rejects.
    ''' </summary>
    Public Shared Function dirExist(ByVal sPath As String) As Boolean
        Try
            Dim s As System.IO.DirectoryInfo
            s = New System.IO.DirectoryInfo(sPath)
            Return s.Exists
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' bExist reports whether the folder existed before the call, so it stays False after the
    ''' folder is created here. The returned DirectoryInfo is Nothing, and bExist False, when
    ''' creation or path parsing fails.
    ''' </summary>
    Public Shared Function makeSureDirExist(ByVal sPath As String, ByRef bExist As Boolean) As System.IO.DirectoryInfo
        Try
            Dim s As System.IO.DirectoryInfo
            s = New System.IO.DirectoryInfo(sPath)
            bExist = s.Exists
            If Not bExist Then
                s = System.IO.Directory.CreateDirectory(sPath)
            End If
            Return s
        Catch ex As Exception

        End Try
        bExist = False
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False both for a missing file and for an invalid path.
    ''' </summary>
    Public Shared Function fileExist(ByVal fileName As String) As Boolean
        Try
            Dim f As New IO.FileInfo(fileName)
            Return f.Exists
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the file name with its extension, and fills filePath, fileNameMain and fileExt
    ''' through ByRef arguments.
    ''' </summary>
    Public Shared Function getFileName(ByVal fileFullName As String, Optional ByRef filePath As String = "", Optional ByRef fileNameMain As String = "", Optional ByRef fileExt As String = "") As String
        Dim bExist As Boolean
        Dim s As System.IO.FileInfo
        Dim i As Integer
        Dim sName As String = ""
        Try
            ' getFileInfo returns Nothing for a path FileInfo rejects; reading Name then throws,
            ' which moves the work to the string fallback below.
            s = getFileInfo(fileFullName, bExist)
            sName = s.Name
            ' DirectoryName comes without a trailing separator, while the fallback path below
            ' keeps the trailing backslash.
            filePath = s.DirectoryName
        Catch ex As Exception
            ' Fallback splits at the last backslash. If there is none, sName stays empty and the
            ' ByRef outputs are left as passed in.
            i = InStrRev(fileFullName, "\")
            If i > 0 Then
                filePath = Left(fileFullName, i)
                sName = Right(fileFullName, Len(fileFullName) - Len(filePath))
            End If
        End Try

        Try
            If sName <> "" Then
                ' The split is at the first dot: a name of the form a.b.txt gives main a and
                ' extension b.txt. With no dot, Left receives length -1 and raises, and the empty
                ' catch leaves fileNameMain and fileExt as they were.
                i = InStr(sName, ".")
                fileNameMain = Left(sName, i - 1)
                fileExt = Right(sName, Len(sName) - i)
            End If
        Catch ex As Exception

        End Try
        Return sName
    End Function
    ''' <summary>
    ''' Unlike getFileName, this has no error handling, so a path FileInfo rejects raises to the
    ''' caller.
    ''' </summary>
    Public Shared Function GetFilePath(ByVal sFile As String) As String
        Dim s As System.IO.FileInfo
        s = New System.IO.FileInfo(sFile)
        Return s.DirectoryName
    End Function
    ''' <summary>
    ''' Returns Nothing with bExist False when the path cannot be parsed.
    ''' </summary>
    Public Shared Function getFileInfo(ByVal fileName As String, ByRef bExist As Boolean) As System.IO.FileInfo
        Dim f As System.IO.FileInfo = Nothing
        Try
            f = New IO.FileInfo(fileName)


            bExist = f.Exists
        Catch ex As Exception
            bExist = False
        End Try
        Return f
    End Function
    Public Shared ReadOnly Property LogFileName() As String
        Get
            Return m_LogFileName
        End Get
    End Property
    ''' <summary>
    ''' Writes the stop line before closing, because write2Log does nothing once wLog is Nothing.
    ''' Clearing both fields afterwards lets a later openLogFile start a new log.
    ''' </summary>
    Public Shared Function CloseLogFile() As Boolean
        Dim bOK As Boolean = True
        Try
            If Not wLog Is Nothing Then
                write2Log(System.Reflection.Assembly.GetExecutingAssembly.Location & " Application stopped ", True)
                wLog.Flush()
                ' Closing the StreamWriter also closes the FileStream it wraps, so fLog is only
                ' dropped, not closed separately.
                wLog.Close()
                wLog = Nothing
                fLog = Nothing
            End If
        Catch ex As Exception
            bOK = False
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Shows sMsg in a message box with optional title, time stamp and elapsed time, and returns
    ''' the button pressed. In silent mode, or if the dialog throws, the result is Ok.
    ''' </summary>
    Public Shared Function ShowMsg(ByVal sMsg As String, Optional ByVal btn As Microsoft.VisualBasic.MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal sTitle As String = "", Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1) As MsgBoxResult
        Dim tStart As Long
        Dim tEnd As DateTime
        Dim rtn As MsgBoxResult = MsgBoxResult.Ok

        tStart = DateTime.Now.Ticks

        Try
            ' The time stamp and elapsed-time suffix are added only on the dialog path; silent
            ' mode logs the raw message with a leading time stamp instead.
            If Not bSilent Then
                If bAddTime Then
                    sMsg = sMsg & " @" & DateTime.Now
                End If
                If nTime > 0 Then
                    'add ds time
                    tEnd = DateTime.Now
                    sMsg = sMsg & " ds=" & (tEnd.Ticks - nTime) / (10 ^ 7) & "s"
                End If

                If sTitle <> "" Then
                    rtn = MsgBox(sMsg, btn, sTitle)
                Else
                    'expense 280ms
                    rtn = MsgBox(sMsg, btn)
                End If

            Else
                ' Logged with a time stamp because no dialog records when the message happened.
                write2Log(sMsg, True)
            End If


        Catch ex As Exception

        End Try
        Return rtn
    End Function

    'Overload HashtableAddValue
    'iOverwrite   0 => keep existing key
    '             1 => overwrite
    '             2 => append value
    Public Shared Function HashtableAddValue2(ByVal htParams As Hashtable, ByVal key As Object, ByVal value As Object, Optional ByVal iOverwrite As Integer = 0) As Integer

        ' Returns 0 both when the key was new and when mode 0 leaves an existing key, so the
        ' result alone does not separate those cases. It returns -1 when htParams or key is
        ' Nothing.
        Dim tStart As Long = DateTime.Now.Ticks
        Dim rtn As Integer = 0
        Dim sTmp As String
        Try
            If htParams.ContainsKey(key) Then
                If iOverwrite = 1 Then
                    htParams.Remove(key)
                    htParams.Add(key, value)
                    rtn = 1
                ElseIf iOverwrite = 2 Then
                    'append
                    sTmp = CStr(htParams(key))
                    ' Append joins the string form of the old value and the new value, so old ab
                    ' plus cd stores abcd.
                    sTmp = sTmp & value
                    'incase sTmp length=0 or null
                    htParams.Remove(key)
                    ' Remove followed by Add replaces the entry; the key's position in enumeration
                    ' is not preserved.
                    htParams.Add(key, sTmp)
                    rtn = 2
                End If
            Else
                htParams.Add(key, value)
                rtn = 0
            End If
        Catch ex As Exception
            rtn = -1
        End Try

        Return rtn
    End Function

    ''' <summary>
    ''' Adds key and value without disturbing an existing entry unless bOverwrite is set. Returns 0
    ''' for a new key, 1 when replaced, 2 when the existing value is kept, and -1 on error such as a
    ''' Nothing table or key.
    ''' </summary>
    Public Shared Function HashtableAddValue(ByVal htParams As Hashtable, ByVal key As Object, ByVal value As Object, Optional ByVal bOverwrite As Boolean = False) As Integer

        Dim tStart As Long = DateTime.Now.Ticks
        Dim rtn As Integer = 0
        Try
            If htParams.ContainsKey(key) Then
                If bOverwrite Then
                    htParams.Remove(key)
                    htParams.Add(key, value)
                    rtn = 1
                Else
                    rtn = 2
                End If
            Else
                htParams.Add(key, value)
                rtn = 0
            End If
        Catch ex As Exception
            rtn = -1
        End Try

        Return rtn
    End Function

    'Change case sensitive key to noncase sensitive
    Public Shared Function HashtableGetValue(ByVal htParams As Hashtable, ByVal key As Object, Optional ByVal defaultReturn As Object = Nothing, Optional ByVal bCaseSensitive As Boolean = True) As Object
        Dim pr As DictionaryEntry
        Dim rtn As Object = Nothing
        Dim sKey As String

        Try
            ' The case-insensitive lookup walks every entry, comparing trimmed upper-case text,
            ' and takes the first match. Hashtable enumeration order is not defined, so keys
            ' differing only in case or spacing may match either entry.
            If Not bCaseSensitive Then

                For Each pr In htParams
                    sKey = pr.Key
                    If Trim(UCase(sKey)) = Trim(UCase(key)) Then
                        rtn = pr.Value
                        Exit For
                    End If
                Next
            Else
                ' A missing key yields Nothing here, not defaultReturn; defaultReturn is used only
                ' when an exception is raised.
                rtn = htParams(key)
            End If

        Catch ex As Exception
            rtn = defaultReturn
        End Try
        Return rtn
    End Function
    ''' <summary>
    ''' Returns defaultReturn for a missing key, a Nothing value or a failed lookup; otherwise it
    ''' returns the value converted with CStr.
    ''' </summary>
    Public Shared Function HashtableGetString(ByVal htParams As Hashtable, ByVal key As Object, Optional defaultReturn As String = "") As String
        Dim oValue As Object
        Try
            oValue = htParams(key)
            If oValue Is Nothing Then
                Return defaultReturn
            End If
            Return CStr(oValue)
        Catch ex As Exception
            'incase not in hashtable
            Return defaultReturn
        End Try
    End Function

    ''' <summary>
    ''' CInt rounds to even, so a stored 2.5 or "2.5" comes back as 2. Text that cannot convert,
    ''' such as "abc", falls into the catch and returns defaultReturn.
    ''' </summary>
    Public Shared Function HashtableGetInteger(ByVal htParams As Hashtable, ByVal key As Object, Optional ByVal defaultReturn As Integer = 0) As Integer
        Dim oValue As Object
        Try
            oValue = htParams(key)
            If oValue Is Nothing Then
                Return defaultReturn
            End If
            Return CInt(oValue)
        Catch ex As Exception
            'incase not in hashtable
            Return defaultReturn
        End Try
    End Function

    ''' <summary>
    ''' Missing keys, Nothing values and values CDbl cannot convert all return defaultReturn.
    ''' </summary>
    Public Shared Function HashtableGetDouble(ByVal htParams As Hashtable, ByVal key As Object, Optional ByVal defaultReturn As Double = 0) As Double
        Dim oValue As Object
        Try
            oValue = htParams(key)
            If oValue Is Nothing Then
                Return defaultReturn
            Else
                Return CDbl(oValue)
            End If

        Catch ex As Exception
            Return defaultReturn
        End Try
    End Function

    ''' <summary>
    ''' Joins the keys in Hashtable enumeration order. With bAddIndex, the index and delimiter are
    ''' written in place of the separator, so keys A and B give 0,A1,B instead of A,B.
    ''' </summary>
    Public Shared Function HashtableKeys2String(ByVal htParams As Hashtable, Optional ByVal sDel As String = ",", Optional ByVal bAddIndex As Boolean = False) As String
        Dim de As DictionaryEntry
        Dim sKey As String
        Dim s As String = ""
        Dim i As Integer = 0

        Try
            If sDel = "" Then
                sDel = ","
            End If
            For Each de In htParams
                Try
                    ' A key that cannot be turned into a string is written as its type name plus
                    ' the exception text, so one bad key does not stop the listing.
                    sKey = de.Key
                Catch ex As Exception
                    sKey = de.Key.GetType().ToString & ", " & ex.ToString
                End Try

                If s = "" Then
                    s = IIf(bAddIndex, CStr(i) & sDel, "") & sKey
                Else
                    s = s & IIf(bAddIndex, CStr(i) & sDel, sDel) & sKey
                End If
                i += 1
            Next
        Catch ex As Exception
            ' On failure the whole result is replaced by the error message and stack trace.
            s = ex.Message & ", " & ex.StackTrace
        End Try

        Return s
    End Function

    ''' <summary>
    ''' Writes Value under KeyName, opening the subkey for writing and creating it when absent.
    ''' Returns False only when an exception is raised; the key is closed in Finally in every case.
    ''' </summary>
    Public Shared Function RegValueSet(ByVal RegRoot As E_REGROOT, ByVal SubKey As String, ByVal KeyName As Object, ByVal Value As Object) As Boolean
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Dim tStart As Long = DateTime.Now.Ticks
        RegValueSet = True
        Try

            ' An empty subkey falls back to the built-in default path. RegValueGet uses the same
            ' default, so paired calls with an empty subkey touch the same key.
            If SubKey = "" Then
                SubKey = "Software\ESRI\GeneralApp"
            End If
            ' A subkey beginning with a backslash is treated as relative and prefixed with
            ' SUBKEY_ESRI.
            If SubKey.IndexOf("\") = 0 Then
                SubKey = ApConfigBasic.SUBKEY_ESRI & SubKey
            End If
            ' Only these three roots are handled; for Classes or CurrentConfig, reg stays Nothing,
            ' nothing is written and the function still returns True.
            Select Case RegRoot 'in asp, for IIS application to access rp.
                Case E_REGROOT.LocalMachine
                    reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SubKey, True)
                    If reg Is Nothing Then
                        reg = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SubKey)
                    End If
                Case E_REGROOT.CurrentUser
                    reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SubKey, True)
                    If reg Is Nothing Then
                        reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SubKey)
                    End If
                Case E_REGROOT.Users
                    reg = Microsoft.Win32.Registry.Users.OpenSubKey(SubKey, True)
                    If reg Is Nothing Then
                        reg = Microsoft.Win32.Registry.Users.CreateSubKey(SubKey)

                    End If
            End Select
            If Not reg Is Nothing Then
                reg.SetValue(KeyName, Value)
            End If
            RegValueSet = True
        Catch ex As Exception
            RegValueSet = False
        Finally
            If Not reg Is Nothing Then
                reg.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Reads KeyName from the subkey, opened read-only, closing the key in Finally. DefaultValue is
    ''' returned when the value is absent or an exception occurs.
    ''' </summary>
    Public Shared Function RegValueGet(ByVal RegRoot As E_REGROOT, ByVal SubKey As String, ByVal KeyName As Object, ByVal DefaultValue As Object) As Object
        'if subkey ="" => esri\generalapp
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Dim tStart As Long = DateTime.Now.Ticks
        Dim rtn As Object = Nothing

        Try

            If SubKey = "" Then
                SubKey = "Software\ESRI\GeneralApp"
            End If
            If SubKey.IndexOf("\") = 0 Then
                SubKey = ApConfigBasic.SUBKEY_ESRI & SubKey
            End If
            Select Case RegRoot 'in asp, for IIS application to access rp.
                Case E_REGROOT.LocalMachine
                    reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SubKey)
                Case E_REGROOT.CurrentUser
                    reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SubKey)
                Case E_REGROOT.Users
                    reg = Microsoft.Win32.Registry.Users.OpenSubKey(SubKey)
            End Select
            ' When the subkey itself does not exist, reg is Nothing and the result is Nothing
            ' rather than DefaultValue.
            If Not reg Is Nothing Then
                rtn = reg.GetValue(KeyName, DefaultValue)
            End If

        Catch ex As Exception

            rtn = DefaultValue
        Finally
            If Not reg Is Nothing Then
                reg.Close()
            End If
        End Try

        Return rtn

    End Function
    ''' <summary>
    ''' Same lookup as RegValueGet, but the result passes through a String variable, so a numeric
    ''' registry value is returned as text.
    ''' </summary>
    Public Shared Function RegValueGetString(ByVal RegRoot As E_REGROOT, ByVal SubKey As String, ByVal KeyName As Object, ByVal DefaultValue As Object) As Object
        Dim rtn As String
        Dim tStart As Long = DateTime.Now.Ticks

        Try

            rtn = RegValueGet(RegRoot, SubKey, KeyName, DefaultValue)
        Catch ex As Exception

            ' Reached when the value cannot become a String, for example a binary registry value.
            rtn = DefaultValue
        End Try

        Return rtn


    End Function

    ''' <summary>
    ''' Formats the elapsed time from getDS and appends sUnit. 25,000,000 ticks with the defaults
    ''' gives 2.50s; TicksPerUnit 10,000 gives milliseconds, because a tick is 100 nanoseconds.
    ''' </summary>
    Public Shared Function getDSMsg(ByVal dsStart As Long, Optional ByVal dsEnd As Long = -1, Optional ByVal TicksPerUnit As Long = 10 ^ 7, Optional ByVal sformat As String = "0.00", Optional ByVal sUnit As String = "s") As String
        ' Only an explicitly empty format is replaced, and with three decimals rather than the
        ' default two.
        If sformat = "" Then
            sformat = "0.000"
        End If
        Dim dcnt As Double
        Dim s As String
        Try
            dcnt = getDS(dsStart, dsEnd, TicksPerUnit)
            s = Format(dcnt, sformat)
        Catch ex As Exception
            ' A format string Format rejects falls back to four decimals.
            s = Format(dcnt, "0.0000")
        End Try
        Return s & sUnit
    End Function

    ' null arg = 10 ^ 7
    Public Shared Function getDS(ByVal dsStart As Long, Optional ByVal dsEnd As Long = -1, Optional ByVal TicksPerUnit As Long = 10 ^ 7) As Double
        ' Returns (dsEnd - dsStart) / TicksPerUnit as a Double. A non-positive dsEnd means now,
        ' and a non-positive TicksPerUnit means seconds.
        If TicksPerUnit <= 0 Then
            TicksPerUnit = 10 ^ 7
        End If
        If dsEnd <= 0 Then
            dsEnd = DateTime.Now.Ticks
        End If
        Dim rtn As Double = (dsEnd - dsStart) / TicksPerUnit
        Return rtn

    End Function


    ''' <summary>
    ''' Alias for ProgDebugLevel, so the same grow-only rule applies to values set through it.
    ''' </summary>
    Public Shared Property WebDebug() As Integer
        Get
            Return ApConfigBasic.ProgDebugLevel
        End Get
        Set(ByVal Value As Integer)
            ApConfigBasic.ProgDebugLevel = Value
        End Set
    End Property


    ''' <summary>
    ''' Looks up the value of the enum member named pName, comparing names with late-bound equality.
    ''' </summary>
    Public Shared Function EnumGetValue(ByVal pEnum As Type, ByVal pName As Object) As Object
        Dim cNames As System.Array = Nothing
        Dim cValues As System.Array = Nothing
        Dim tStart As Long = DateTime.Now.Ticks
        Dim cnt, i As Integer
        Dim s As Object
        Dim pValue As Object = Nothing

        Try
            cnt = EnumsGet(pEnum, cNames, cValues)

            ' The loop bound equals the name count. If no name matches before the end, indexing
            ' past the last element raises, and the catch returns an empty string instead of
            ' Nothing.
            For i = 0 To cnt
                s = cNames(i)
                If s = pName Then
                    pValue = cValues(i)
                    Exit For
                End If
            Next
        Catch ex As Exception

            pValue = ""
        End Try

        Return pValue
    End Function

    ''' <summary>
    ''' Reverse of EnumGetValue: finds the first name whose value equals pValue. An unmatched value
    ''' likewise ends in the catch with an empty string.
    ''' </summary>
    Public Shared Function EnumGetName(ByVal pEnum As Type, ByVal pValue As Object) As Object
        Dim cNames As System.Array = Nothing
        Dim cValues As System.Array = Nothing
        Dim cnt, i As Integer
        Dim v As Object
        Dim pName As Object = Nothing

        Try
            cnt = EnumsGet(pEnum, cNames, cValues)

            For i = 0 To cnt
                v = cValues(i)
                If v = pValue Then
                    pName = cNames(i)
                    Exit For
                End If
            Next
        Catch ex As Exception
            pName = ""
        End Try
        Return pName
    End Function

    ''' <summary>
    ''' Fills names and values in matching order and returns their count, or -1 when pEnum is not an
    ''' enum type.
    ''' </summary>
    Public Shared Function EnumsGet(ByVal pEnum As System.Type, ByRef cNames As System.Array, ByRef cValues As System.Array) As Integer
        Dim cnt As Integer
        Try
            cNames = [Enum].GetNames(pEnum)
            cValues = [Enum].GetValues(pEnum)
            cnt = cNames.Length
            Return cnt
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Copies every entry of htAdditionalParams into htSource without overwriting keys htSource
    ''' already has. It returns htSource itself, changed in place, or a new table when htSource is
    ''' Nothing.
    ''' </summary>
    Public Shared Function HashtableAppend(ByVal htAdditionalParams As Hashtable, ByVal htSource As System.Collections.Hashtable) As Hashtable
        Dim pr As DictionaryEntry
        Dim tStart As Long = DateTime.Now.Ticks
        Try
            If htSource Is Nothing Then
                htSource = New Hashtable
            End If
            ' A Nothing htAdditionalParams raises here; the error is logged and htSource is
            ' returned without additions.
            For Each pr In htAdditionalParams
                HashtableAddValue(htSource, pr.Key, pr.Value)
            Next
        Catch ex As Exception
            write2Log("HashtableAppend: " & ex.ToString, True)
        End Try
        Return htSource

    End Function
    ''' <summary>
    ''' Produces numbered lines such as 0. a [=] 1, joined by CR LF, using Object2String for keys
    ''' and values. An entry that throws adds an error line in place of its text.
    ''' </summary>
    Public Shared Function HashtableToString(ByVal htParams As Hashtable) As String
        Dim pr As DictionaryEntry
        Dim tStart As Long = DateTime.Now.Ticks
        Dim cnt As Integer
        Dim s As String = ""
        Try

            For Each pr In htParams
                Try
                    ' The text restarts whenever it is still blank, so the first non-empty entry
                    ' never gets a leading line break.
                    If cnt = 0 Or s.Trim.Equals("") Then
                        s = cnt & ". " & Object2String(pr.Key) & " [=] " & Object2String(pr.Value)
                    Else
                        s = s & vbCrLf & cnt & ". " & Object2String(pr.Key) & " [=] " & Object2String(pr.Value)
                    End If
                    cnt += 1
                Catch ex As Exception
                    s = s & vbCrLf & cnt & ". " & ex.Message & ", " & ex.StackTrace

                End Try
            Next
        Catch ex As Exception
            s = s & vbCrLf & cnt & ". " & ex.Message & ", " & ex.StackTrace

        End Try

        Return s
    End Function
    ''' <summary>
    ''' Strings, numbers and dates are returned as their text; any other object, for example a
    ''' Hashtable, is returned as its type name, such as Hashtable.
    ''' </summary>
    Public Shared Function Object2String(ByVal d As Object) As String


        Try
            If TypeOf (d) Is String Or IsNumeric(d) Or TypeOf (d) Is DateTime Then
                Return CStr(d)
            End If
            Return TypeName(d)
        Catch ex As Exception
            Return TypeName(d) & ", " & ex.ToString
        End Try

    End Function
    Public Shared Function getExMsg(ByVal ex As Exception) As String
        Return ex.Message & "," & ex.StackTrace

    End Function

    ''' <summary>
    ''' Returns False and the string form in s when CStr can convert o. It returns True when o is a
    ''' plain System.Object, when o is Nothing (GetType raises) or when CStr rejects it, as it does
    ''' for arrays and most class instances. The XML and description routines use this to split
    ''' simple values from nested objects.
    ''' </summary>
    Public Shared Function IsTypeObject(ByVal o As Object, ByRef s As String) As Boolean
        Try
            If o.GetType.Name = "Object" Then
                Return True
            End If
            s = CStr(o)
            Return False
        Catch ex As Exception
            s = ""
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Pads ss on the left with copies of s until it reaches iLen characters: 7 becomes 007, and
    ''' longer text is returned unchanged. A multi-character s is repeated once per missing
    ''' character.
    ''' </summary>
    Public Shared Function GetIndexString(ByVal ss As String, Optional ByVal iLen As Integer = 3, Optional ByVal s As String = "0") As String
        Dim sLen As Integer
        Dim rtn As String = ""
        Dim i As Integer
        Try
            sLen = Len(ss)
            If sLen < iLen Then
                For i = 0 To iLen - sLen - 1
                    rtn = rtn & s
                Next
            End If
            rtn = rtn & ss
        Catch ex As Exception
            rtn = ss
        End Try
        Return rtn
    End Function
    ''' <summary>
    ''' Returns the TEMP environment variable or, when it is not defined, the user's Personal
    ''' folder.
    ''' </summary>
    Public Shared Function GetTempFolder() As String
        Dim spath As String = ""
        Try
            spath = Environment.GetEnvironmentVariable("TEMP")
            If spath Is Nothing Then
                spath = GetWindowFolder(Environment.SpecialFolder.Personal)
            End If
        Catch ex As Exception
            spath = GetWindowFolder(Environment.SpecialFolder.Personal)
        End Try

        Return spath
    End Function
    ''' <summary>
    ''' Returns an empty string when the folder path cannot be obtained.
    ''' </summary>
    Public Shared Function GetWindowFolder(ByVal EnumFolderName As Environment.SpecialFolder) As String
        Dim spath As String = ""
        Try
            spath = Environment.GetFolderPath(EnumFolderName)
        Catch ex As Exception
            spath = ""
        End Try

        Return spath
    End Function
    ''' <summary>
    ''' Fills pObjectIn from an XML element. Each attribute sets the public property or field of the
    ''' same name, and each child element becomes a new object that loads itself through
    ''' LoadXMLNode. Returns False only when an error escapes the per-member handlers.
    ''' </summary>
    Public Shared Function ObjectFromXMLNode(ByVal pObjectIn As Object, ByVal pNode As XmlNode) As Boolean
        Dim pXMLAtrribute As XmlAttribute
        Dim oType As Type
        Dim oInputValue(0) As Object
        Dim MethodArgumentIndex(0) As Integer


        Try
            oType = pObjectIn.GetType
            ' Each attribute has its own Try, so one attribute that cannot be set leaves the rest
            ' still applied.
            For Each pXMLAtrribute In pNode.Attributes
                Try
                    Dim pInfo As PropertyInfo
                    Dim pInfoField As FieldInfo
                    ' GetProperty matches the attribute name case-sensitively; read-only
                    ' properties are skipped without error.
                    pInfo = pObjectIn.GetType.GetProperty(pXMLAtrribute.Name)
                    oInputValue(0) = pXMLAtrribute.Value
                    If Not pInfo Is Nothing Then
                        If pInfo.CanWrite Then
                            Try
                                ' The text is converted according to the property type name; types
                                ' not listed, such as enums or Byte, are left unset. A conversion
                                ' error, for example abc for an Int32, is swallowed and the
                                ' property keeps its old value.
                                Select Case pInfo.PropertyType.Name
                                    Case "Object"
                                        ' Object-typed properties take the raw attribute text
                                        ' through InvokeMember.
                                        oType.InvokeMember(pXMLAtrribute.Name, BindingFlags.SetProperty, Nothing, pObjectIn, oInputValue)
                                    Case "String"
                                        pInfo.SetValue(pObjectIn, pXMLAtrribute.Value, Nothing)
                                    Case "Int32", "Integer"
                                        pInfo.SetValue(pObjectIn, CInt(pXMLAtrribute.Value), Nothing)
                                    Case "Int16"
                                        pInfo.SetValue(pObjectIn, CShort(pXMLAtrribute.Value), Nothing)
                                    Case "Int64"
                                        pInfo.SetValue(pObjectIn, CLng(pXMLAtrribute.Value), Nothing)
                                    Case "Single"
                                        pInfo.SetValue(pObjectIn, CSng(pXMLAtrribute.Value), Nothing)
                                    Case "Double"
                                        pInfo.SetValue(pObjectIn, CDbl(pXMLAtrribute.Value), Nothing)
                                    Case "Decimal"
                                        pInfo.SetValue(pObjectIn, CDec(pXMLAtrribute.Value), Nothing)
                                    Case "String"
                                        pInfo.SetValue(pObjectIn, CStr(pXMLAtrribute.Value), Nothing)
                                    Case "DateTime"
                                        pInfo.SetValue(pObjectIn, CDate(pXMLAtrribute.Value), Nothing)
                                    Case "Boolean"
                                        pInfo.SetValue(pObjectIn, CBool(pXMLAtrribute.Value), Nothing)
                                End Select
                            Catch ex As Exception
                            End Try
                        End If
                    Else
                        ' Fields are tried only when no property of that name exists, using the
                        ' same type-name conversions.
                        pInfoField = pObjectIn.GetType.GetField(pXMLAtrribute.Name)
                        If Not pInfoField Is Nothing Then
                            Try
                                Select Case pInfoField.FieldType.Name
                                    Case "Object"
                                        oType.InvokeMember(pXMLAtrribute.Name, BindingFlags.SetField, Nothing, pObjectIn, oInputValue)
                                    Case "String"
                                        pInfoField.SetValue(pObjectIn, pXMLAtrribute.Value)
                                    Case "Int32", "Integer"
                                        pInfoField.SetValue(pObjectIn, CInt(pXMLAtrribute.Value))
                                    Case "Int16"
                                        pInfoField.SetValue(pObjectIn, CShort(pXMLAtrribute.Value))
                                    Case "Int64"
                                        pInfoField.SetValue(pObjectIn, CLng(pXMLAtrribute.Value))
                                    Case "Single"
                                        pInfoField.SetValue(pObjectIn, CSng(pXMLAtrribute.Value))
                                    Case "Double"
                                        pInfoField.SetValue(pObjectIn, CDbl(pXMLAtrribute.Value))
                                    Case "Decimal"
                                        pInfoField.SetValue(pObjectIn, CDec(pXMLAtrribute.Value))
                                    Case "String"
                                        pInfoField.SetValue(pObjectIn, CStr(pXMLAtrribute.Value))
                                    Case "DateTime"
                                        pInfoField.SetValue(pObjectIn, CDate(pXMLAtrribute.Value))
                                    Case "Boolean"
                                        pInfoField.SetValue(pObjectIn, CBool(pXMLAtrribute.Value))
                                End Select
                            Catch ex As Exception
                            End Try

                        End If
                    End If

                Catch ex As Exception
                End Try
            Next

            ' Each child element name is taken as a type name, that type is created with its
            ' parameterless constructor, and the new object is asked to load the child node.
            If pNode.HasChildNodes Then
                Dim oChildNode As XmlNode
                Dim obj As Object
                ReDim oInputValue(0)
                Dim htParams As Hashtable = Nothing
                Dim sKeyName As String
                Dim pProperty As PropertyInfo


                ' Built child objects are stored only when pObjectIn is a Hashtable; for any other
                ' target they are created and loaded, then dropped.
                If TypeOf pObjectIn Is Hashtable Then
                    htParams = CType(pObjectIn, Hashtable)

                End If
                For Each oChildNode In pNode.ChildNodes
                    Try
                        ' Type.GetType returns Nothing for a name it cannot resolve, and
                        ' CreateInstance then raises, which sends control to the qualified retry.
                        obj = Activator.CreateInstance(Type.GetType(oChildNode.Name))
                    Catch ex As Exception
                        ' The retry prefixes getAppNameBase and a dot. If that also fails, the
                        ' exception leaves the loop from inside this Catch, and the whole call
                        ' returns False without processing later children.
                        obj = Activator.CreateInstance(Type.GetType(getAppNameBase() & "." & oChildNode.Name))

                    End Try
                    Try
                        If Not obj Is Nothing Then
                            Dim oMethod As Reflection.MethodInfo
                            ' The child type must expose a public method named by _LoadXMLNode
                            ' taking the node; objects without it are skipped.
                            oMethod = obj.GetType.GetMethod(ApConfigBasic._LoadXMLNode)
                            If Not oMethod Is Nothing Then
                                oInputValue(0) = oChildNode

                                oMethod.Invoke(obj, BindingFlags.Instance, Nothing, oInputValue, Nothing)
                                ' The storage key is the child's TagName property, then its Name
                                ' property, then its type name when both are missing or empty.
                                pProperty = obj.GetType.GetProperty(ApConfigBasic._TagName)
                                If pProperty Is Nothing Then
                                    pProperty = obj.GetType.GetProperty(ApConfigBasic._Name)
                                End If
                                sKeyName = ""
                                If Not pProperty Is Nothing Then
                                    sKeyName = pProperty.GetValue(obj, Nothing)
                                End If
                                If sKeyName = "" Then
                                    sKeyName = obj.GetType.Name
                                End If
                                'Add
                                If Not htParams Is Nothing Then
                                    ' HashtableAddValue does not overwrite, so a later child with
                                    ' a key already present is dropped.
                                    HashtableAddValue(htParams, sKeyName, obj)
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Member names looked up by reflection in ObjectFromXMLNode and ObjectToXMLNode; renaming
    ''' those members on child classes stops them from loading or saving.
    ''' </summary>
    Const _LoadXMLNode As String = "LoadXMLNode"
    Const _ToXMLNode As String = "ToXMLNode"
    Const _Name As String = "Name"
    Const _TagName As String = "TagName"


    ''' <summary>
    ''' Writes an element named after InObject's type. The attribute values come from the public
    ''' properties and fields of Me, the instance this method runs on, not from InObject. The
    ''' element is appended to pNodeParent, or to pDoc as its root, and returned.
    ''' </summary>
    Public Function ObjectToXMLNode(ByVal InObject As Object, ByVal pDoc As XmlDocument, ByVal pNodeParent As XmlNode) As XmlNode
        Dim bByRefer As Boolean
        Dim tStart As Long = DateTime.Now.Ticks
        Dim pObject As Object
        Dim pValueType As MemberTypes
        Dim pXMLAtrribute As XmlAttribute
        Dim pXMLElement As XmlElement
        Dim pField As System.Reflection.FieldInfo
        Dim pMemberInfo As System.Reflection.MemberInfo
        Dim cMembers() As System.Reflection.MemberInfo
        Dim cXMLType As XmlNode = Nothing

        Dim pInfo As System.Reflection.PropertyInfo
        Dim pType As System.Type
        Dim sName As String
        Dim sValue As String = ""
        Dim reflObj As Object = Nothing
        ' A missing document is replaced by a new one; the caller reaches it only through the
        ' returned node's OwnerDocument.
        If pDoc Is Nothing Then
            pDoc = New XmlDocument
        End If
        If Not pDoc Is Nothing Then
            sName = InObject.GetType.Name
            pXMLElement = pDoc.CreateElement(sName)
            cXMLType = pXMLElement
            ' GetMembers returns public members only, so private state is never written.
            cMembers = Me.GetType.GetMembers()
            pType = InObject.GetType
            For Each pMemberInfo In cMembers
                sName = pMemberInfo.Name
                pValueType = pMemberInfo.MemberType
                If (pMemberInfo.MemberType = MemberTypes.Property Or pMemberInfo.MemberType = MemberTypes.Field) Then
                    Try
                        If pMemberInfo.MemberType = MemberTypes.Property Then
                            pInfo = Me.GetType.GetProperty(sName)
                            ' GetProperty by name raises for indexed properties and for overloaded
                            ' names; the empty catch skips such members.
                            reflObj = pInfo.GetValue(Me, Nothing)
                        ElseIf pMemberInfo.MemberType = MemberTypes.Field Then
                            pField = Me.GetType.GetField(sName)
                            reflObj = pField.GetValue(Me)
                        End If
                        ' Members whose value is Nothing or a nested object are not written; only
                        ' values with a string form become attributes.
                        bByRefer = IsTypeObject(reflObj, sValue)

                        If Not bByRefer Then
                            pXMLAtrribute = pDoc.CreateAttribute(sName)
                            pXMLAtrribute.Value = sValue
                            pXMLElement.Attributes.Append(pXMLAtrribute)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next
            If pNodeParent Is Nothing Then
                ' An XmlDocument holds one root element, so calling again with no parent on a
                ' document that already has a root raises.
                pDoc.AppendChild(cXMLType)
            Else
                pNodeParent.AppendChild(cXMLType)
            End If
            Dim mtd As System.Reflection.MethodInfo
            Dim inputVal(1) As Object
            Dim htParams As Hashtable

            ' For a Hashtable, each value that has a ToXMLNode method is asked to append itself
            ' under the new element, giving nested XML that ObjectFromXMLNode can read back.
            If TypeOf (InObject) Is Hashtable Then
                htParams = CType(InObject, Hashtable)
                For Each pObject In htParams.Values
                    mtd = pObject.GetType.GetMethod(ApConfigBasic._ToXMLNode)
                    If Not mtd Is Nothing Then
                        inputVal(0) = pDoc
                        inputVal(1) = cXMLType
                        mtd.Invoke(pObject, BindingFlags.Instance, Nothing, inputVal, Nothing)
                    End If
                Next
            End If
        End If
        Return cXMLType

    End Function


#Region "Check Table: Schema"
    'Much brighter, for ArcSDE to check Table, only check raw table other than view
    Public Shared Function DBTableExists(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String) As Boolean
        ' Connection-string form: opens its own connection, delegates to the connection overload
        ' and closes in Finally. A bad provider name or failed connection also returns False, the
        ' same result as a missing table.
        Dim oDBFactory As System.Data.Common.DbProviderFactory
        Dim oConn As System.Data.Common.DbConnection = Nothing
        Try
            ' sFactoryType is the invariant name of a registered ADO.NET provider.
            oDBFactory = System.Data.Common.DbProviderFactories.GetFactory(sFactoryType)
            oConn = oDBFactory.CreateConnection
            oConn.ConnectionString = sConn
            oConn.Open()
            Return DBTableExists(oConn, TableName)

        Catch ex As Exception
            Return False
        Finally
            If Not oConn Is Nothing Then
                If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a zero-row query against TableName runs without error. The connection is
    ''' left in the state it was given in.
    ''' </summary>
    Public Shared Function DBTableExists(ByVal oConn As System.Data.Common.DbConnection, ByVal TableName As String) As Boolean
        Dim oCmd As System.Data.Common.DbCommand = Nothing
        Dim bClose As Boolean = False
        Try

            ' bClose records that this call opened the connection, so only then is it closed in
            ' Finally.
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
                bClose = True
            End If
            oCmd = oConn.CreateCommand
            oCmd.CommandType = CommandType.Text
            ' WHERE 1=2 matches no rows, so the statement only proves the table name resolves.
            ' TableName is placed in the SQL text as is, so it must already be in the form the
            ' database expects, including any schema prefix or quoting.
            oCmd.CommandText = "Select Count(*) From " & TableName & " WHERE 1=2"
            oCmd.ExecuteScalar()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
            If Not oConn Is Nothing Then
                If bClose And (oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching) Then
                    oConn.Close()
                    oConn.Dispose()

                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Connection-string form of the check-and-create routine; bExist reports whether the table was
    ''' there before any create statement ran.
    ''' </summary>
    Public Shared Function MakeSureDBTableExists(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String, ByVal SQLCreateTable As String, ByRef bExist As Boolean) As Boolean
        Dim oDBFactory As System.Data.Common.DbProviderFactory
        Dim oConn As System.Data.Common.DbConnection = Nothing
        Dim rtn As Boolean = True
        Try
            oDBFactory = System.Data.Common.DbProviderFactories.GetFactory(sFactoryType)
            oConn = oDBFactory.CreateConnection
            oConn.ConnectionString = sConn
            oConn.Open()
            rtn = MakeSureDBTableExists(oConn, TableName, SQLCreateTable, bExist)
            Return rtn

        Catch ex As Exception
            Return False
        Finally
            If Not oConn Is Nothing Then
                If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Tests for the table and, when it is missing and SQLCreateTable is not empty, runs that
    ''' statement. Returns False, after logging the error, when any step raises.
    ''' </summary>
    Public Shared Function MakeSureDBTableExists(ByVal oConn As System.Data.Common.DbConnection, ByVal TableName As String, ByVal SQLCreateTable As String, ByRef bExist As Boolean) As Boolean
        Dim bClose As Boolean = False
        Dim iRow As Integer


        Dim oCmd As System.Data.Common.DbCommand = Nothing
        Dim bOK As Boolean = True
        Try

            ' Opening here first means the DBTableExists call below finds the connection open and
            ' leaves it open for the create statement.
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
                bClose = True
            End If
            bExist = DBTableExists(oConn, TableName)
            ' With an empty SQLCreateTable, a missing table only sets bExist False and still
            ' returns True.
            If Not bExist And SQLCreateTable <> "" Then
                'create table
                oCmd = oConn.CreateCommand
                oCmd.CommandType = CommandType.Text
                oCmd.CommandText = SQLCreateTable
                iRow = oCmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            write2Log("-1347," & ex.Message)
            bOK = False
        Finally
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
            If Not oConn Is Nothing Then
                If bClose And (oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching) Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Connection-string form of DBFieldExists; connection failures also return False.
    ''' </summary>
    Public Shared Function DBFieldExists(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String, ByVal FieldName As String) As Boolean
        Dim oDBFactory As System.Data.Common.DbProviderFactory
        Dim oConn As System.Data.Common.DbConnection = Nothing
        Try
            oDBFactory = System.Data.Common.DbProviderFactories.GetFactory(sFactoryType)
            oConn = oDBFactory.CreateConnection
            oConn.ConnectionString = sConn
            oConn.Open()
            Return DBFieldExists(oConn, TableName, FieldName)

        Catch ex As Exception
            Return False
        Finally
            If Not oConn Is Nothing Then
                If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try
    End Function


    ''' <summary>
    ''' Returns True when a zero-row Count over FieldName runs, that is, when the column resolves in
    ''' TableName. Both names go into the SQL text unchanged.
    ''' </summary>
    Public Shared Function DBFieldExists(ByVal oConn As System.Data.Common.DbConnection, ByVal TableName As String, ByVal FieldName As String) As Boolean
        Dim bClose As Boolean = False
        Dim oCmd As System.Data.Common.DbCommand = Nothing

        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
                bClose = True
            End If
            oCmd = oConn.CreateCommand
            oCmd.CommandType = CommandType.Text
            oCmd.CommandText = "Select Count(" & FieldName & ") From " & TableName & " WHERE 1=2"
            oCmd.ExecuteScalar()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
            If Not oConn Is Nothing Then
                If bClose Then
                    If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                        oConn.Close()
                        oConn.Dispose()
                    End If
                End If
            End If
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns an OleDb schema table, or Nothing after logging when the connection or query fails.
    ''' </summary>
    Public Shared Function GetSchema(ByVal sConn As String, Optional ByVal ColKey As String = "Tables", Optional ByVal sArgs As String = "") As System.Data.DataTable
        'Use sConn as summary of Object Arguments
        Dim oConn As System.Data.OleDb.OleDbConnection = Nothing
        Dim tSchema As System.Data.DataTable = Nothing
        Dim i As Integer
        Dim vArray() As String
        Dim vName As String
        Try
            oConn = New System.Data.OleDb.OleDbConnection(sConn)
            oConn.Open()
            ' An empty ColKey returns the list of schema collections; a ColKey with no sArgs
            ' returns that collection unfiltered.
            If ColKey = "" Then
                tSchema = oConn.GetSchema
            Else
                If sArgs = "" Then
                    tSchema = oConn.GetSchema(ColKey)
                Else
                    ' sArgs holds comma-separated restriction values, and the literal word
                    ' nothing, in any case, becomes a Nothing restriction. So nothing,nothing,T
                    ' restricts only the third position to T.
                    vArray = sArgs.Split(",")
                    For i = 0 To vArray.Length - 1
                        vName = vArray(i)
                        If vName.ToLower = "nothing" Then
                            vArray(i) = Nothing
                        End If
                    Next

                    tSchema = oConn.GetSchema(ColKey, vArray)
                End If
            End If
        Catch ex As Exception
            write2Log(ex.ToString)
        Finally
            If Not oConn Is Nothing Then
                If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try

        Return tSchema
    End Function
    ''' <summary>
    ''' Returns the last piece of FullName after splitting on any character of Deliminator, so a.b.c
    ''' gives c. On error FullName is returned whole.
    ''' </summary>
    Public Shared Function GetBaseName(ByVal FullName As String, Optional ByVal Deliminator As String = ".") As String
        Dim vArray() As String
        Dim sName As String = ""
        Dim icnt As Integer
        Try
            If Deliminator = "" Then
                Deliminator = "."
            End If
            vArray = FullName.Split(Deliminator.ToCharArray())
            If Not vArray Is Nothing AndAlso vArray.Length > 0 Then
                icnt = vArray.Length
                sName = vArray(icnt - 1)
            End If
        Catch ex As Exception
            sName = FullName
        End Try
        Return sName
    End Function

    ''' <summary>
    ''' Writes each string as a line, replacing any existing file, and returns False if creating or
    ''' writing fails.
    ''' </summary>
    Public Shared Function WriteList2File(ByVal FileName As String, ByVal cList As System.Collections.Generic.List(Of String)) As Boolean
        Dim bOK As Boolean = True
        Try
            ' These locals shadow the Shared log fields, so the process log is untouched by this
            ' routine.
            Dim fLog As System.IO.FileStream
            Dim wLog As System.IO.TextWriter
            Dim sText As String
            fLog = New IO.FileStream(FileName, IO.FileMode.Create)
            wLog = New IO.StreamWriter(fLog)
            For Each sText In cList
                wLog.WriteLine(sText)

            Next

            wLog.Flush()
            wLog.Close()
            fLog.Close()
        Catch ex As Exception
            bOK = False
        End Try

        Return bOK

    End Function
    ''' <summary>
    ''' Returns the file's lines in order. If opening or reading fails, the lines read so far are
    ''' returned; a missing file gives an empty list.
    ''' </summary>
    Public Shared Function ReadFile2List(ByVal FileName As String) As System.Collections.Generic.List(Of String)
        Dim cList As New System.Collections.Generic.List(Of String)
        Try
            Dim fLog As System.IO.FileStream
            Dim wLog As System.IO.TextReader
            Dim sText As String
            fLog = New IO.FileStream(FileName, IO.FileMode.Open)
            wLog = New IO.StreamReader(fLog)
            sText = wLog.ReadLine()
            While Not sText Is Nothing
                cList.Add(sText)
                sText = wLog.ReadLine()
            End While
            wLog.Close()
            fLog.Close()
        Catch ex As Exception

        End Try
        Return cList

    End Function

    ''' <summary>
    ''' Builds a time-stamped log file path under a logfiles folder and creates the folder, but does
    ''' not open the file. Unlike openLogFile, an empty FilePath means the application folder rather
    ''' than TEMP.
    ''' </summary>
    Public Shared Function GetLogFileName(Optional ByVal FilePath As String = "", Optional ByVal LogFileHD As String = "Log") As String
        Dim bExist As Boolean
        Dim sPath As String
        Dim tNow As DateTime = DateTime.Now
        Dim sTime As String
        Dim sFullFileName As String
        sFullFileName = ""
        Try

            sTime = getDateTimeAsString(tNow, True)
            If Trim(FilePath) = "" Then
                sPath = getAppPath()
            Else
                sPath = FilePath
            End If

            sPath = IIf(Right(sPath, 1) = IO.Path.DirectorySeparatorChar, sPath & "LogFiles" & IO.Path.DirectorySeparatorChar, sPath & IO.Path.DirectorySeparatorChar & "logfiles" & IO.Path.DirectorySeparatorChar)

            Try
                makeSureDirExist(sPath, bExist)
                sFullFileName = sPath & LogFileHD & sTime & ".log"

            Catch ex As Exception
                sPath = Environment.GetEnvironmentVariable("TEMP")
                sPath = IIf(sPath.EndsWith("\"), sPath, sPath & "\")
                sPath = sPath & "LogFiles\"
                makeSureDirExist(sPath, bExist)
                sFullFileName = sPath & LogFileHD & sTime & ".log"

            End Try

        Catch ex As Exception
            sFullFileName = ""
        End Try
        Return sFullFileName
    End Function

    ''' <summary>
    ''' Splits strIn on each character of strToken and returns the piece count. Split returns at
    ''' least one element, so empty input gives one empty piece and a count of 1.
    ''' </summary>
    Public Shared Function StringParser(ByVal strIn As String, ByVal strToken As String, ByRef sArray() As String) As Integer
        Dim cntToken As Integer = 0

        sArray = strIn.Split(strToken.ToCharArray())

        If Not sArray Is Nothing AndAlso sArray.Length > 0 Then
            cntToken = sArray.Length
        End If

        Return cntToken
    End Function
    ''' <summary>
    ''' Returns the extension with its dot, or without it when bWithDot is False. A name without an
    ''' extension makes Substring(1) raise on the empty string, and the catch returns an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetFileExtension(ByRef sFileName As String, Optional ByRef bWithDot As Boolean = True) As String
        Dim f As IO.FileInfo
        Dim rtn As String
        Try
            f = New System.IO.FileInfo(sFileName)
            rtn = f.Extension
            If Not bWithDot Then
                rtn = rtn.Substring(1)
            End If
            Return rtn
        Catch ex As Exception
            Return ""
        Finally
            f = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a file name, without the folder, that does not yet exist in sDir. sHD is returned as
    ''' is when it is free or the folder is missing; otherwise a number is inserted before the
    ''' extension.
    ''' </summary>
    Public Shared Function GetUniqueName(ByVal sDir As String, Optional ByVal sHD As String = "AP", Optional ByVal nMaxSuffix As Integer = 10000) As String
        Dim sUniqueName As String = ""

        Dim oDirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(sDir)
        Dim oFileInfo As System.IO.FileInfo
        Dim sFullName As String
        Dim i As Integer
        Dim vArray() As String
        Dim sExt As String
        Try
            sDir = IIf(sDir.EndsWith("\"), sDir, sDir & "\")
            If sHD = "" Then sHD = "AP"
            'if sHD=ap.txt
            sExt = ""
            ' Only the last dot separates the extension, so x.y.txt keeps x.y as the base.
            vArray = sHD.Split(".")
            If vArray.Length > 1 Then
                sExt = vArray(vArray.Length - 1)
                For i = 0 To vArray.Length - 2
                    If i = 0 Then
                        sUniqueName = vArray(i)
                    Else
                        sUniqueName = sUniqueName & "." & vArray(i)
                    End If
                Next
            Else
                sUniqueName = sHD
            End If
            If oDirInfo.Exists Then
                sFullName = sDir & sUniqueName
                oFileInfo = New System.IO.FileInfo(sDir & sHD)
                If oFileInfo.Exists Then
                    ' Candidates run from 0 to nMaxSuffix inclusive. With ap.txt and ap0.txt
                    ' present, the result is ap1.txt. If every candidate is taken, the base name
                    ' without suffix or extension is returned.
                    For i = 0 To nMaxSuffix
                        oFileInfo = New System.IO.FileInfo(sFullName & i & IIf(sExt.Length = 0, "", "." & sExt))
                        If Not oFileInfo.Exists Then
                            sUniqueName = sUniqueName & i & IIf(sExt.Length = 0, "", "." & sExt)
                            Exit For
                        End If
                    Next
                Else
                    sUniqueName = sHD
                End If
            Else
                sUniqueName = sHD
            End If
        Catch ex As Exception
            sUniqueName = sHD
        End Try

        Return sUniqueName

    End Function
    ''' <summary>
    ''' Parses text of the form a=1;b=2 into a Hashtable mapping a to 1 and b to 2, with values kept
    ''' as strings.
    ''' </summary>
    Public Shared Function String2Hashtable(ByVal inString As String, Optional ByVal Deliminator As String = ";", Optional ByVal KeyValueSep As String = "=") As Hashtable
        Dim tStart As Long = DateTime.Now.Ticks

        Dim sKey As String
        Dim sValue As String
        Dim vArray() As String = Nothing
        Dim iToken As Integer
        Dim i, c As Integer
        Dim htParams As Hashtable = New Hashtable()
        Dim s As String
        Dim sArray2() As String = Nothing

        Try
            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            ' Both separators are treated as sets of single characters, so k=x=y stores only x for
            ' k.
            iToken = StringParser(inString, Deliminator, vArray)
            For i = 0 To iToken - 1
                s = vArray(i)
                c = StringParser(s, KeyValueSep, sArray2)
                ' A segment without the separator, such as an empty piece from a trailing
                ' semicolon, makes sArray2(1) raise. So does a repeated key in Add. Either error
                ' is logged and ends parsing, and the pairs already read are returned.
                sKey = sArray2(0)
                sValue = sArray2(1)
                htParams.Add(sKey, sValue)

            Next

        Catch ex As Exception
            write2Log("String2Hashtable:" & ex.ToString & vbCrLf & "inString=" & inString, True)
        End Try
        Return htParams

    End Function

    ''' <summary>
    ''' Returns the public fields and/or properties selected by ValType, mapped from name to current
    ''' value. Members whose value is Nothing, or that raise when read, are left out.
    ''' </summary>
    Public Shared Function ObjectGetProperties(ByVal InObject As Object, Optional ByVal ValType As System.Reflection.MemberTypes = Reflection.MemberTypes.Field Or MemberTypes.Property) As Dictionary(Of String, Object)
        Dim htProp As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Dim pValueType As MemberTypes
        Dim pInfoField As FieldInfo
        Dim pInfo As PropertyInfo
        Dim pMemberInfo As System.Reflection.MemberInfo
        Dim cMembers() As System.Reflection.MemberInfo
        Dim reflObj As Object = Nothing

        Dim sName As String = InObject.GetType.Name
        cMembers = InObject.GetType.GetMembers()
        For Each pMemberInfo In cMembers
            sName = pMemberInfo.Name
            pValueType = pMemberInfo.MemberType

            If (pValueType = MemberTypes.Property OrElse pValueType = MemberTypes.Field) Then
                Try
                    reflObj = Nothing
                    ' The bit test selects member kinds: with ValType Field only, properties are
                    ' skipped because Field And Property is not Property.
                    If (ValType And pMemberInfo.MemberType) = pMemberInfo.MemberType Then
                        If pMemberInfo.MemberType = MemberTypes.Property Then
                            pInfo = InObject.GetType.GetProperty(sName)
                            reflObj = pInfo.GetValue(InObject, Nothing)
                        ElseIf pMemberInfo.MemberType = MemberTypes.Field Then
                            pInfoField = InObject.GetType.GetField(sName)
                            reflObj = pInfoField.GetValue(InObject)
                        End If
                        If Not reflObj Is Nothing Then
                            htProp.Add(sName, reflObj)
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If 'if
        Next 'For
        Return htProp

    End Function
    'under contruction
    Public Shared Function ObjectToDescString(ByVal InObject As Object, ByVal nSpaces As Integer, ByVal iLevel As Integer, Optional ByVal iIndex As Integer = -1) As String
        ' Builds an indented text tree of InObject: its ToString, then each non-null public member
        ' as name=value one level deeper, then nested objects, arrays and Collections described
        ' recursively below them.
        Dim pValueType As MemberTypes
        'access properties
        Dim sSpaces As String
        Dim pInfoField As FieldInfo
        Dim pInfo As PropertyInfo
        Dim pMemberInfo As System.Reflection.MemberInfo
        Dim cMembers() As System.Reflection.MemberInfo
        Dim pType As Type
        Dim sName As String
        Dim sType As String = ""
        Dim objValue As Object = Nothing
        Dim objChild As Object
        Dim icnt As Integer
        Dim i As Integer
        Dim bByRefer As Boolean
        Dim tStart As Long = DateTime.Now.Ticks
        Dim sDescValue As String

        sName = InObject.GetType.Name
        cMembers = InObject.GetType.GetMembers()
        pType = InObject.GetType
        ' Indentation is nSpaces times the level, so nSpaces 2 at level 3 gives six spaces;
        ' members are indented one level further.
        sSpaces = Space(nSpaces * iLevel)
        Dim sb As New System.Text.StringBuilder

        If iIndex >= 0 Then
            sb.Append(sSpaces & CStr(iIndex) & ". " & InObject.ToString)
        Else
            sb.Append(sSpaces & InObject.ToString)
        End If

        sSpaces = Space(nSpaces * (iLevel + 1))
        For Each pMemberInfo In cMembers
            sName = pMemberInfo.Name
            pValueType = pMemberInfo.MemberType
            If (pMemberInfo.MemberType = MemberTypes.Property Or pMemberInfo.MemberType = MemberTypes.Field) Then
                Try
                    objValue = Nothing
                    If pMemberInfo.MemberType = MemberTypes.Property Then
                        Try
                            pInfo = InObject.GetType.GetProperty(sName)
                            objValue = pInfo.GetValue(InObject, Nothing)
                        Catch ex As Exception

                        End Try
                        If Not objValue Is Nothing Then
                            sb.Append(vbCrLf & sSpaces & sName & "=" & objValue.ToString)
                        End If
                    ElseIf pMemberInfo.MemberType = MemberTypes.Field Then
                        Try
                            pInfoField = InObject.GetType.GetField(sName)
                            objValue = pInfoField.GetValue(InObject)
                        Catch ex As Exception

                        End Try
                        If Not objValue Is Nothing Then
                            sb.Append(vbCrLf & sSpaces & sName & "=" & objValue.ToString)
                        End If

                    End If

                    ' Only values IsTypeObject reports as not convertible to text are described
                    ' recursively; strings, numbers and dates stop at their name=value line.
                    bByRefer = IsTypeObject(objValue, sType)
                    If bByRefer AndAlso Not objValue Is Nothing Then
                        ' Arrays first print their length, then each element with its index;
                        ' Collection items are numbered from 0 the same way.
                        If IsArray(objValue) Then
                            icnt = objValue.length
                            sb.Append(" " & objValue.length)
                            For i = 0 To icnt - 1
                                objChild = objValue(i)
                                sDescValue = ApConfigBasic.ObjectToDescString(objChild, nSpaces, iLevel + 1, i)
                                sb.Append(vbCrLf & sDescValue)
                            Next
                        ElseIf TypeOf objValue Is Collection Then
                            Dim c As Collection
                            Dim o As Object
                            Dim iItem As Integer = 0
                            c = CType(objValue, Collection)
                            For Each o In c
                                sDescValue = ApConfigBasic.ObjectToDescString(o, nSpaces, iLevel + 1, iItem)
                                sb.Append(vbCrLf & sDescValue)
                                iItem += 1
                            Next
                        Else
                            sDescValue = ApConfigBasic.ObjectToDescString(objValue, nSpaces, iLevel + 1)
                            sb.Append(vbCrLf & sDescValue)

                        End If
                    End If

                Catch ex As Exception

                    ' Errors are shown in a message box regardless of bSilent, and the walk
                    ' continues with the next member.
                    MsgBox("1. " & ex.ToString)
                End Try


            End If 'if
        Next 'For
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copies the files and subfolders of SourcePath into DestPath, creating DestPath when its
    ''' parent exists. Errors are logged and make the result False.
    ''' </summary>
    Public Shared Function CopyDirectory(ByVal SourcePath As String, ByVal DestPath As String, Optional ByVal Overwrite As Boolean = False) As Boolean
        Dim bOK As Boolean = True

        Try
            Dim SourceDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(SourcePath)
            Dim DestDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(DestPath)

            ' the source directory must exist, otherwise throw an exception
            If SourceDir.Exists Then

                ' if destination SubDir's parent SubDir does not exist throw an exception
                If Not DestDir.Parent.Exists Then
                    Throw New System.IO.DirectoryNotFoundException _
                        ("Destination directory does not exist: " + DestDir.Parent.FullName)
                End If

                If Not DestDir.Exists Then
                    DestDir.Create()
                End If

                ' copy all the files of the current directory
                Dim ChildFile As System.IO.FileInfo
                ' Only files directly in this folder are copied here; deeper levels are handled by
                ' the recursive calls below.
                For Each ChildFile In SourceDir.GetFiles()
                    If Overwrite Then
                        ChildFile.CopyTo(System.IO.Path.Combine(DestDir.FullName, _
                            ChildFile.Name), True)
                    Else
                        ' if Overwrite = false, copy the file only if it does not exist
                        ' this is done to avoid an IOException if a file already exists
                        ' this way the other files can be copied anyway...
                        If Not System.IO.File.Exists(System.IO.Path.Combine(DestDir.FullName, ChildFile.Name)) Then
                            ChildFile.CopyTo(System.IO.Path.Combine(DestDir.FullName, _
                                 ChildFile.Name), False)
                        End If
                    End If

                Next

                ' copy all the sub-directories by recursively calling this same routine
                Dim SubDir As System.IO.DirectoryInfo
                ' A failure inside a subfolder is logged by that call but does not change this
                ' call's result.
                For Each SubDir In SourceDir.GetDirectories()
                    CopyDirectory(SubDir.FullName, _
                        System.IO.Path.Combine(DestDir.FullName, SubDir.Name), Overwrite)
                Next

            Else
                Throw New System.IO.DirectoryNotFoundException _
                    ("Source directory does not exist: " + SourceDir.FullName)
            End If


        Catch ex As Exception
            write2Log("CopyDirectory,-4228 " & ex.Message, False)
            bOK = False
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Splits sLayers on del into an ArrayList, keeping empty pieces. Returns Nothing when
    ''' splitting fails, for example when sLayers is Nothing.
    ''' </summary>
    Public Shared Function String2ArrayList(ByVal sLayers As String, Optional ByVal del As String = ",") As ArrayList
        Dim rtn As New ArrayList
        Dim cArray As Array
        Dim s As String
        Try
            cArray = sLayers.Split(del)
            For Each s In cArray
                rtn.Add(s)
            Next
        Catch ex As Exception
            rtn = Nothing
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Returns the folder part of FullPathName and sets FileName to its name part. An invalid path
    ''' returns an empty folder and leaves FileName as passed in.
    ''' </summary>
    Public Shared Function GetPathName(ByVal FullPathName As String, ByRef FileName As String, Optional ByVal PathSep As String = "\") As String
        Dim f As IO.FileInfo
        Dim path As String
        Try
            f = New IO.FileInfo(FullPathName)
            path = f.DirectoryName
            FileName = f.Name
        Catch ex As Exception
            path = ""
        End Try
        Return path
    End Function
    ''' <summary>
    ''' True when sFileName contains none of the characters in Char2Check. An empty Char2Check is
    ''' replaced by the default list, which includes space and hyphen, and that list is written back
    ''' through the ByRef argument.
    ''' </summary>
    Public Shared Function FileNameOk(ByVal sFileName As String, Optional ByRef Char2Check As String = "") As Boolean
        Dim bContian As Boolean
        If Char2Check = "" Then
            Char2Check = "!~#$%^&*()-+= `/?><,';:"""
        End If
        bContian = ContainChar(sFileName, Char2Check)
        Return Not bContian
    End Function
    ''' <summary>
    ''' Returns True as soon as any single character of strChk appears in strOrg, comparing
    ''' upper-case forms unless bCaseSensitive is set. An empty strChk returns False.
    ''' </summary>
    Public Shared Function ContainChar(ByVal strOrg As String, ByVal strChk As String, Optional ByRef bCaseSensitive As Boolean = False) As Boolean
        Dim sDiff As Boolean = False
        Dim i, nlen As Short
        Dim sTmpChar As String
        nlen = Len(strChk)
        If Not bCaseSensitive Then
            strOrg = UCase(strOrg)
        End If
        For i = 1 To nlen
            sTmpChar = Mid(strChk, i, 1)
            If Not bCaseSensitive Then
                sTmpChar = UCase(sTmpChar)
            End If
            If InStr(strOrg, sTmpChar) > 0 Then
                sDiff = True
                Exit For
            End If
        Next
        Return sDiff
    End Function
    ''' <summary>
    ''' Replaces each character of strOrgChars in turn, so later passes also rewrite replacement
    ''' text: with a, ab and bx, the input a becomes bx and then bxx.
    ''' </summary>
    Public Shared Function StringReplaceCharsIndiv(ByVal strOrg As String, ByVal strOrgChars As String, ByVal strNewChar As String) As String
        'replace all char1, char2, ... with new-str
        On Error Resume Next
        Dim i, lLen As Short
        Dim sTemp As String
        Dim sResult As String = strOrg
        lLen = Len(strOrgChars)
        For i = 1 To lLen
            sTemp = Mid(strOrgChars, i, 1)
            sResult = sResult.Replace(sTemp, strNewChar)
        Next
        Return sResult
    End Function
    ''' <summary>
    ''' Returns the piece after the last occurrence of any character in sSep, or sName unchanged on
    ''' error, such as when sName is Nothing.
    ''' </summary>
    Public Shared Function GetLastName(ByVal sName As String, Optional ByVal sSep As String = ".") As String
        Dim oName() As String
        Try
            If sSep = "" Then
                sSep = "."
            End If

            oName = sName.Split(sSep.ToCharArray())
            Return oName(oName.Length - 1)
        Catch ex As Exception
            Return sName
        End Try
    End Function

End Class

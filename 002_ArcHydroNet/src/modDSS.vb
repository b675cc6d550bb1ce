Imports System.IO

Module modDSS
    ' Routines for working with HEC DSS files.

    Public Declare Function FORTRANOPENFILE Lib "heclib50.dll" Alias "FORTRANOPEN_" (ByVal CName As String, ByVal L_CName As Integer, ByRef lUnit As Integer) As Integer
    Public Declare Function FORTRANCLOSEFILE Lib "heclib50.dll" Alias "FORTRANCLOSE_" (ByRef lUnit As Integer) As Integer
    Public Declare Sub ZOPEN Lib "heclib50.dll" Alias "ZOPEN_" (ByRef IFLTAB As Integer, ByVal CName As String, ByVal Len_CName As Integer, ByRef IOSTAT As Integer)
    Public Declare Sub ZCLOSE Lib "heclib50.dll" Alias "ZCLOSE_" (ByRef IFLTAB As Integer)
    Public Declare Sub ZFNAME Lib "heclib50.dll" Alias "ZFNAME_" (ByVal CNamIn As String, ByVal Len_CNamIn As Integer, ByVal CName As String, ByVal Len_CName As Integer, ByRef NName As Integer, ByRef lExist As Integer)
    Public Declare Sub ZDTYPE Lib "heclib50.dll" Alias "ZDTYPE_" (ByRef IFLTAB As Integer, ByVal CPath As String, ByVal Len_CPath As Integer, ByRef lSize As Integer, ByRef lExist As Integer, ByVal CDTYPE As String, ByVal Len_CDType As Integer, ByRef lDType As Integer)
    Public Declare Sub ZSET Lib "heclib50.dll" Alias "ZSET_" (ByVal CITEM As String, ByVal Len_CITEM As Integer, ByVal CVal As String, ByVal Len_CVal As Integer, ByRef lVal As Integer)
    Public Declare Sub ZINQIR Lib "heclib50.dll" Alias "ZINQIR_" (ByRef IFLTAB As Integer, ByVal CITEM As String, ByVal Len_CITEM As Integer, <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> ByRef CVal As String, ByVal Len_CVal As Integer, ByRef lVal As Integer)
    Public Declare Sub ZOPNCA Lib "heclib50.dll" Alias "ZOPNCA_" (ByVal sDSSFile As String, ByVal Len_sDSSFile As Integer, ByRef lCUNIT As Integer, ByRef lGenCat As Integer, ByRef lOpnCat As Integer, ByRef lValidCat As Integer, ByRef lCDUNT As Integer, ByRef lGenCD As Integer, ByRef lOpnCD As Integer, ByRef lValidCD As Integer, ByRef lNRecs As Integer)
    Public Declare Sub ZCAT Lib "heclib50.dll" Alias "ZCAT_" (ByRef IFLTAB As Integer, ByRef lCUNIT As Integer, ByRef lCDUNT As Integer, ByRef lNUNIT As Integer, ByVal sINSTR As String, ByVal Len_sINSTR As Integer, ByRef lABREV As Integer, ByRef lSORT As Integer, ByRef lCDCAT As Integer, ByRef lNRecs As Integer)
    Public Declare Sub ZRDCAT Lib "heclib50.dll" Alias "ZRDCAT_" (ByRef lCUNIT As Integer, ByRef lALL As Integer, ByRef lOUNIT As Integer, <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> ByRef CTAGS As String, ByVal Len_CTAGS As Integer, ByRef lNDIM As Integer, <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> ByRef CPATHS As String, ByVal Len_CPATHS As Integer, ByRef lNPATHS As Integer, ByRef lNFOUND As Integer)
    Public Declare Sub ZRRTS Lib "heclib50.dll" Alias "ZRRTS_" (ByRef IFLTAB As Integer, ByVal sPath As String, ByVal Len_sPath As Integer, ByVal sBDate As String, ByVal Len_sBDate As Integer, ByVal sBTime As String, ByVal Len_sBTime As Integer, ByRef lNVals As Integer, ByRef fValues As Single, ByVal sUnits As String, ByVal Len_sUnits As Integer, ByVal sType As String, ByVal Len_sType As Integer, ByRef lOFFSET As Integer, ByRef ISTAT As Integer)
    Public Declare Sub ZSRTS Lib "heclib50.dll" Alias "ZSRTS_" (ByRef IFLTAB As Integer, ByVal sPath As String, ByVal Len_sPath As Integer, ByVal sBDate As String, ByVal Len_sBDate As Integer, _
                                                                ByVal sBTime As String, ByVal Len_sBTime As Integer, ByRef lNVals As Integer, ByRef fValues As Single, ByVal sUnits As String, _
                                                                ByVal Len_sUnits As Integer, ByVal sType As String, ByVal Len_sType As Integer, _
                                                                ByRef lPLAN As Integer, ByRef ISTAT As Integer)

    ''' <summary>
    ''' Maps a ZOPEN status to text. Any positive code gives one generic message, and negative codes
    ''' not listed give "Unknown Error".
    ''' </summary>
    Function IOSTATMsgZOPEN(ByRef IOSTAT As Integer) As String
        Dim TmpStr As String
        Select Case IOSTAT
            Case 0
                IOSTATMsgZOPEN = "Successful Open"
            Case -1
                IOSTATMsgZOPEN = "Unable to create DSS file"
            Case -2
                IOSTATMsgZOPEN = "Unable to connect to the file"
            Case -3
                IOSTATMsgZOPEN = "Incompatible DSS versions"
            Case -10
                IOSTATMsgZOPEN = "No file name was provided"
            Case Else
                If IOSTAT > 0 Then
                    IOSTATMsgZOPEN = "Unable to OPEN the file"
                Else
                    IOSTATMsgZOPEN = "Unknown Error"
                End If
        End Select
    End Function


    Function IOSTATMsgZSRTS(ByRef IOSTAT As Integer) As String
        Select Case IOSTAT
            Case 0
                IOSTATMsgZSRTS = "The data was successfully stored"
            Case 4
                IOSTATMsgZSRTS = "All of the input data provided were missing data flags (-901)"
            Case Is >= 10
                IOSTATMsgZSRTS = "A Fatal Error Occurred:  "
                Select Case IOSTAT
                    Case 11
                        IOSTATMsgZSRTS = IOSTATMsgZSRTS & "The number of values to store is less than one"
                    Case 12
                        IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Unrecognized time interval (E part)"
                    Case 15
                        IOSTATMsgZSRTS = IOSTATMsgZSRTS & "The starting date or time is invalid"
                    Case 24
                        IOSTATMsgZSRTS = IOSTATMsgZSRTS & "The pathname given does not meet the regular-interval time series-conventions"
                    Case 51
                        IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Unrecognized data compression scheme.  Valid schemes are 0 to 5"
                    Case 52
                        IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Invalid precision exponent specified for the delta data compression method.  The precision exponent range is -6 to 6"
                    Case Else
                        IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Unknown error"
                End Select
            ' Codes 1 to 3, 5 to 9 and negatives land here. The return value is still empty, so
            ' the result is just "Unknown error".
            Case Else
                IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Unknown error"
        End Select
    End Function

    Function DataTypeDescription( _
        Optional ByRef lDType As Integer = Nothing, _
        Optional ByRef CDTYPE As String = "UND") _
    As String

        Dim DTypeText As String
        ' Any type code not listed leaves this default.
        DTypeText = "Undefined"
        If lDType = 0 Then
            Select Case CDTYPE
                Case "UND"
                    DTypeText = "Undefined"
                Case "RTS"
                    DTypeText = "Regular-Interval Time Series Data"
                Case "ITS"
                    DTypeText = "Irregular-Interval Time Series Data"
                Case "PD"
                    DTypeText = "Paired Data"
                Case "TXT"
                    DTypeText = "Text Data"
            End Select
        Else
            Select Case lDType
                Case 0
                    DTypeText = "Undefined"
                Case 100
                    DTypeText = "Regular-Interval Time Series Data"
                Case 110
                    DTypeText = "Irregular-Interval Time Series Data"
                Case 200
                    DTypeText = "Paired Data"
                Case 300
                    DTypeText = "Text Data"
            End Select
        End If
        DataTypeDescription = DTypeText
    End Function

    ''' <summary>
    ''' Reads a DSS catalog text file. Entries are stored from index 1, and nPath is not reset, so
    ''' the caller should pass 0.
    ''' </summary>
    Sub PathnamesInCat(ByRef Filename As String, ByRef nPath As Integer, ByRef Pathname() As String)
        ' Extract pathnames from a DSS catalog file

        Dim Token As String
        Dim LookAHead As String
        Dim CurState As String
        Dim FSO As Short
        Dim LineNum As Integer, A As Integer

        On Error GoTo ErrorHandler

        FSO = FreeFile()

        CurState = "Open"
        FileOpen(FSO, Filename, OpenMode.Input)

        CurState = "File"
        'Eat the first 10 lines of the catalog (headings, titles etc.)
        For LineNum = 1 To 10
            LookAHead = LineInput(FSO)
        Next LineNum

        'Extract pathnames from the remaining lines of the catalog file
        ReDim Pathname(1) 'Start an array (will be ReDimmed later)
        Do Until EOF(FSO)
            LookAHead = LineInput(FSO)
            ' A pathname starts at column 19 or column 57; A is the number of leading characters
            ' dropped.
            If Mid(LookAHead, 19, 1) = "/" Then
                A = 18
            ElseIf Mid(LookAHead, 57, 1) = "/" Then
                A = 56
            Else
                ' The first line that is not a pathname ends reading without an error, and the
                ' lines after it are ignored.
                CurState = "File"
                FileClose(FSO)
                Exit Sub
            End If
            'If we are here, then we have a pathname ...
            '  so save it and save the information in it.
            nPath = nPath + 1
            ReDim Preserve Pathname(nPath)
            Pathname(nPath) = Microsoft.VisualBasic.Right(LookAHead, Len(LookAHead) - A)
        Loop

        FileClose(FSO)
        Exit Sub

ErrorHandler:
        ' CurState tells a file that could not be opened from one that failed while reading,
        ' including a catalog shorter than ten lines. The error number is kept.
        If CurState = "Open" Then
            Err.Description = "File Not Found"
        ElseIf CurState = "File" Then
            Err.Description = "Bad Catalog File"
            FileClose(FSO)
        End If
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    Function PathIsValid(ByRef sPath As String) As Short
        Dim i As Integer, j As Integer
        Dim SlashCount As Integer
        Dim L As Integer
        Dim sTest As String
        Dim stat As Integer

        ' Seven slashes is the shortest possible path, with all six parts empty.
        If Len(sPath) < 7 Then
            PathIsValid = -4
            Exit Function
        End If
        If Len(sPath) > 80 Then
            PathIsValid = -5
            Exit Function
        End If

        'Must start with that infernal slash!
        If Mid(sPath, 1, 1) <> "/" Then
            PathIsValid = -1
            Exit Function
        End If
        'Last character must be a slash
        If Mid(sPath, Len(sPath), 1) <> "/" Then
            PathIsValid = -2
            Exit Function
        End If
        'There should also be exactly 7 slashes
        SlashCount = 0
        For i = 1 To Len(sPath)
            If Mid(sPath, i, 1) = "/" Then
                SlashCount = SlashCount + 1
            End If
        Next i
        If SlashCount <> 7 Then
            PathIsValid = -3
            Exit Function
        End If

        'Find length of the path parts and test each one
        L = 1
        j = 2
        ' Parts A to F are checked in order. With exactly seven slashes and a slash at both ends,
        ' the inner loop always stops on a slash. Example: in "/A/BB/C/D/E/F/" the second part has
        ' L = 4 and j stops at 6, giving "BB".
        For i = 1 To 6
            L = j
            Do While Mid(sPath, j, 1) <> "/"
                j = j + 1
            Loop
            sTest = Mid(sPath, L, j - L)
            stat = PathPartIsValid(sTest)
            If stat <> 0 Then
                PathIsValid = CShort(stat)
                Exit Function
            End If
            'we found a good part ... now start the next part
            j = j + 1
        Next i

        PathIsValid = 0
    End Function

    ''' <summary>
    ''' Checks one pathname part. An empty part passes, since the loop does not run.
    ''' </summary>
    Function PathPartIsValid(ByRef sPart As String) As Short
        Dim i As Integer
        Dim c As String 'Test character

        If Len(sPart) > 32 Then
            PathPartIsValid = -7
            Exit Function
        End If

        For i = 1 To Len(sPart)
            c = Mid(sPart, i, 1)
            ' A character counts as a letter when its upper and lower case differ, so accented
            ' letters also pass. Anything else must be in the list below, a digit or an
            ' underscore.
            If UCase(c) = LCase(c) Then 'a character other than alphabets
                ' The empty Case bodies accept the character. Visual Basic cases do not fall
                ' through, so only a space runs the position check.
                Select Case c
                    Case "!"
                    Case "$"
                    Case "%"
                    Case "&"
                    Case "("
                    Case ")"
                    Case "*"
                    Case "+"
                    Case "-"
                    Case "."
                    Case ":"
                    Case ";"
                    Case "<"
                    Case ">"
                    Case "?"
                    Case "{"
                    Case "}"
                    Case "["
                    Case "]"
                    Case "\"
                    Case "|"
                    Case "~"
                    Case " "
                        If i = 1 Or _
                           i = Len(sPart) Then
                            'space is not allowed in the first place nor the last place in the pathname.
                            PathPartIsValid = -6
                            Exit Function
                        End If
                    Case Else
                        If Not IsNumeric(c) And c <> "_" Then
                            PathPartIsValid = -6
                            Exit Function
                        End If
                End Select
            End If
        Next i

        PathPartIsValid = 0
    End Function

    ''' <summary>
    ''' Texts for the codes returned by PathIsValid and PathPartIsValid.
    ''' </summary>
    Function PathValidError(ByRef ErrCode As Short) As String
        Select Case ErrCode
            Case 0
                PathValidError = "Pathname is valid"
            Case -1
                PathValidError = "First character in pathname is not a slash"
            Case -2
                PathValidError = "Last character in pathname is not a slash"
            Case -3
                PathValidError = "The number of slashes in the pathname is not 7"
            Case -4
                PathValidError = "There are fewer than 7 characters in the pathname"
            Case -5
                PathValidError = "There are more than 80 characters in the pathname"
            Case -6
                PathValidError = "Illegal characters were found in the pathname"
            Case -7
                PathValidError = "There are more than 32 characters in a pathname part"
            Case Else
                PathValidError = "Unknown Error"
        End Select
    End Function

    Function ExtractPathPart(ByRef sPath As String, ByRef sPartLabel As String, ByRef sPartText As String) As Short
        ' sPath is a pathname that may or may not contain
        ' a valid pathname (i.e. consistent with PathNameIsValid.
        ' sPartLabel is a label "A", "B", "C", "D", "E", or "F"
        ' sPartText is the returned text of the requested label
        ' if sPart is valid, the return value = 0,
        ' if sPart is not valid, the return value is <> 0

        Dim i, ssLen, slCnt As Integer
        Dim spLen As Integer

        ' The label is upper-cased in the caller's variable too, since it is passed ByRef.
        sPartLabel = UCase(sPartLabel)
        Select Case sPartLabel
            Case "A"
                slCnt = 1
            Case "B"
                slCnt = 2
            Case "C"
                slCnt = 3
            Case "D"
                slCnt = 4
            Case "E"
                slCnt = 5
            Case "F"
                slCnt = 6
            Case Else
                ExtractPathPart = -1
                Exit Function
        End Select

        ssLen = 0
        spLen = 2
        ' The scan starts at character 2, so the first character is taken as the leading slash,
        ' and part N ends at the Nth slash after it. Example: "/A/B/C/D/E/F/" with "C" stops at
        ' character 7 with spLen = 6, giving "C".
        For i = 2 To Len(sPath)
            If Mid(sPath, i, 1) = "/" Then
                ssLen = ssLen + 1
                If ssLen = slCnt Then
                    sPartText = Mid(sPath, spLen, i - spLen)
                    ExtractPathPart = 0
                    Exit Function
                Else
                    spLen = i + 1
                End If
            End If
        Next i

        ' Fewer slashes than the part needs gives -2 and leaves sPartText unchanged; an unknown
        ' label gives -1.
        ExtractPathPart = -2

    End Function

    Sub AddDSSTime(ByRef sDate As String, ByRef sTime As String, ByRef lNumIntervals As Integer, ByRef sInterval As String)
        '===================================================================
        ' This procedure adds a number in time to the current DSS Date and
        ' Time.  It takes into consideration the interval of time.  For example
        ' if the starting time is 0800 on November 15, 1970 and you increment
        ' it by 2 8-hour intervals, then the new time will be 2400 November 15,
        ' 1970.  It can also be used to increment years and months that do not
        ' necessarily have the same number of days.

        Dim dFraction As Double 'Fractional part of a day added to the time
        Dim dNewDate As Date
        Dim nMonth As Short, nDay As Short, nYear As Short, nAddYears As Short
        Dim DSSTime As Date

        ' DSStoDateTime takes both arguments ByRef, so an empty time or 2400 is already normalised
        ' in the caller's variables from here on.
        DSSTime = DSStoDateTime(sDate, sTime)

        ' Interval names are compared without regard to case and must match one of the names below
        ' exactly. dFraction is in days, e.g. 4 intervals of 15MINUTE give 60 / 1440 = 0.0417 day.
        Select Case UCase(sInterval)
            Case "1MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 1 / 60 / 24
            Case "2MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 2 / 60 / 24
            Case "3MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 3 / 60 / 24
            Case "4MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 4 / 60 / 24
            Case "5MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 5 / 60 / 24
            Case "10MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 10 / 60 / 24
            Case "15MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 15 / 60 / 24
            Case "20MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 20 / 60 / 24
            Case "30MINUTE"
                'Convert minutes to days
                dFraction = lNumIntervals * 30 / 60 / 24
            Case "1HOUR"
                'Convert hours to days
                dFraction = lNumIntervals * 1 / 24
            Case "2HOUR"
                'Convert hours to days
                dFraction = lNumIntervals * 2 / 24
            Case "3HOUR"
                'Convert hours to days
                dFraction = lNumIntervals * 3 / 24
            Case "4HOUR"
                'Convert hours to days
                dFraction = lNumIntervals * 4 / 24
            Case "6HOUR"
                'Convert hours to days
                dFraction = lNumIntervals * 6 / 24
            Case "8HOUR"
                'Convert hours to days
                dFraction = lNumIntervals * 8 / 24
            Case "12HOUR"
                'Convert hours to days
                dFraction = lNumIntervals * 12 / 24
            Case "1DAY"
                'Add this number of days
                dFraction = lNumIntervals * 1
            Case "1WEEK"
                'Add this number of weeks
                dFraction = lNumIntervals * 1 * 7
            Case "1MONTH"
                'Do this in a computer, not human-friendly mode
                '  Count months based on months, so starting day
                '  can become 29, 30, or 31 in months that do not
                '  have at least 31 days.
                nAddYears = CShort(Fix(lNumIntervals / 12))
                nDay = CShort(Day(DSSTime))
                nYear = CShort(Year(DSSTime))
                nMonth = CShort(Month(DSSTime))
                ' Months carry into years. Example: November (11) plus 14 intervals gives
                ' nAddYears = 1, then 2 + 11 = 13 > 12, so one more year and month 1. November
                ' 1970 becomes January 1972.
                If (lNumIntervals Mod 12) + nMonth > 12 Then
                    nAddYears = CShort(nAddYears + 1)
                    nMonth = CShort(lNumIntervals Mod 12 + nMonth - 12)
                Else
                    nMonth = CShort(nMonth + (lNumIntervals Mod 12))
                End If
                nYear = CShort(nYear + nAddYears)
                ' For month steps only sDate is rewritten. sTime keeps the value it had after
                ' DSStoDateTime.
                Call DateTimetoDSS(CStr(nMonth) & "/" & CStr(nDay) & _
                    "/" & CStr(nYear), sDate, "")
                Exit Sub
            Case "1YEAR"
                'Do this in a computer, not human-friendly mode
                '  Count years based on years, so starting day
                '  can become 29 in leap years.
                sDate = Mid(sDate, 1, 5) & CStr(CShort(Mid(sDate, 6, 4)) + lNumIntervals)
                Exit Sub
            Case Else
                ' An interval not listed clears both outputs, so callers can test for an empty
                ' date.
                sDate = ""
                sTime = ""
                Exit Sub
        End Select

        dNewDate = AddTime(DSSTime, dFraction)
        Call DateTimetoDSS(CStr(dNewDate), sDate, sTime)

    End Sub

    Public Function AddTime(ByRef dtStart As Date, ByRef dAmount As Double) As Date
        '===============================================
        'Routine to add in time, taking care of AD and BC dates
        'Allows the relationships that Range(Date#(1), Date#(10)) = 9 to
        '  hold in either an AD or BC date is being dealt with. 
        Dim dFraction As Double 'Fractional part of dAmount 
        Dim dNewDate As Date 'Resulting date 
        If dtStart.ToOADate < 0 Then
            ' CShort rounds dAmount only for this integer test, so amounts beyond ±32767 raise an
            ' overflow when the start date is before 1899.
            If dAmount <> CShort(dAmount) Then
                dFraction = dAmount - Fix(dAmount)
                ' Before 30 Dec 1899 an OLE date value counts whole days backwards but the time of
                ' day forwards, so a plain sum puts the time on the wrong side. Example: start
                ' -1.0 (29 Dec 1899 00:00) plus 0.25 gives -1 + 0.75 + 0 - 1 = -1.25, which is 29
                ' Dec 1899 06:00. Adding directly would give -0.75, which reads as 30 Dec 1899
                ' 18:00.
                dNewDate = Date.FromOADate(dtStart.ToOADate + (1 - dFraction) + Fix(dAmount) - 1)
            Else
                dNewDate = Date.FromOADate(dtStart.ToOADate + dAmount)
            End If
        Else
            dNewDate = Date.FromOADate(dtStart.ToOADate + dAmount)
        End If
        AddTime = dNewDate
    End Function

    ''' <summary>
    ''' Writes the DSS date DDMMMYYYY and time HHMM, dropping seconds. The input must be parsable by
    ''' CDate.
    ''' </summary>
    Sub DateTimetoDSS(ByRef sDateTime As String, _
        Optional ByRef sDSSDate As String = "", _
        Optional ByRef sDSSTime As String = "")

        Dim sHour As String, sMinute As String
        Dim sDay As String, sMonth As String, sYear As String

        sHour = CStr(Hour(CDate(sDateTime)))
        If Len(sHour) < 2 Then
            sHour = "0" & sHour
        End If
        sMinute = CStr(Minute(CDate(sDateTime)))
        If Len(sMinute) < 2 Then
            sMinute = "0" & sMinute
        End If
        sDSSTime = sHour & sMinute
        ' Midnight is written as 0000. This block is empty, so 2400 is never produced.
        If sDSSTime = "0000" Then
            'If you want to change a time from 00:00 to 24:00, do it here
        End If

        sDay = CStr(Day(CDate(sDateTime)))
        If Len(sDay) < 2 Then
            sDay = "0" & sDay
        End If
        ' The month abbreviation comes from the current culture and is upper-cased, so it is "NOV"
        ' only under an English culture.
        sMonth = UCase(CDate(sDateTime).ToString("MMM"))
        ' The year is not padded, so years below 1000 give a date shorter than nine characters.
        sYear = CStr(Year(CDate(sDateTime)))
        sDSSDate = sDay & sMonth & sYear
    End Sub

    ''' <summary>
    ''' Converts a DSS date (DDMMMYYYY) and time (HHMM) into a date string in the current culture's
    ''' format. Both arguments may be rewritten.
    ''' </summary>
    Function DSStoDateTime(Optional ByRef sDate As String = "", _
        Optional ByRef sTime As String = "") As String

        Dim sSpaceDateTime As String
        Dim sColonTime As String
        Dim TimeHolder As String
        Dim DSSTime As Date

        ' An empty time is treated as midnight, and the caller's variable becomes "0000" because
        ' it is passed ByRef.
        If sTime = "" Then
            sTime = "0000"
        End If

        If sDate <> "" Then
            ' Splits DDMMMYYYY into "DD MMM YYYY" so CDate can parse it, e.g. "15NOV1970" becomes
            ' "15 NOV 1970".
            sSpaceDateTime = Mid(sDate, 1, 2) & " " & _
                Mid(sDate, 3, 3) & " " & _
                Mid(sDate, 6, 4)
        End If

        ' 2400 means the end of the day, so the date is rolled forward and both caller variables
        ' are rewritten, e.g. "15NOV1970","2400" becomes "16NOV1970","0000".
        If sTime = "2400" Then
            TimeHolder = DSStoDateTime(sDate, "")
            TimeHolder = DateAdd(DateInterval.Day, 1, CDate(TimeHolder))
            Call DateTimetoDSS(TimeHolder, sDate, "")
            'Reset the stuff to the next day
            sSpaceDateTime = Mid(sDate, 1, 2) & " " & _
                Mid(sDate, 3, 3) & " " & _
                Mid(sDate, 6, 4)
            sTime = "0000"
            sColonTime = Mid(sTime, 1, 2) & ":" & Mid(sTime, 3, 2) & ":00"
        ElseIf sTime <> "" Then
            sColonTime = Mid(sTime, 1, 2) & ":" & Mid(sTime, 3, 2) & ":00"
        End If

        If sTime <> "" And sDate <> "" Then
            DSSTime = CDate(sSpaceDateTime & " " & sColonTime)
            DSStoDateTime = CStr(DSSTime)
        ElseIf sDate <> "" Then
            DSSTime = CDate(sSpaceDateTime)
            DSStoDateTime = CStr(DSSTime)
        ElseIf sTime <> "" Then
            DSStoDateTime = CStr(CDate(sColonTime))
        End If
    End Function

    ''' <summary>
    ''' A DSS time is four characters, HHMM, with hours 0 to 24 and minutes 0 to 59.
    ''' </summary>
    Function IsDSSTime(ByRef sTime As String) As Boolean

        Dim i As Short 'character index of sTime
        Dim h, m As String 'Hours and Minutes

        IsDSSTime = False
        If Len(sTime) = 4 Then
            If IsNumeric(sTime) Then
                ' All-digit times must lie in 0001 to 2400, so "0000" fails and midnight has to be
                ' written "2400".
                If CShort(sTime) <= 0 Or CShort(sTime) > 2400 Then
                    Exit Function
                End If
            End If

            h = Mid(sTime, 1, 2)
            m = Mid(sTime, 3, 2)

            If IsNumeric(h) And IsNumeric(m) Then
                If CShort(h) = CDbl(h) And CShort(m) = CDbl(m) Then
                    'Now check for a decimal point (that shouldn't be)
                    For i = 1 To 4
                        ' CShort accepts a part like "1.", so a decimal point is rejected
                        ' separately.
                        If Mid(sTime, i, 1) = "." Then
                            Exit Function
                        End If
                    Next i
                    'Finally, make sure each part in the correct range
                    If CShort(h) >= 0 And CShort(h) <= 24 And _
                       CShort(m) >= 0 And CShort(m) <= 59 Then
                        IsDSSTime = True
                    End If
                End If
            End If
        End If
    End Function

    Function IsDSSDate(ByRef sDate As String) As Boolean
        'Is the string passed into this function a valid DSS date ?
        Dim i As Integer
        Dim c As String
        Dim sD, sM, sY As String
        Dim sTrialDate As String

        IsDSSDate = False
        If Len(sDate) <> 9 Then Exit Function

        'No punctuation is allowed
        For i = 1 To Len(sDate)
            c = Mid(sDate, i, 1)
            ' Punctuation is rejected first so the numeric tests below cannot accept forms like
            ' "1." or "-1".
            If c = "." Or c = "/" Or c = " " Or c = "-" Then Exit Function
        Next i

        sD = Mid(sDate, 1, 2)
        sM = Mid(sDate, 3, 3)
        sY = Mid(sDate, 6, 4)

        ' The day and year must be numeric, and the month must not be.
        If Not (IsNumeric(sD)) Or (Not (IsNumeric(sY))) Or IsNumeric(sM) Then Exit Function

        'We need to have the day between 1 and ...
        'and we need to use a real month
        'Oh, and maybe this is a leap year, take that into account
        If CShort(sD) > 31 Then Exit Function
        sTrialDate = sD & " " & sM & " " & sY
        ' IsDate on "DD MMM YYYY" rejects days beyond the month's length, including 29 FEB in a
        ' non-leap year. Month names are read under the current culture.
        If IsDate(sTrialDate) Then
            IsDSSDate = True
        End If

    End Function

    Public Function ParseFileName(ByRef SFileIn As String) As String
        Dim I As Short

        For I = Len(SFileIn) To 1 Step -1
            If InStr("\" & IO.Path.DirectorySeparatorChar, Mid(SFileIn, I, 1)) Then Exit For
        Next I

        ' With no backslash (or path separator) the loop ends with I = 0 and the whole string is returned.
        ' "C:\data\a.dss" gives "a.dss".
        ParseFileName = Mid(SFileIn, I + 1, Len(SFileIn) - I)
    End Function

    Public Function ParsePath(ByRef sPathIn As String) As String
        Dim I As Short

        For I = Len(sPathIn) To 1 Step -1
            If InStr(":\", Mid(sPathIn, I, 1)) Then Exit For
        Next I

        ' Keeps everything up to the last ":" or "\": "C:\data\a.dss" gives "C:\data\", and a name
        ' with neither gives "".
        ParsePath = Microsoft.VisualBasic.Left(sPathIn, I)

    End Function

    Public Function GetFileExt(ByRef sFileName As String) As String
        Dim I As Short

        For I = Len(sFileName) To 1 Step -1
            If InStr(".\", Mid(sFileName, I, 1)) Then Exit For
        Next I

        If I = 0 OrElse Mid(sFileName, I, 1) = "\" Then I = Len(sFileName)
        GetFileExt = Right(sFileName, Len(sFileName) - I)

    End Function

    Public Function KeyInCollection(ByRef theCollection As Collection, ByRef sKey As String) As Boolean
        ' If the key is present, TheObject is set to the object with that key.
        Dim TheObject As Object

        On Error GoTo KeyNotInCollection

        ' Item raises an error for an absent key, and any error here is reported as False.
        ' Collection keys match without regard to case.
        TheObject = theCollection.Item(sKey)

        KeyInCollection = True
        Exit Function

KeyNotInCollection:

        KeyInCollection = False

    End Function

    Public Sub MSDateTime2TrackDateTime(ByRef sDateTime As String, _
        Optional ByRef sTrackDate As String = "", _
        Optional ByRef sTrackTime As String = "")

        Dim sHour As String, sMinute As String, sSecond As String
        Dim dtTrack As Date = CDate(sDateTime)
        Dim sDay As String, sMonth As String, sYear As String

        sHour = CStr(Hour(CDate(sDateTime)))
        If Len(sHour) < 2 Then
            sHour = "0" & sHour
        End If
        sMinute = CStr(Minute(CDate(sDateTime)))
        If Len(sMinute) < 2 Then
            sMinute = "0" & sMinute
        End If
        sSecond = CStr(Second(CDate(sDateTime)))
        If Len(sSecond) < 2 Then
            sSecond = "0" & sSecond
        End If
        sTrackTime = sHour & ":" & sMinute & ":" & sSecond
        ' Midnight is written as 24:00:00 of the day before the one that was parsed.
        If sTrackTime = "00:00:00" Then
            'If you want to change a time from 00:00 to 24:00, do it here
            sTrackTime = "24:00:00"
            dtTrack = dtTrack.AddDays(-1)
        End If

        sDay = CStr(Day(dtTrack))
        If Len(sDay) < 2 Then
            sDay = "0" & sDay
        End If
        'Full month name
        sMonth = UCase(Format(dtTrack, "MMMM"))
        sYear = CStr(Year(dtTrack))
        sTrackDate = sDay & " " & sMonth & " " & sYear

    End Sub

    Public Function OpenDSSFile(ByVal dssFileName As String, ByRef IFLTAB() As Integer, ByRef exMessage As String, _
       Optional ByRef ISTATRETURN As Integer = 0, Optional ByRef lMsgUNITRETURN As Long = 10) As Boolean
        'OpenDSSFile opens a DSS file, informing the user if there are errors.
        'Required parameters
        'dssFileName -- input -- String containing the name of the binary DSS file,
        'IFLTAB() -- output --  4096 byte integer array (workspace work area)
        'exMessage -- output -- String containing error message (eventually)

        Dim lMsgUNIT As Long
        Dim tName As String
        Dim tStat As Integer
        Dim ISTAT As Integer

        Try
            lMsgUNIT = 10
            tName = dssFileName & ".msg"

            ' The message file "<dssFileName>.msg" is opened on Fortran unit 10 first. If it
            ' cannot be opened, the DSS file is not opened at all.
            tStat = FORTRANOPENFILE(tName, Len(tName), lMsgUNIT)
            If tStat <> 0 Then
                'error condition in opening file
                exMessage = "Could not open message file: " & tName
                Return False
            End If
            ' ZSET runs before ZOPEN so that messages produced while opening also go to this unit.
            Call ZSET("MUNIT", Len("MUNIT"), " ", Len(" "), lMsgUNIT)

            ' Only the first element is passed ByRef, and the library uses it as the start of its
            ' file table. The array must therefore be sized for that table counting from index 1;
            ' element 0 is not used.
            Call ZOPEN(IFLTAB(1), dssFileName, Len(dssFileName), ISTAT)

            If ISTAT <> 0 Then
                exMessage = IOSTATMsgZOPEN(ISTAT)
                ' A failed open closes the message file. After a successful open it stays open,
                ' and its unit is handed back in lMsgUNITRETURN for the caller to close.
                tStat = FORTRANCLOSEFILE(lMsgUNIT)
                Return False
            End If
            ' ISTATRETURN and lMsgUNITRETURN are set only on success.
            ISTATRETURN = ISTAT
            lMsgUNITRETURN = lMsgUNIT
            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            Return False
        End Try

    End Function

    Public Function GenerateDSSCatalog(ByVal dssFileName As String, ByVal IFLTAB() As Integer, ByRef exMessage As String) As Boolean
        'GenerateDSSCatalog generates the DSS file catalog text file "DSSFileName.Cataloc".
        'Required parameters
        'dssFileName -- input -- String containing the name of the binary DSS file,
        'IFLTAB() -- input --  4096 byte integer array (workspace work area)
        'exMessage -- output -- String containing error message (eventually)

        Dim lCUNIT As Long
        Dim lGenCat As Long
        Dim lOpnCat As Long
        Dim lValidCat As Long
        Dim lCDUNT As Long
        Dim lGenCD As Long
        Dim lOpnCD As Long
        Dim lNRecs As Long
        Dim lNUNIT As Long
        Dim sinstr As String
        Dim lenINSTR As Long
        Dim labrev As Long
        Dim lsort As Long
        Dim lCDCAT As Long
        Dim tStat As Long
        Dim lMsgUNIT As Integer

        Try
            'generate File Catalog.
            'Open catalog files
            lCUNIT = 12
            lGenCat = -1
            lCDUNT = 0
            lGenCD = 0
            ' The catalog is written on Fortran unit 12, apart from message unit 10 used by
            ' OpenDSSFile.
            Call ZOPNCA(dssFileName, Len(dssFileName), lCUNIT, lGenCat, lOpnCat, lValidCat, lCDUNT, lGenCD, lOpnCD, lCDCAT, lNRecs)

            'generate catalog lines for the records in binary DSS file
            lNUNIT = 0
            sinstr = " "
            lenINSTR = Len(sinstr)
            labrev = 0
            lsort = 0 'save in DSS order
            Call ZCAT(IFLTAB(1), lCUNIT, lCDUNT, lNUNIT, sinstr, lenINSTR, labrev, lsort, lCDCAT, lNRecs)

            'This writes out lines describing the 
            'DSS data file into the text file
            'DSSFileName.CATALOC.
            tStat = FORTRANCLOSEFILE(lCUNIT)
            'close CUNIT

            If lOpnCD <> 0 Then
                ' The second catalog unit is closed only when ZOPNCA reported it open.
                tStat = FORTRANCLOSEFILE(lCDUNT)
                'close CDUNIT too
            End If
            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores entries from index 0 (entry n at n - 1), leaving one spare slot at the top. pathCount
    ''' is not reset, so passing an existing array and count appends to it.
    ''' </summary>
    Public Sub PathNamesInDSSCatalog(ByVal dssCatalogFileName As String, ByRef pathCount As Long, ByRef dssPathNames() As String, ByRef exMessage As String)
        ' Routine to get Pathnames from a DSS catalog file.
        ' Calling parameters:
        ' Input Variables:
        ' dssCatalogFileName -- String -- Name of DSS Catalog file. 
        ' Output Variables:
        ' dssPathNames() -- String array -- Array containing the pathnames found in the DSS catalog file.
        ' pathCount -- Long --   Number of paths found in the DSS catalog.

        Dim textLineCount As Long
        Dim textLine As String
        Dim endOfPathname As Long
        Dim DSS_File_Catalog As StreamReader

        Try
            DSS_File_Catalog = File.OpenText(dssCatalogFileName)
            'Open file for reading, using the StreamReader class.
            Do While DSS_File_Catalog.Peek() <> -1
                'read through all data in file until the end of file is reached.
                textLineCount = textLineCount + 1
                'read a line from the file.
                textLine = DSS_File_Catalog.ReadLine()
                ' The first ten lines are headings. A shorter file gives no paths and no message.
                If textLineCount > 10 Then
                    'Do for every line after line 10.
                    If Mid(textLine, 19, 1) = "/" Then
                        endOfPathname = 18
                    ElseIf Mid(textLine, 57, 1) = "/" Then
                        endOfPathname = 56
                    Else
                        ' A line without a pathname ends reading, and the paths found so far are
                        ' kept.
                        exMessage = "Bad Catalog File"
                        Exit Sub
                    End If
                    'Needed to update the pathnames array.
                    pathCount = pathCount + 1
                    ReDim Preserve dssPathNames(pathCount)
                    'Preserve names already in the array.
                    dssPathNames(pathCount - 1) = Right(textLine, Len(textLine) - endOfPathname)
                    'Store the pathname found in the catalog file.
                End If
            Loop
            Exit Sub
        Catch ex As Exception
            exMessage = ex.ToString
            Exit Sub
        Finally
            ' Runs on every exit, including Exit Sub, so the reader is always closed once opened.
            If Not DSS_File_Catalog Is Nothing Then
                DSS_File_Catalog.Close()
            End If
        End Try

    End Sub

End Module

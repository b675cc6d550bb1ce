' Helpers for moving attribute values between ArcGIS geodatabase rows and the rest of the
' application. They write a typed value into a row field, read values back with nulls mapped to
' Nothing or type defaults, and render tab-separated text as a formatted Word table with an
' optional heading row. A second group converts volumes and application rates to gallons and
' divides them to get acres. A third group detects the database behind a workspace from its SQL
' keywords, so GetDateField1 can build a date literal in that database's syntax. Most methods
' catch exceptions and return Nothing, an empty value or a default instead of raising, and
' AssignValue2Field keeps its latest problem in the shared ErrMsg.
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Word

Partial Public Class ImpactUtilities

    ''' <summary>
    ''' Builds a Word table from delimited text at rngAny, optionally adds a heading row, fits the
    ''' columns to their content, aligns them and returns the table. On any error it shows a warning
    ''' and returns Nothing. objWord is needed because first-column alignment works through the
    ''' application's Selection, which this method moves.
    ''' </summary>
    Public Shared Function CreateTableFromRecordset(ByRef objWord As Microsoft.Office.Interop.Word.Application, ByVal rngAny As Microsoft.Office.Interop.Word.Range, ByVal pcursor As ESRI.ArcGIS.Geodatabase.ICursor, ByVal sCommaDelimitedTable As String, Optional ByVal IncludeFieldNames As Boolean = False, Optional ByVal UseColNameList As Boolean = False, Optional ByVal ColList As ArrayList = Nothing) As Microsoft.Office.Interop.Word.Table
        Try
            Dim fieldIndex As Long
            Dim i As Integer
            Dim FieldName As ESRI.ArcGIS.Geodatabase.IField
            Dim myTable As Microsoft.Office.Interop.Word.Table

            'Add a delimited list of names to the range object & turns list into table
            rngAny.InsertAfter(sCommaDelimitedTable)

            ' Cells are split on tabs, not commas, so sCommaDelimitedTable must separate values
            ' with vbTab and rows with paragraph marks.
            myTable = rngAny.ConvertToTable(vbTab)

            If IncludeFieldNames = True Then

                With myTable

                    'Right-aligns the table text
                    .Range.ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphRight

                    'Left-aligns the first column and moves the cur point down to accomodate the added column names. 
                    'Then, the column names are added
                    .Columns.Item(1).Select()
                    objWord.Selection.ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphLeft
                    objWord.Selection.MoveDown()

                    ' Passing row 1 as the position inserts the new row above it, and
                    ' HeadingFormat marks that row to repeat as a heading on each page the table
                    ' spans.
                    .Rows.Add(myTable.Rows.Item(1)).HeadingFormat = True
                    ' Header cell n takes the nth list item, so ColList must follow the table's
                    ' column order and must be supplied whenever UseColNameList is True.
                    If UseColNameList = True Then
                        For i = 0 To ColList.Count - 1
                            ' fieldIndex starts at 0, so the first name lands in column 1.
                            fieldIndex += 1
                            .Cell(1, fieldIndex).Range.Text = ColList.Item(i)
                        Next
                    Else
                        For i = 0 To pcursor.Fields.FieldCount - 1

                            FieldName = pcursor.Fields.Field(i)

                            ' Geometry, ObjectID, blob, raster and GlobalID fields get no header
                            ' cell and do not advance fieldIndex, so headers line up only when the
                            ' delimited text skips the same field types in the same order. For
                            ' example, fields OBJECTID, Shape, NAME and AREA put NAME in column 1
                            ' and AREA in column 2.
                            If FieldName.Type <> esriFieldType.esriFieldTypeGeometry And _
                            FieldName.Type <> esriFieldType.esriFieldTypeOID And _
                            FieldName.Type <> esriFieldType.esriFieldTypeBlob And _
                            FieldName.Type <> esriFieldType.esriFieldTypeRaster And _
                            FieldName.Type <> esriFieldType.esriFieldTypeGlobalID Then

                                FieldName = pcursor.Fields.Field(i)

                                fieldIndex = fieldIndex + 1

                                ' The alias, not the field name, becomes the header text.
                                .Cell(1, fieldIndex).Range.Text = FieldName.AliasName
                            End If
                        Next
                    End If

                End With

            End If

            With myTable
                ' This pass runs after the heading row is added, so the header is fitted and
                ' aligned too, and column 1 is set left again because the whole table has just
                ' been right-aligned.
                .AutoFitBehavior(WdAutoFitBehavior.wdAutoFitContent)

                'Right-aligns column contents, first column left-aligned
                .Range.ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphRight
                .Columns.Item(1).Select()
                objWord.Selection.ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphLeft
                objWord.Selection.MoveDown()

            End With

            Return myTable

        Catch ex As Exception
            ' Execution falls out of the function after the warning, so the caller receives
            ' Nothing.
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)

        End Try

    End Function
    ''' <summary>
    ''' Converts Value to the field's type and writes it into Row. The checks run in order (missing
    ''' row, non-positive index, DBNull, empty text), and each failure stops the write, stores its
    ''' message in ErrMsg and shows it only when WriteLog is True. The row is not stored here, so
    ''' the change reaches the table only when the caller stores the row.
    ''' </summary>
    Public Shared Sub AssignValue2Field(ByVal Row As ESRI.ArcGIS.Geodatabase.IRow, ByVal FieldIndex As Integer, ByVal FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, ByVal Value As Object, Optional ByVal sFName As String = "", Optional ByVal WriteLog As Boolean = True, Optional ByVal roundNumbers As Boolean = False, Optional ByVal numberDecimals As Integer = 2)
        Dim FieldName As String
        Dim TabName As String
        Try
            If Row Is Nothing Then
                ErrMsg = "Failed to assign value to field as row is null"
                If WriteLog = True Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If
            Dim FieldLength As Integer
            Dim tbl As ITable = Row.Table
            Dim ds As IDataset = tbl
            TabName = ds.Name
            ' Only positive indexes pass, so both -1, which FindField returns for a missing name,
            ' and index 0 stop here.
            If FieldIndex > 0 Then
                FieldName = tbl.Fields.Field(FieldIndex).Name
                ' The declared length is kept for the string truncation below.
                FieldLength = tbl.Fields.Field(FieldIndex).Length
            Else
                ErrMsg = " Field index not found in table " & TabName
                If WriteLog = True Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If
            If IsDBNull(Value) Then
                ErrMsg = "Value is null or invalid. Failed to assign value to field " & FieldName & " in table " & TabName
                If WriteLog = True Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If
            ' Nothing and empty text are rejected. A value CStr cannot convert throws into the
            ' Catch instead.
            If CStr(Value) Is Nothing OrElse CStr(Value).Length = 0 Then
                ErrMsg = "Value is null or invalid. Failed to assign value to field " & FieldName & " in table " & TabName
                If WriteLog = True Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If
            Select Case FieldType
                Case esriFieldType.esriFieldTypeDate
                    ' The time part is dropped: .Date keeps midnight, and the round trip through
                    ' CStr and CDate uses the current culture's date format.
                    Dim pDate As Date = CDate(Value)
                    Dim myDate As String = CStr(pDate.Date)
                    Value = myDate
                    Row.Value(FieldIndex) = CDate(Value)
                Case esriFieldType.esriFieldTypeDouble
                    Dim pVal As Double
                    pVal = CDbl(Value)
                    ' FormatNumber returns rounded text that converts back to Double. For example,
                    ' 2.3456 with numberDecimals 2 becomes 2.35.
                    If roundNumbers = True Then pVal = FormatNumber(pVal, numberDecimals)
                    Row.Value(FieldIndex) = pVal
                Case esriFieldType.esriFieldTypeInteger
                    ' CInt rounds halves to even, so 2.5 stores 2 and 3.5 stores 4. Out-of-range
                    ' values throw into the Catch.
                    Row.Value(FieldIndex) = CInt(Value)
                Case esriFieldType.esriFieldTypeSingle
                    Row.Value(FieldIndex) = CSng(Value)
                Case esriFieldType.esriFieldTypeSmallInteger
                    Row.Value(FieldIndex) = CShort(Value)
                Case esriFieldType.esriFieldTypeString
                    If CStr(Value).Length > FieldLength Then
                        ErrMsg = "Field length of " & FieldLength & " characters can not fit text that is " & CStr(CStr(Value).Length) & " long. Assigned partially the value " & CStr(Value) & " to field " & FieldName & " in table " & TabName
                        If WriteLog = True Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                        ' This keeps FieldLength characters: a 15-character text in a field of
                        ' length 10 is stored as its first 10 characters.
                        Dim pval As String = CStr(Value).Substring(0, FieldLength)
                        Row.Value(FieldIndex) = pval
                    Else
                        Row.Value(FieldIndex) = CStr(Value)
                    End If
                ' ObjectID fields and any type not listed are left unchanged, with no message.
                Case esriFieldType.esriFieldTypeOID
                Case Else
            End Select
        Catch ex As Exception

            ' Conversion or write failures always have a positive FieldIndex, so the message names
            ' the value. The other branch runs only when reading the table or its name failed
            ' first, and then sFName is the only field name available.
            If FieldIndex > 0 Then
                ErrMsg = "Failed to assign value " & CStr(Value) & " to field " & FieldName & " in table " & TabName
                If WriteLog = True Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
            Else
                ErrMsg = "Failed to find field " & sFName & " in table " & TabName
                If WriteLog = True Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Returns the raw value at FieldIndex, or Nothing both for a database null and for any
    ''' exception such as a bad index, so callers cannot tell those cases apart.
    ''' </summary>
    Public Shared Function GetValueFromField(ByRef Row As ESRI.ArcGIS.Geodatabase.IRow, ByVal FieldIndex As Integer) As Object
        Try

            If TypeOf Row.Value(FieldIndex) Is System.DBNull = False Then
                Return Row.Value(FieldIndex)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same as GetValueFromField, but the index is looked up by name with FindField on every call,
    ''' and any failure reading the value also yields Nothing.
    ''' </summary>
    Public Shared Function GetValueFromField1(ByRef Row As ESRI.ArcGIS.Geodatabase.IRow, ByVal Fieldname As String) As Object

        Try

            Dim index As Integer = Row.Fields.FindField(Fieldname)
            If TypeOf Row.Value(index) Is System.DBNull = False Then
                Return Row.Value(index)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Joins the items with ", ", so A, B, C gives "A, B, C". Nothing and an empty list both give
    ''' "": for an empty list, reading item 0 throws and the outer Catch returns the "" set just
    ''' before. An item that fails to concatenate is skipped by the inner Try.
    ''' </summary>
    Public Shared Function ArrayList2String(ByVal AL As ArrayList) As String
        Dim compoundString As String


        Try
            Dim ctr As Integer
            If AL Is Nothing Then
                compoundString = ""
                Return compoundString
            End If
            If AL.Count = 0 Then

                compoundString = ""

            End If
            compoundString = AL.Item(0)
            For ctr = 1 To AL.Count - 1
                Try
                    compoundString = compoundString & ", " & AL.Item(ctr)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        Return compoundString
    End Function
    ''' <summary>
    ''' Runs QF against TheTable and returns field FieldIndex of the first matching row only.
    ''' Database nulls become "" for date and string fields, 0 for the four numeric types, and
    ''' Nothing for other types. When no row matches, NextRow gives Nothing, the exception that
    ''' follows is swallowed, and the result is Nothing.
    ''' </summary>
    Public Shared Function GetFieldValueFromCursor(ByVal TheTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal QF As ESRI.ArcGIS.Geodatabase.IQueryFilter, _
                                                   ByVal FieldIndex As Integer) As Object
        Dim pRowCur As ESRI.ArcGIS.Geodatabase.ICursor
        Dim CurrentRow As ESRI.ArcGIS.Geodatabase.IRow
        Try

            pRowCur = TheTable.Search(QF, False)

            If pRowCur Is Nothing Then Exit Function

            CurrentRow = pRowCur.NextRow

            If TypeOf CurrentRow.Value(FieldIndex) Is System.DBNull = True Then
                Select Case CurrentRow.Fields.Field(FieldIndex).Type
                    Case esriFieldType.esriFieldTypeDate
                        Return ""
                    Case esriFieldType.esriFieldTypeDouble
                        Return 0
                    Case esriFieldType.esriFieldTypeInteger
                        Return 0
                    Case esriFieldType.esriFieldTypeSingle
                        Return 0
                    Case esriFieldType.esriFieldTypeSmallInteger
                        Return 0
                    Case esriFieldType.esriFieldTypeString
                        Return ""
                    Case Else
                        Exit Function
                End Select
            Else
                Return CurrentRow.Value(FieldIndex)
            End If
        Catch ex As Exception
        Finally
            ' Finally releases the cursor's COM object whether the method returned, exited or
            ' failed, so database resources are not held until garbage collection.
            If pRowCur Is Nothing = False Then
                Marshal.ReleaseComObject(pRowCur)
                pRowCur = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Divides a carrier volume by an equipment rate to get the acres it covers. For example,
    ''' CARRUOM "QUARTS" with 40 is 10 gallons and EQUOM "GALLONS/ACRE" with 5 is 5 gallons per
    ''' acre, giving 2 acres. An exception returns 0.
    ''' </summary>
    Public Shared Function ConvertUnitsToAcres(ByVal EQUOM As String, ByVal CARRUOM As String, ByVal EQUOMVAL As Double, ByVal CARRUOMVAL As Double) As Double
        Try
            Dim VolumeInGallons As String = GetVolumeInGallons(CARRUOM, CARRUOMVAL)
            Dim eqRate As Double = GetEqRateInGallonsPerAcre(EQUOM, EQUOMVAL)
            Return CDbl(VolumeInGallons) / eqRate
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Converts a quantity to gallons by unit name. Matching is exact and case-sensitive, so
    ''' "gallons" or an unlisted unit leaves the result at 0. For example, 256 OUNCES gives 2 and 16
    ''' PINTS gives 2.
    ''' </summary>
    Public Shared Function GetVolumeInGallons(ByVal CARRUOM As String, ByVal CARRUOMVal As Double) As Double
        Try
            Dim gallons As Double
            Select Case CARRUOM
                Case "GALLONS"
                    gallons = CARRUOMVal
                Case "OUNCES"
                    gallons = CARRUOMVal / 128
                Case "FLUID"
                    gallons = CARRUOMVal / 128
                Case "PINTS"
                    gallons = CARRUOMVal / 8
                Case "QUARTS"
                    gallons = CARRUOMVal / 4
                Case "POUNDS"
                    gallons = CARRUOMVal / 8
                Case "LITERS"
                    gallons = CARRUOMVal / 3.785
            End Select
            Return gallons
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Takes the part of EQUOM before "/" or, failing that, before "PER", removes its spaces and
    ''' converts EQUOMVAL with that unit. For example, "PINTS PER ACRE" with 16 reads as PINTS and
    ''' gives 2 gallons per acre. Only the unit before the divider is used. With neither divider,
    ''' asArray stays unset, indexing it throws, and the result is 0.
    ''' </summary>
    Public Shared Function GetEqRateInGallonsPerAcre(ByVal EQUOM As String, ByVal EQUOMVAL As Double) As Double
        Try
            Dim gallonsPerAcre As Double
            Dim asArray() As String
            If EQUOM.IndexOf("/") >= 0 Then
                asArray = EQUOM.Split("/"c)
            ElseIf EQUOM.IndexOf("PER") >= 0 Then
                asArray = EQUOM.Split(New String() {"PER"}, StringSplitOptions.None)
            End If
            Dim tmp As String = asArray(0)
            Dim equomstring As String = tmp.Replace(" ", "")
            gallonsPerAcre = GetVolumeInGallons(equomstring, EQUOMVAL)
            Return (gallonsPerAcre)
        Catch ex As Exception

        End Try
    End Function
    'Gets the database flavor of a workspace
    Public Shared Function GetGeodatabaseFlavor(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace) As String

        Try
            ' File-system workspaces return "Invalid" and local databases return "Access".
            ' Workspace types with no case here return Nothing.
            Select Case pWorkspace.Type
                Case esriWorkspaceType.esriFileSystemWorkspace
                    GetGeodatabaseFlavor = "Invalid"
                Case esriWorkspaceType.esriLocalDatabaseWorkspace
                    GetGeodatabaseFlavor = "Access"
                Case esriWorkspaceType.esriRemoteDatabaseWorkspace
                    Dim pSQLWorkspace As ESRI.ArcGIS.Geodatabase.ISQLSyntax
                    Dim pEnumKywd As ESRI.ArcGIS.esriSystem.IEnumBSTR
                    Dim sKywd As String

                    pSQLWorkspace = pWorkspace
                    ' The database's reserved keywords are scanned, and the last matching keyword
                    ' decides the result. "Unknown" stays if none match.
                    pEnumKywd = pSQLWorkspace.GetKeywords
                    sKywd = pEnumKywd.Next
                    GetGeodatabaseFlavor = "Unknown"
                    ' The enumerator returns Nothing after the last keyword, and VB's string =
                    ' treats Nothing as equal to "", which ends the loop.
                    Do Until sKywd = ""
                        Select Case sKywd
                            Case "ACCESS"
                                GetGeodatabaseFlavor = "Oracle"
                            Case "AUTHORIZATION"
                                GetGeodatabaseFlavor = "SQLServer"
                            Case "?"
                                GetGeodatabaseFlavor = "Informix"
                            Case "?"
                                GetGeodatabaseFlavor = "DB2"
                        End Select

                        sKywd = pEnumKywd.Next
                    Loop
            End Select
        Catch ex As Exception
            ' A workspace that is not an ISQLSyntax, or a failing keyword read, lands here.
            GetGeodatabaseFlavor = "Unknown"
        End Try

    End Function
    ''' <summary>
    ''' Builds a date literal for a where clause in the syntax of the workspace's database, as
    ''' reported by GetGeodatabaseFlavor. Without IncludeTime the time is fixed at 00:00:00. Flavors
    ''' with no case here, including "Invalid" and "Unknown", return Nothing, as does any exception.
    ''' </summary>
    Public Shared Function GetDateField1(ByVal pWS As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal MyDate As Date, Optional ByVal IncludeTime As Boolean = False) As String
        Try
            Dim sFieldExpr As String

            Dim MDay As String

            Dim myHours As String
            Dim myMinutes As String
            Dim mySeconds As String

            Dim MyMonth As String
            Dim MyYear As String

            Dim pDBProperty As String
            pDBProperty = GetGeodatabaseFlavor(pWS)
            ' The parts are converted to text without zero padding, so month 3, day 5 and time
            ' 9:07:03 appear as "3-5" and "9:7:3".
            MyYear = MyDate.Year
            MyMonth = MyDate.Month
            MDay = MyDate.Day
            myHours = MyDate.Hour
            myMinutes = MyDate.Minute
            mySeconds = MyDate.Second
            Dim myTimeComponent As String = myHours & ":" & myMinutes & ":" & mySeconds
            Select Case pDBProperty
                Case "Access"
                    If IncludeTime = False Then
                        ' Access literals are enclosed in # and ordered month-day-year.
                        sFieldExpr = "#" & MyMonth & "-" & MDay & "-" & MyYear & " 00:00:00#"
                    Else
                        sFieldExpr = "#" & MyMonth & "-" & MDay & "-" & MyYear & " " & myTimeComponent & "#"
                    End If

                Case "Oracle"
                    If IncludeTime = False Then
                        ' Oracle parses the text with TO_DATE and an explicit format mask, in
                        ' year-month-day order.
                        sFieldExpr = "TO_DATE('" & MyYear & "-" & MyMonth & "-" & MDay & " 00:00:00','YYYY-MM-DD HH24:MI:SS')"
                    Else
                        sFieldExpr = "TO_DATE('" & MyYear & "-" & MyMonth & "-" & MDay & " " & myTimeComponent & "','YYYY-MM-DD HH24:MI:SS')"
                    End If

                Case "SQLServer"
                    If IncludeTime = False Then
                        ' SQL Server receives plain quoted year-month-day text, and Informix below
                        ' gets the same form.
                        sFieldExpr = "'" & MyYear & "-" & MyMonth & "-" & MDay & " 00:00:00'"
                    Else
                        sFieldExpr = "'" & MyYear & "-" & MyMonth & "-" & MDay & " " & myTimeComponent & "'"
                    End If

                Case "Informix"
                    If IncludeTime = False Then
                        sFieldExpr = "'" & MyYear & "-" & MyMonth & "-" & MDay & " 00:00:00'"
                    Else
                        sFieldExpr = "'" & MyYear & "-" & MyMonth & "-" & MDay & " " & myTimeComponent & "'"
                    End If
                Case "DB2"
                    If IncludeTime = False Then
                        sFieldExpr = "TO_DATE('" & MyYear & "-" & MyMonth & "-" & MDay & " 00:00:00','YYYY-MM-DD HH24:MI:SS'"
                    Else
                        sFieldExpr = "TO_DATE('" & MyYear & "-" & MyMonth & "-" & MDay & " " & myTimeComponent & "','YYYY-MM-DD HH24:MI:SS'"
                    End If
            End Select

            ' sFieldExpr is still unset here when the flavor matched no case.
            Return sFieldExpr

        Catch ex As Exception

        End Try

    End Function

End Class

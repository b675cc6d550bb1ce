' Shared helpers that turn dates into SQL literals for several database flavors, pick a LIKE
' wildcard, parse and format dates, numbers, coordinates, areas and township, range and section
' codes, and wire WinForms DataGrids to DataSets. The grid helpers run in order: SetUpDataGrid or
' SetUpDataGridOnly builds a DataSet whose one table is named after the grid name and binds the
' grid to it. SetupTableStyle then finds or creates a table style with that same mapping name, and
' callers pass it to CreateGridTextBox to add columns. Each method catches its own exceptions, so
' outside a few explicit returns a failure yields the return type's default value instead of an
' exception.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster

Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.DataTableReader
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class ImpactUtilities
    ''' <summary>
    ''' Builds a date literal to splice into a where clause for the given database flavor, with
    ''' midnight as the time unless IncludeTime is True. An unknown flavor leaves sDate unassigned,
    ''' so the function returns Nothing.
    ''' </summary>
    Public Shared Function GetDateField(ByVal GDBFlavor As String, ByVal MyDate As System.DateTime, Optional ByVal IncludeTime As Boolean = False) As String
        Dim sDate As String
        Dim sYear As String
        Dim sMonth As String
        Dim sDay As String
        Dim sHours As String
        Dim sMinutes As String
        Dim sSeconds As String
        Dim sTime As String
        Try
            sYear = MyDate.Year
            sMonth = MyDate.Month
            sDay = MyDate.Day
            sHours = MyDate.Hour
            sMinutes = MyDate.Minute
            sSeconds = MyDate.Second
            sTime = sHours + ":" + sMinutes + ":" + sSeconds
            ' Month and day are padded to two digits, e.g. 5 January 2008 gives sMonth "01" and
            ' sDay "05". The year and the parts of sTime are not padded.
            If sMonth.Length = 1 Then
                sMonth = "0" & sMonth ' Make sure all are in two digits
            End If
            If sDay.Length = 1 Then
                sDay = "0" & sDay ' Make sure all are in two digits
            End If
            Select Case GDBFlavor
                ' Access wants a #-delimited month-day-year literal, e.g. "#01-05-2008 00:00:00#".
                Case "Access"   ' #01-01-2008#
                    If IncludeTime = False Then
                        sDate = "#" & sMonth & "-" & sDay & "-" & sYear & " 00:00:00#"
                    Else
                        sDate = "#" & sMonth & "-" & sDay & "-" & sYear & " " & sTime & "#"
                    End If

                ' Oracle and DB2 get an explicit TO_DATE with a 24-hour mask, e.g.
                ' "TO_DATE('2008-01-05 00:00:00','YYYY-MM-DD HH24:MI:SS')", so the result does not
                ' depend on the session's date settings.
                Case "Oracle"
                    If IncludeTime = False Then
                        sDate = "TO_DATE('" & sYear & "-" & sMonth & "-" & sDay & " 00:00:00','YYYY-MM-DD HH24:MI:SS')"
                    Else
                        sDate = "TO_DATE('" & sYear & "-" & sMonth & "-" & sDay & " " & sTime & "','YYYY-MM-DD HH24:MI:SS'" & ")"
                    End If

                ' SQL Server and Informix get a plain quoted year-month-day text, and the server
                ' converts it. How it reads that text depends on the server's own date settings.
                Case "SQLServer"    ' Match this format with the date format of the site and server is running in!
                    If IncludeTime = False Then
                        sDate = "'" & sYear & "-" & sMonth & "-" & sDay & " 00:00:00'"
                    Else
                        sDate = "'" & sYear & "-" & sMonth & "-" & sDay & " " & sTime & "'"
                    End If

                Case "Informix"
                    If IncludeTime = False Then
                        sDate = "'" & sYear & "-" & sMonth & "-" & sDay & " 00:00:00'"
                    Else
                        sDate = "'" & sYear & "-" & sMonth & "-" & sDay & " " & sTime & "'"
                    End If

                Case "DB2"
                    If IncludeTime = False Then
                        sDate = "TO_DATE('" & sYear & "-" & sMonth & "-" & sDay & " 00:00:00','YYYY-MM-DD HH24:MI:SS'" & ")"
                    Else
                        sDate = "TO_DATE('" & sYear & "-" & sMonth & "-" & sDay & " " & sTime & "','YYYY-MM-DD HH24:MI:SS'" & ")"
                    End If

            End Select

            Return sDate

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the multi-character wildcard for LIKE patterns: "%" for Oracle, and "*" for Access
    ''' and for every other flavor.
    ''' </summary>
    Public Shared Function GetLIKECharacter(ByVal GDBFlavor As String) As String
        Try

            Select Case GDBFlavor
                Case "Access"
                    Return "*"
                Case "Oracle"
                    Return "%"
                Case Else
                    Return "*"
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Parses month/day/year text split on "/", e.g. "09/25/1995" gives month 9, day 25, year 1995.
    ''' Fewer than three parts, non-numeric parts or an impossible date such as "02/30/2000" throw,
    ''' and the caught error makes the function return the default DateTime.
    ''' </summary>
    Public Shared Function GetDate(ByVal DateText As String) As System.DateTime
        Dim dDate As System.DateTime
        Dim sTokens As String()
        Dim iMonth As Integer
        Dim iDay As Integer
        Dim iYear As Integer

        Try
            sTokens = DateText.Split("/")

            ' Assuming that the format of the date string is 09/25/1995 (09/25/1995 Here)
            iMonth = sTokens.GetValue(0)
            iDay = sTokens.GetValue(1)
            iYear = sTokens.GetValue(2)
            ' The DateTime constructor checks the ranges, so month 13 or day 32 fails here instead
            ' of rolling over.
            dDate = New System.DateTime(iYear, iMonth, iDay)
            Return dDate
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Projects a point to geographic WGS 84 latitude and longitude. The point passed in is changed
    ''' in place and the same object is returned, so callers holding pPoint see the new coordinates.
    ''' </summary>
    Public Shared Function ProjectPoint2WSG84(ByVal pPoint As IPoint) As IPoint
        Try
            ' WSG84 which is datum for LAT LONG
            Dim pSpatialRefenceEnvironment As SpatialReferenceEnvironment = New SpatialReferenceEnvironment
            Dim pGeographicCoordSystem As IGeographicCoordinateSystem
            ' 4326 is the standard EPSG factory code for the WGS 84 geographic coordinate system.
            pGeographicCoordSystem = pSpatialRefenceEnvironment.CreateGeographicCoordinateSystem(4326)
            Dim pSpatialRef As ISpatialReference
            pSpatialRef = pGeographicCoordSystem
            pPoint.Project(pSpatialRef)
            Return pPoint
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Formats a number with the ArcObjects numeric formatter, rounded to NumDecimals places and
    ''' without a thousands separator or plus sign. For example, 12345.678 with 2 decimals gives
    ''' "12345.68".
    ''' </summary>
    Public Shared Function FormatNumber(ByVal dValue As Double, ByVal NumDecimals As Integer) As String
        Dim pNumericFormat As INumericFormat
        Dim pNumFormat As INumberFormat
        Try

            pNumericFormat = New ESRI.ArcGIS.esriSystem.NumericFormat
            With pNumericFormat
                .AlignmentOption = esriSystem.esriNumericAlignmentEnum.esriAlignLeft
                .RoundingOption = esriSystem.esriRoundingOptionEnum.esriRoundNumberOfDecimals
                .RoundingValue = NumDecimals
                .ShowPlusSign = False
                .UseSeparator = False
                .ZeroPad = False
            End With

            pNumFormat = pNumericFormat
            Return pNumFormat.ValueToString(dValue)
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Converts decimal degrees to degrees, minutes and whole seconds plus a hemisphere letter. For
    ''' example, -118.5 as a longitude traces to Degree -118, Remainder 30, Minutes 30, Seconds 0
    ''' and gives "-118 Deg 30 Min 0 Sec W". The minus sign stays on the degree as well as the
    ''' letter.
    ''' </summary>
    Public Shared Function GetLatLongInDegMin(ByVal DegreeVal As Double, ByVal IsLatitude As Boolean) As String
        Dim Degree As Integer
        Dim Minutes As Integer
        Dim Seconds As Integer
        Dim Remainder As Double
        Dim OneMinute As Double
        Dim sLatLongDegMin As String
        Try
            ' Ceiling for negatives and Floor for positives both cut toward zero, so the
            ' fractional part worked out below is never negative.
            If DegreeVal < 0 Then
                Degree = Math.Ceiling(DegreeVal)
            Else
                Degree = Math.Floor(DegreeVal)
            End If

            ' The fractional degree times 60 gives minutes with their own fraction, and that
            ' fraction times 60 gives seconds. Seconds are floored, not rounded.
            Remainder = ((Math.Abs(DegreeVal)) - Math.Abs(Degree)) * 60
            Minutes = Math.Floor(Remainder)

            OneMinute = (Math.Abs(Remainder) - Math.Abs(Minutes)) * 60
            Seconds = Math.Floor(OneMinute)

            sLatLongDegMin = Degree & " Deg " & Minutes & " Min " & Seconds & " Sec"

            ' The letter comes from the sign of the original value, not from Degree. That is what
            ' keeps a value like -0.5 marked "S" even though its degree part is 0.
            If IsLatitude = True Then
                If DegreeVal < 0 Then
                    sLatLongDegMin = sLatLongDegMin & " S"
                Else
                    sLatLongDegMin = sLatLongDegMin & " N"
                End If
            Else
                If DegreeVal < 0 Then
                    sLatLongDegMin = sLatLongDegMin & " W"
                Else
                    sLatLongDegMin = sLatLongDegMin & " E"
                End If
            End If
            Return sLatLongDegMin

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Checks the grid and the column list, showing a message box and leaving the ByRef outputs
    ''' untouched if either is missing or the list is empty. Otherwise it returns the bound DataSet
    ''' and the grid's table style through the ByRef parameters.
    ''' </summary>
    Public Shared Sub SetUpDataGrid(ByVal DataGrid As DataGrid, ByVal DataGridName As String, ByVal ColNameList As Collections.ArrayList,
                                     ByRef TableStyle As DataGridTableStyle, ByRef DataSet As System.Data.DataSet)
        Try
            ' Check whether the DataGrid is nothing or not a valid
            If DataGrid Is Nothing Then
                MsgBox("DataGrid not found!", MsgBoxStyle.Information, "TELLENOR")
                Exit Sub
            End If

            ' Check whether the list of column names is valid?
            If ColNameList Is Nothing Then
                MsgBox("List of column names not found!", MsgBoxStyle.Information, "TELLENOR")
                Exit Sub
            End If

            If ColNameList.Count = 0 Then
                MsgBox("No Column name found!", MsgBoxStyle.Information, "TELLENOR")
                Exit Sub
            End If

            ' The DataSet and its table named DataGridName are built and bound first. The style
            ' made next uses the same name as its mapping name, so it applies to that bound table.
            DataSet = ImpactUtilities.MakeDataSet(DataGrid, DataGridName, ColNameList)
            TableStyle = SetupTableStyle(DataGridName, DataGrid, Drawing.Color.LightGray)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates a DataSet holding one table named DataGridName, with one column per entry of
    ''' ColNameList, and binds the grid to that table.
    ''' </summary>
    Public Shared Function MakeDataSet(ByVal DataGrid As DataGrid, ByVal DataGridName As String, ByVal ColNameList As Collections.ArrayList) As DataSet
        Dim cDataColumn As DataColumn
        Dim cDataTable As DataTable
        Dim i As Integer
        Dim mydataset As DataSet
        Try
            mydataset = New DataSet
            ' Make a DataTable and connect the datagrid with the datatable
            cDataTable = New DataTable(DataGridName)

            For i = 0 To ColNameList.Count - 1
                ' make column with defined name and add to datatable
                cDataColumn = New DataColumn(ColNameList(i))
                ' Columns are made with only a name, so they hold strings. A duplicate name makes
                ' Columns.Add throw, the grid stays unbound and the function returns Nothing.
                cDataTable.Columns.Add(cDataColumn)
            Next

            ' Now add the datatable to datatset
            mydataset.Tables.Add(cDataTable)
            ' The data member passed to SetDataBinding is the table name, so it must equal the
            ' name given to the DataTable above.
            DataGrid.SetDataBinding(mydataset, DataGridName)
            Return mydataset
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Like SetUpDataGrid but without a column list. It returns an empty, bound table through
    ''' DataTable so the caller can add columns and rows to it later.
    ''' </summary>
    Public Shared Sub SetUpDataGridOnly(ByVal DataGrid As DataGrid, ByVal DataSetName As String, ByVal DataGridName As String,
                                     ByRef TableStyle As DataGridTableStyle, ByRef DataTable As DataTable, ByRef DataSet As System.Data.DataSet)
        Try
            ' Check whether the DataGrid is nothing or not a valid
            If DataGrid Is Nothing Then
                MsgBox("DataGrid not found!", MsgBoxStyle.Information, "TELLENOR")
                Exit Sub
            End If

            ImpactUtilities.MakeDataSetOnly(DataGrid, DataSetName, DataGridName, DataTable, DataSet)
            TableStyle = SetupTableStyle(DataGridName, DataGrid, Drawing.Color.LightGray)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates a DataSet named DataSetName with one column-less table named DataGridName, binds the
    ''' grid to that table, and hands both back through the ByRef parameters.
    ''' </summary>
    Public Shared Sub MakeDataSetOnly(ByVal DataGrid As DataGrid, ByVal DataSetName As String, ByVal DataGridName As String, ByRef DataTable As DataTable, ByRef mydataset As DataSet)
        Try

            mydataset = New DataSet(DataSetName)
            ' Make a DataTable and connect the datagrid with the datatable
            DataTable = New DataTable(DataGridName)

            ' Now add the datatable to datatset
            mydataset.Tables.Add(DataTable)
            DataGrid.SetDataBinding(mydataset, DataGridName)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the grid's table style mapped to DataGridName, creating it with light gray
    ''' alternating rows if the grid has none yet.
    ''' </summary>
    Public Shared Function SetupTableStyle(ByVal DataGridName As String, ByVal DataGrid As DataGrid, ByVal GridAlternatingColor As System.Drawing.Color) As DataGridTableStyle
        Dim MyTableStyle As DataGridTableStyle

        Try
            ' Reusing an existing style keeps repeated setup calls from adding a second style for
            ' the same table.
            If DataGrid.TableStyles.Contains(DataGridName) = False Then
                MyTableStyle = New DataGridTableStyle
                MyTableStyle.MappingName = DataGridName
                MyTableStyle.AlternatingBackColor = Color.LightGray
                DataGrid.TableStyles.Add(MyTableStyle)
            Else
                MyTableStyle = DataGrid.TableStyles(DataGridName)
            End If
            Return MyTableStyle
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Adds one text column style to TableStyle and shows sDefaultText in cells whose value is
    ''' DBNull.
    ''' </summary>
    Public Shared Sub CreateGridTextBox(ByVal ColumnName As String, ByVal ColumnHeading As String, ByVal ColumnWidth As Integer, ByVal TableStyle As DataGridTableStyle, Optional ByVal sDefaultText As String = "")
        Dim GridTextBox As DataGridTextBoxColumn
        Try
            GridTextBox = New DataGridTextBoxColumn
            ' The mapping name must match a DataColumn name in the bound table for the style to
            ' show that column's data.
            GridTextBox.MappingName = ColumnName
            GridTextBox.HeaderText = ColumnHeading
            GridTextBox.Width = ColumnWidth
            GridTextBox.NullText = sDefaultText
            ' add this column to the table style
            TableStyle.GridColumnStyles.Add(GridTextBox)
        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub CreateGridCheckBox(ByVal ColumnName As String, ByVal ColumnHeading As String, ByVal ColumnWidth As Integer, ByVal TableStyle As DataGridTableStyle)
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Joins the values of one, two or three named columns row by row into one text block, with
    ''' rows separated by carriage returns. It returns Nothing when the table has no rows or when
    ''' the given names fit none of the three patterns below, e.g. ColName1 and ColName3 set but
    ''' ColName2 empty.
    ''' </summary>
    Public Shared Function AppendColumnValuesInDataTable(ByVal pDataTable As DataTable, ByVal ColName1 As String, Optional ByVal ColName2 As String = "", Optional ByVal ColName3 As String = "") As String
        Dim i As Integer
        Dim iCol1 As Integer
        Dim iCol2 As Integer
        Dim iCol3 As Integer
        Dim ALList As Collections.ArrayList
        Dim pDataRow As DataRow
        Dim sTextVal As String
        Dim sTotalText As String
        Try
            ALList = New Collections.ArrayList
            ' Finds each column's index by exact name. If a name is not found, its index stays 0
            ' and the first column is read instead.
            For i = 0 To pDataTable.Columns.Count - 1
                If pDataTable.Columns(i).ColumnName = ColName1 Then
                    iCol1 = i
                End If
                If ColName2.Length > 0 Then
                    If pDataTable.Columns(i).ColumnName = ColName2 Then
                        iCol2 = i
                    End If
                End If
                If ColName3.Length > 0 Then
                    If pDataTable.Columns(i).ColumnName = ColName3 Then
                        iCol3 = i
                    End If
                End If
            Next

            ' Add only one column data to the arraylist
            If ColName1.Length > 0 And ColName2.Length = 0 And ColName3.Length = 0 Then
                ' Only the one-column branch runs when just ColName1 is given. Each value is
                ' converted to String, and a DBNull value throws, which ends the function with
                ' Nothing.
                For i = 0 To pDataTable.Rows.Count - 1
                    pDataRow = pDataTable.Rows(i)
                    sTextVal = pDataRow(iCol1)
                    ALList.Add(sTextVal)
                Next
            End If

            ' Add two column data to the arraylist
            If ColName1.Length > 0 And ColName2.Length > 0 And ColName3.Length = 0 Then
                For i = 0 To pDataTable.Rows.Count - 1
                    pDataRow = pDataTable.Rows(i)
                    ' Two columns are joined with a comma and two spaces, while the three-column
                    ' branch below uses a comma and one space.
                    sTextVal = pDataRow(iCol1) & ",  " & pDataRow(iCol2)
                    ALList.Add(sTextVal)
                Next
            End If

            ' Add three columns data to the arraylist
            If ColName1.Length > 0 And ColName2.Length > 0 And ColName3.Length > 0 Then
                For i = 0 To pDataTable.Rows.Count - 1
                    pDataRow = pDataTable.Rows(i)
                    sTextVal = pDataRow(iCol1) & ", " & pDataRow(iCol2) & ", " & pDataRow(iCol3)
                    ALList.Add(sTextVal)
                Next
            End If

            ' Now compose the text from the arraylist that is separated by line breaks
            If ALList.Count = 1 Then
                ' A single row is returned as is, with no separator.
                sTotalText = ALList(0)
                Return sTotalText
            ElseIf ALList.Count = 0 Then
                Exit Function
            End If

            ' Joins the rows with vbCr, a carriage return alone, and adds none after the last one.
            ' For example, rows "A" and "B" give "A" & vbCr & "B".
            sTotalText = ""

            For i = 0 To ALList.Count - 1
                If i < ALList.Count - 1 Then
                    sTotalText = sTotalText & ALList(i) & vbCr
                ElseIf i = ALList.Count - 1 Then
                    sTotalText = sTotalText & ALList(i)
                End If
            Next
            Return sTotalText

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns every row's value in the named column, converted to String, in row order. A missing
    ''' column name reads column 0. A DBNull value fails the conversion, and the function then
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetListofColValues(ByVal pDataTable As DataTable, ByVal ColName As String) As Collections.ArrayList
        Dim i As Integer
        Dim iCol As Integer
        Dim ALList As Collections.ArrayList
        Dim pDataRow As DataRow
        Dim sTextVal As String
        Try
            For i = 0 To pDataTable.Columns.Count - 1
                If pDataTable.Columns(i).ColumnName = ColName Then
                    iCol = i
                End If
            Next

            ALList = New Collections.ArrayList
            ' Add only one column data to the arraylist
            For i = 0 To pDataTable.Rows.Count - 1
                pDataRow = pDataTable.Rows(i)
                sTextVal = pDataRow(iCol)
                ALList.Add(sTextVal)
            Next
            Return ALList

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Joins the list items with vbCr and no trailing separator. It returns the only item unchanged
    ''' when there is one and Nothing when the list is empty.
    ''' </summary>
    Public Shared Function ArrayList2ListWithCR(ByVal AL As Collections.ArrayList) As String
        Dim i As Integer
        Dim sTotalText As String
        Try
            ' Now compose the text from the arraylist that is separated by line breaks
            If AL.Count = 1 Then
                sTotalText = AL(0)
                Return sTotalText
            ElseIf AL.Count = 0 Then
                Exit Function
            End If

            sTotalText = ""

            For i = 0 To AL.Count - 1
                If i < AL.Count - 1 Then
                    sTotalText = sTotalText & AL(i) & vbCr
                ElseIf i = AL.Count - 1 Then
                    sTotalText = sTotalText & AL(i)
                End If
            Next
            Return sTotalText

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for DBNull, otherwise the value converted to String. If that conversion
    ''' throws, it returns an empty string.
    ''' </summary>
    Public Shared Function Object2String(ByVal Obj As Object) As String
        Try
            If TypeOf Obj Is DBNull Then

            Else
                Return Obj
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetTownship(ByVal Township As String) As String
        Dim Degree As String
        Dim Fraction As String
        Dim DegValue As Integer
        Dim DirValue As String

        ' Get the degree
        ' format is T005N  --- Sub string might be T00  5  and N 
        ' Get the direction
        Try
            ' Reads fixed character positions, so the text must be at least 9 characters long.
            ' Positions 4-6 hold the number and are converted to Integer to drop leading zeros,
            ' position 7 is a fraction digit and position 8 is the direction. For example,
            ' positions 4-8 of "0052N" give "51/2N", and "0050N" gives "5N".
            Degree = Township.Substring(4, 3)
            DegValue = Degree
            Degree = DegValue

            ' Get the fraction
            ' get a sub string with one length (5)
            Fraction = Township.Substring(7, 1)

            ' if it is no fraction, split will give a value 5
            DegValue = Fraction
            ' if it is a fraction, split will give a value like 1 and 2. We join the values once we form the textstring
            If DegValue > 0 Then
                ' Any nonzero fraction digit d becomes "1/d". A zero digit adds nothing.
                Fraction = "1/" & Fraction
            Else
                Fraction = ""
            End If

            ' Direction is N or S
            ' Get a substring with one character
            DirValue = Township.Substring(8, 1)

            Township = Degree & Fraction & DirValue

            Return Township

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Reads the same layout as GetTownship at positions 9-13, so the text must be at least 14
    ''' characters long. For example, positions 9-13 of "0120W" give "12W". Non-digit text where a
    ''' number is expected makes the function return Nothing.
    ''' </summary>
    Public Shared Function GetRange(ByVal Range As String) As String
        Dim Degree As String
        Dim Fraction As String
        Dim DegValue As Integer
        Dim DirValue As String

        ' Get the degree
        ' Get the direction
        Try
            Degree = Range.Substring(9, 3)
            DegValue = Degree
            Degree = DegValue

            ' Get the fraction
            ' get a sub string with one length (5)
            Fraction = Range.Substring(12, 1)

            ' if it is no fraction, split will give a value 5
            DegValue = Fraction
            ' if it is a fraction, split will give a value like 1 and 2. We join the values once we form the textstring
            If DegValue > 0 Then
                Fraction = "1/" & Fraction
            Else
                Fraction = ""
            End If

            ' Direction is E or W
            ' Get a substring with one character
            DirValue = Range.Substring(13, 1)

            Range = Degree & Fraction & DirValue

            Return Range

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Strips leading zeros by converting through Integer, e.g. "07" gives "7". Non-numeric text
    ''' makes the function return Nothing.
    ''' </summary>
    Public Shared Function GetSection(ByVal Section As String) As String
        Dim SectionVal As Integer
        Try
            SectionVal = Section
            Section = SectionVal
            Return Section

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Converts an area to acres by dividing by the size of one acre in the given unit. For
    ''' example, 8093.71 square meters gives about 2 acres and 1 square mile gives 640 acres. The
    ''' unit text must match exactly and in upper case.
    ''' </summary>
    Public Shared Function GetAreaInAcres(ByVal Area As Double, ByVal UOM As String) As Double
        Try
            ' units of measurement: acres, square kilometers, square miles, hectares, square meters

            Select Case UOM
                ' Acres and any unrecognized unit fall through the Select, so the area is returned
                ' unchanged.
                Case "ACRES"

                Case "SQUARE METERS"
                    Area = Area / 4046.85642
                Case "HECTARES"
                    Area = Area / 0.404685
                Case "SQUARE MILES"
                    Area = Area / 0.0015625
                Case "SQUARE KILOMETERS"
                    Area = Area / 0.00404685642
            End Select
            Return Area

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Formats an exception's message, source, stack trace and target method between separator
    ''' lines for a log. If any part throws, for example when TargetSite is Nothing, the function
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function ErrorMessage(ByVal ex1 As Exception) As String
        Try
            Dim Msg As String
            Msg = vbCrLf & "==============================================" & vbCrLf
            Msg = Msg & "Message ---" & vbCrLf
            Msg = Msg & ex1.Message & vbCrLf
            Msg = Msg & "Source ---" & vbCrLf
            Msg = Msg & ex1.Source & vbCrLf
            Msg = Msg & "StackTrace ---" & vbCrLf
            Msg = Msg & ex1.StackTrace & vbCrLf
            Msg = Msg & "TargetSite ---" & vbCrLf
            Msg = Msg & ex1.TargetSite.ToString() & vbCrLf
            Msg = Msg & "==============================================" & vbCrLf
            Return Msg

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' When an error was written to the log, Process.Start opens the file with the program the
    ''' system associates with its type.
    ''' </summary>
    Public Shared Function ShowLogfileMessage(ByVal ErrorLogged2File As Boolean, ByVal LogFileName As String)
        Try
            If ErrorLogged2File Then
                ' Maybe not the best approach but if there is an error, bring up the logfile in notepad
                Process.Start(LogFileName)
            End If

        Catch ex As Exception

        End Try
    End Function

End Class

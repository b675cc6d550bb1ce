' Shared helpers that turn geodatabase cursors and tables into tab-separated text, ArrayLists and
' Hashtables, fill WinForms combo boxes from a map, build SQL IN clauses, and make a time-based
' integer ID. The cursor readers pull rows with NextRow until Nothing, so a cursor passed in is
' used up afterwards and stays the caller's to release. Only SumFieldInTable and Table2ArrayList
' open their own cursor, and they release it themselves. A common path is to collect values with
' Cursor2ArrayList or Table2ArrayList, remove duplicates with GetUniqueValuedArraylist, and pass
' the list to CreateWhereClauseString or CreateWhereClauseNumber. Errors are mostly caught: the
' text builders show a warning and return Nothing, and the list builders return Nothing.
#Region "Imports"
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq

Imports System.Math
Imports System.Drawing
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Output

Imports ADODB
Imports VB = Microsoft.VisualBasic

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor

Imports ESRI.ArcGIS.Geoanalyst
Imports ESRI.ArcGIS.Spatialanalyst

Imports ESRI.ArcGIS.NetworkAnalysis
Imports MSScriptControl
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Security.Permissions
#End Region

Partial Public Class ImpactUtilities

  ''' <summary>
  ''' Despite the name, columns are joined with Chr(9) (tab) and each row ends with Chr(13) alone.
  ''' Blob, geometry, raster and XML fields are skipped, but GUID and GlobalID fields are kept.
  ''' </summary>
  Public Shared Function Cursor2CommaDelimitedText_OLD(ByVal pCur As ICursor) As String
    Try
      Dim pField As IField
      Dim pRow As IRow
      Dim sOutput As String
      Dim sTestValue As String
      Dim numFields As Integer
      Dim jj As Integer
      Dim ex As Exception
      Dim sRecord As String

      sOutput = ""

      numFields = pCur.Fields.FieldCount
      pRow = pCur.NextRow
      Do Until pRow Is Nothing
        sRecord = ""
        ' jj counts only the included columns and starts at -1, so the first included column
        ' starts the record with no leading tab. Skipped field types do not move it, so they leave
        ' no empty tab-separated gap.
        jj = -1
        For i As Integer = 0 To numFields - 1
          pField = pCur.Fields.Field(i)
          If Not pField.Type = esriFieldType.esriFieldTypeBlob And Not pField.Type = esriFieldType.esriFieldTypeGeometry And Not pField.Type = esriFieldType.esriFieldTypeRaster And Not pField.Type = esriFieldType.esriFieldTypeXML Then
            jj += 1
            Try
              ' Converting DBNull to String throws, so null values end up in the catch and are
              ' written as empty text.
              sTestValue = CType(pRow.Value(i), String)
            Catch ex
              sTestValue = ""
            End Try
            If jj = 0 Then
              sRecord = sTestValue 'Start the string
            ElseIf (jj > 0) Then
              sRecord = sRecord & Chr(9) & sTestValue
            End If
          End If
        Next
        ' A row with no included fields still adds a lone Chr(13), so the number of records in the
        ' output always equals the number of rows.
        sRecord = sRecord & Chr(13)
        sOutput = sOutput & sRecord
        pRow = pCur.NextRow()
      Loop
      Return sOutput

    Catch ex As Exception
      ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
    End Try
  End Function
  ''' <summary>
  ''' Writes only the comma-separated fields in sSubField, in that order. Each value is read, passed
  ''' through an optional conversion script if it is numeric, then formatted if it is still numeric,
  ''' and finally wrapped with an optional prefix and suffix. Every lookup table is keyed by the
  ''' upper-cased field name.
  ''' </summary>
  Public Shared Function Cursor2CommaDelimitedTextWithFieldList(ByVal pCur As ICursor, Optional ByVal sSubField As String = "", Optional ByRef htPrefix As Hashtable = Nothing, Optional ByRef htSuffix As Hashtable = Nothing, Optional ByVal htFormat As Hashtable = Nothing, Optional ByVal htConversion As Hashtable = Nothing) As String
    Try
      Dim iField As Integer
      Dim sValue As String
      Dim pField As IField
      Dim pRow As IRow
      Dim sOutput As String
      Dim numFields As Integer
      Dim jj As Integer
      Dim ex As Exception
      Dim sRecord As String
      Dim aSubField() As String

      ' Names are used exactly as split, so a space after a comma becomes part of the name passed
      ' to FindField.
      aSubField = Split(sSubField, ",") 'The array of field names to include
      If aSubField.Length <= 0 Then Exit Function

      sOutput = ""

      numFields = pCur.Fields.FieldCount
      pRow = pCur.NextRow
      Do Until pRow Is Nothing
        sRecord = ""
        jj = -1
        For i As Integer = 0 To aSubField.Length - 1
          iField = pCur.FindField(aSubField(i)) 'get next field in subfield array
          ' A name not found in the cursor gives index -1 and a Nothing field, so that column is
          ' skipped with no placeholder.
          If iField >= 0 Then pField = pCur.Fields.Field(iField) Else pField = Nothing 'get actual field object
          If Not pField Is Nothing Then
            If Not pField.Type = esriFieldType.esriFieldTypeBlob And Not pField.Type = esriFieldType.esriFieldTypeGeometry And Not pField.Type = esriFieldType.esriFieldTypeRaster And Not pField.Type = esriFieldType.esriFieldTypeXML And Not pField.Type = esriFieldType.esriFieldTypeGUID And Not pField.Type = esriFieldType.esriFieldTypeGlobalID Then
              jj += 1
              Try
                sValue = CType(pRow.Value(iField), String) 'get value for the current row for the next subfield
              Catch ex
                sValue = ""
              End Try
              'handle the prefix
              Dim sPrefix As String
              sPrefix = ""
              If Not htPrefix Is Nothing Then
                ' Keys must be upper case because the field name is upper-cased before the lookup;
                ' a missing key gives an empty prefix.
                sPrefix = ApConfigBasic.HashtableGetString(htPrefix, UCase(pField.Name), "") 'get prefix from hashtable, if it exists
              End If
              'handle the suffix
              Dim sSuffix As String
              sSuffix = ""
              If Not htSuffix Is Nothing Then
                sSuffix = ApConfigBasic.HashtableGetString(htSuffix, UCase(pField.Name), "") 'get suffix from hashtable, if it exists
              End If
              'use conversion script, if necessary
              Dim sConversionScript As String
              sConversionScript = ""
              'Test to see if the value is a numeric
              If IsNumeric(sValue) Then 'We can only call the conversion script on values that are numeric because VBScript does not convert a convert it to String like VB does for concatenation
                If Not htConversion Is Nothing Then
                  sConversionScript = ApConfigBasic.HashtableGetString(htConversion, UCase(pField.Name), "")
                  If Trim(sConversionScript) <> "" Then 'A conversion script exists for this field
                    ' Every occurrence of the field name, in any case, is replaced with the value
                    ' text, and the result is evaluated as VBScript. For example, "AREA * 0.0001"
                    ' with AREA = 25000 becomes "25000 * 0.0001", which evaluates to 2.5.
                    sConversionScript = Replace(sConversionScript, pField.Name, sValue, 1, -1, CompareMethod.Text)
                    Try
                      ' A new ScriptControl is created for each converted value. A failed
                      ' evaluation empties the value and shows a message box, so this can happen
                      ' once per failing row.
                      Dim sc As New MSScriptControl.ScriptControl
                      With sc
                        .Language = "VBScript"
                        Dim obj As Object = .Eval(sConversionScript)
                        sValue = CStr(obj)
                      End With
                    Catch ex
                      sValue = ""
                      MsgBox("Conversion failed for " & pField.Name & ".")
                    End Try
                  End If
                End If
              End If
              'Use format script, if necessary
              Dim sFormat As String
              ' Formatting runs after conversion and only on numeric text. For example, format
              ' "0.00" turns 2.5 into "2.50"; text that is not numeric passes through unchanged.
              sFormat = ApConfigBasic.HashtableGetString(htFormat, UCase(pField.Name), "")
              If sFormat <> "" Then
                'Apply the formatting codes to the value
                If IsNumeric(sValue) Then
                  sValue = Format(CDbl(sValue), sFormat)
                End If
              End If
              ' Prefix and suffix are added after formatting, so they never affect the numeric
              ' checks, and they are added even when the value is empty.
              sValue = sPrefix & sValue & sSuffix
              If jj = 0 Then
                sRecord = sValue 'Start the string
              ElseIf (jj > 0) Then
                sRecord = sRecord & Chr(9) & sValue
              End If
            End If
          End If
        Next
        sRecord = sRecord & Chr(13)
        sOutput = sOutput & sRecord
        pRow = pCur.NextRow()
      Loop
      Return sOutput

    Catch ex As Exception
      ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
    End Try
  End Function
  'Purpose: Sub takes a Cursor and makes a Tab delimited text string from it
  Public Shared Function Cursor2CommaDelimitedText(ByVal pCur As ICursor) As String
    ' Output matches the _OLD variant except that GUID and GlobalID fields are also skipped and a
    ' Nothing field object is skipped instead of being read.
    Try
      Dim pField As IField
      Dim pRow As IRow
      Dim sOutput As String
      Dim sTestValue As String
      Dim numFields As Integer
      Dim jj As Integer
      Dim ex As Exception
      Dim sRecord As String


      sOutput = ""

      numFields = pCur.Fields.FieldCount
      pRow = pCur.NextRow
      Do Until pRow Is Nothing
        sRecord = ""
        jj = -1
        For i As Integer = 0 To numFields - 1
          pField = pCur.Fields.Field(i)
          If Not pField Is Nothing Then
            If Not pField.Type = esriFieldType.esriFieldTypeBlob And Not pField.Type = esriFieldType.esriFieldTypeGeometry And Not pField.Type = esriFieldType.esriFieldTypeRaster And Not pField.Type = esriFieldType.esriFieldTypeXML And Not pField.Type = esriFieldType.esriFieldTypeGUID And Not pField.Type = esriFieldType.esriFieldTypeGlobalID Then
              jj += 1
              Try
                sTestValue = CType(pRow.Value(i), String)
              Catch ex
                sTestValue = ""
              End Try
              If jj = 0 Then
                sRecord = sTestValue 'Start the string
              ElseIf (jj > 0) Then
                sRecord = sRecord & Chr(9) & sTestValue
              End If
            End If
          End If
        Next
        sRecord = sRecord & Chr(13)
        sOutput = sOutput & sRecord
        pRow = pCur.NextRow()
      Loop
      Return sOutput

    Catch ex As Exception
      ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
    End Try
  End Function
  'Purpose: add a list of tables in the map on a comboBox
  Public Shared Sub AddTable2ComboBox(ByRef ComboBox As ComboBox, ByRef map As IMap, Optional ByVal selectFirstItem As Boolean = False, Optional ByVal selectItem As String = "")
    Try
      Dim pLayer As IStandaloneTable
      Dim pStandaloneTableCollection As IStandaloneTableCollection
      ' The map is cast to IStandaloneTableCollection, so only standalone tables are listed, not
      ' layers.
      pStandaloneTableCollection = map
      For i As Integer = 0 To pStandaloneTableCollection.StandaloneTableCount - 1
        pLayer = pStandaloneTableCollection.StandaloneTable(i)
        ' Items are added to whatever the combo box already holds; calling this twice lists each
        ' table twice.
        ComboBox.Items.Add(pLayer.Name)
      Next
      ' A non-empty selectItem takes precedence and is applied through Text, so selectFirstItem is
      ' ignored when both are given.
      If selectItem.Length > 0 Then
        ComboBox.Text = selectItem
      Else
        If selectFirstItem Then
          If ComboBox.Items.Count > 0 Then ComboBox.SelectedIndex = 0
        End If
      End If
    Catch ex As Exception
      ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
    End Try
  End Sub
  'Purpose: Add a list of map layers in a map to a ComboBox
  Public Shared Sub AddFeatureLayers2ComboBox(ByRef ComboBox As ComboBox, ByRef map As IMap, Optional ByVal selectFirstItem As Boolean = False, Optional ByVal selectItem As String = "")
    Try
      Dim pLayer As ILayer
      Dim pStandaloneTableCollection As IStandaloneTableCollection
      pStandaloneTableCollection = map
      ' map.Layer(i) returns top-level layers only, and nothing here recurses into group layers,
      ' so feature layers inside a group are not listed.
      For i As Integer = 0 To map.LayerCount - 1
        pLayer = map.Layer(i)
        If TypeOf pLayer Is FeatureLayer Then
          ComboBox.Items.Add(pLayer.Name)
        End If
      Next
      If selectItem.Length > 0 Then
        ComboBox.Text = selectItem
      Else
        If selectFirstItem Then
          If ComboBox.Items.Count > 0 Then ComboBox.SelectedIndex = 0
        End If
      End If
    Catch ex As Exception
      ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
    End Try
  End Sub
  Public Shared Sub AddRasterLayers2ComboBox(ByRef ComboBox As ComboBox, ByRef map As IMap)
    ' Appends raster layer names without clearing the list and always selects the first item when
    ' there is one.
    Try
      Dim pLayer As ILayer
      Dim pStandaloneTableCollection As IStandaloneTableCollection
      pStandaloneTableCollection = map
      For i As Integer = 0 To map.LayerCount - 1
        pLayer = map.Layer(i)
        If TypeOf pLayer Is RasterLayer Then
          ComboBox.Items.Add(pLayer.Name)
        End If
      Next
      If ComboBox.Items.Count > 0 Then ComboBox.SelectedIndex = 0
    Catch ex As Exception
      ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
    End Try
  End Sub
  'Purpose: Adds a list of text values to a combobox
  Public Shared Sub AddList2ComboBox(ByVal AL As ArrayList, ByVal CB As ComboBox)
    Try
      ' Unlike the map-based fillers, this one clears the list first, so repeated calls do not
      ' build up duplicates.
      CB.Items.Clear()
      For i As Integer = 0 To AL.Count - 1
        Dim o As Object
        Try
          o = AL.Item(i)
          ' An item that fails to add is silently skipped, and the remaining items are still
          ' added.
          CB.Items.Add(o)
        Catch ex As Exception
        End Try
      Next
      If CB.Items.Count > 0 Then CB.SelectedIndex = 0
    Catch ex As Exception
    End Try
  End Sub
  'This function takes a list of values (names of class names for example) and returns a list of unique values
  Public Shared Function GetUniqueValuedArraylist(ByVal ArrayList As ArrayList) As ArrayList
    ' Each value is added to a Hashtable as both key and value, and the result is read back from
    ' the keys. Duplicates therefore follow Hashtable key equality (the integer 5 and the string
    ' "5" stay distinct), and the output order follows Hashtable enumeration rather than input
    ' order.
    Try
      Dim objE As IEnumerator = ArrayList.GetEnumerator
      Dim o As Object
      Dim HT As New Hashtable
      Do Until objE.MoveNext = False
        o = objE.Current
        ApConfigBasic.HashtableAddValue(HT, o, o, False)
      Loop
      Dim AL As ArrayList
      AL = HashtableKeys2ArrayList(HT)
      Return AL
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
  'This function converts the arraylist into an sql search string e.g. ("ClassName" in ('omw_a','omw_b','omw_c',....))
  Public Shared Function CreateWhereClauseString(ByVal ArrayList As ArrayList, ByVal FieldName As String) As String
    Dim WhereClause As String
    Dim sTempClassName As String
    Try
      For i As Integer = 0 To ArrayList.Count - 1
        ' Single quotes are doubled so a value can sit inside a quoted SQL literal. For example,
        ' {"a", "O'b"} with field NAME gives NAME IN ('a','O''b').
        sTempClassName = Replace(CStr(ArrayList.Item(i)), "'", "''")
        If i < ArrayList.Count - 1 Then
          WhereClause = WhereClause & "'" & sTempClassName & "',"
        ElseIf i = ArrayList.Count - 1 Then
          WhereClause = WhereClause & "'" & sTempClassName & "'"
        End If
      Next
      ' WhereClause starts as Nothing, which concatenates as empty text, so an empty list produces
      ' "NAME IN ()".
      WhereClause = FieldName & " IN (" & WhereClause & ")"
      Return WhereClause
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
  'This function converts the arraylist into a number search string e.g. ("DCID" in (1,5,7,8,899,999))
  Public Shared Function CreateWhereClauseNumber(ByVal ArrayList As ArrayList, ByVal FieldName As String) As String
    Dim WhereClause As String
    Dim iTempClassName As String
    Try
      For i As Integer = 0 To ArrayList.Count - 1
        ' Values are written as CStr gives them, with no quotes or escaping. For example, {1, 5,
        ' 7} with DCID gives DCID IN (1,5,7).
        iTempClassName = CStr(ArrayList.Item(i))
        If i < ArrayList.Count - 1 Then
          WhereClause = WhereClause & iTempClassName & ","
        ElseIf i = ArrayList.Count - 1 Then
          WhereClause = WhereClause & iTempClassName
        End If
      Next
      WhereClause = FieldName & " IN (" & WhereClause & ")"
      Return WhereClause
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
  'This function converts a cursor object into an arraylist object
  Public Shared Function Cursor2ArrayList(ByVal Cur As ICursor, ByVal FieldIndex As Integer) As ArrayList
    Try
      Dim ex As Exception
      Dim AL As New ArrayList
      ' Null fields are added as DBNull. Only a row whose value read throws, such as one with a
      ' bad FieldIndex, is left out, and the remaining rows are still read.
      Dim pRow As IRow = Cur.NextRow
      Do Until pRow Is Nothing
        Try
          Dim o As Object
          o = pRow.Value(FieldIndex)
          AL.Add(o)
        Catch ex
        End Try
        pRow = Cur.NextRow
      Loop
      Return AL
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
  'This function sums the values of one field in a sql query of a table
  Public Shared Function SumFieldInTable(ByVal MyTable As ITable, ByVal iFieldIndex As Integer, Optional ByVal QF As IQueryFilter = Nothing) As Double
    Dim pCur As ICursor
    Try
      ' A Nothing filter searches every row. Any error, including a value that CDbl cannot
      ' convert, is swallowed and the function falls through to its default of 0, which looks the
      ' same as a real zero sum.
      If QF Is Nothing Then
        pCur = MyTable.Search(Nothing, False)
      Else
        pCur = MyTable.Search(QF, False)
      End If
      Dim rowTotal As Double = 0
      Dim rowDbl As Double
      Dim row As IRow = pCur.NextRow
      Do Until row Is Nothing
        rowDbl = CDbl(GetValueFromField(row, iFieldIndex))
        rowTotal = rowTotal + rowDbl
        row = pCur.NextRow
      Loop
      ' Releasing the cursor and setting it to Nothing here keeps the Finally block from releasing
      ' it a second time.
      If Not pCur Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCur)
        pCur = Nothing
      End If
      Return rowTotal
    Catch ex As Exception
    Finally
      If Not pCur Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCur)
        pCur = Nothing
      End If
    End Try
  End Function
  'This function converts a table object into an arraylist object
  Public Shared Function Table2ArrayList(ByVal Table As ITable, ByVal QF As IQueryFilter, ByVal FieldIndex As Integer, Optional ByVal IsUnique As Boolean = False) As ArrayList
    Dim Cur As ICursor
    Dim ex As Exception
    Dim AL As ArrayList
    Try
      ' On an error before the Return, the empty catch lets the function fall through and return
      ' Nothing, while Finally still releases the cursor.
      Cur = Table.Search(QF, False)
      AL = New ArrayList
      Dim pRow As IRow = Cur.NextRow
      Do Until pRow Is Nothing
        Try
          Dim o As Object
          o = pRow.Value(FieldIndex)
          If IsUnique = True Then
            ' Uniqueness is checked with ArrayList.Contains, a linear search using Equals, so the
            ' time grows with the square of the row count. The GoTo jumps over the Add and keeps
            ' the first occurrence in input order.
            If AL.Contains(o) Then GoTo skipthisvalue
            AL.Add(o)
          Else
            AL.Add(o)
          End If
skipthisvalue:
        Catch ex
        End Try
        pRow = Cur.NextRow
      Loop
      Return AL
    Catch ex
    Finally
      If Not Cur Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
        Cur = Nothing
      End If
    End Try

  End Function
  'This function converts the keys of the HashTable into an ArrayList
  Public Shared Function HashtableKeys2ArrayList(ByVal HT As Hashtable) As ArrayList
    Try
      Dim AL As New ArrayList
      With AL
        ' Keys are copied in Hashtable enumeration order. A Nothing table throws inside the Try
        ' and returns Nothing.
        Dim ICol As ICollection = HT.Keys
        Dim IEnum As IEnumerator = ICol.GetEnumerator
        While IEnum.MoveNext
          .Add(IEnum.Current)
        End While
      End With
      Return AL
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
  'This function converts the values of the HashTable into an ArrayList
  Public Shared Function HashtableValues2ArrayList(ByVal HT As Hashtable) As ArrayList
    Try
      Dim AL As New ArrayList
      With AL
        ' For an unchanged Hashtable, Values enumerate in the same order as Keys, so this list
        ' lines up index by index with HashtableKeys2ArrayList on the same table.
        Dim ICol As ICollection = HT.Values
        Dim IEnum As IEnumerator = ICol.GetEnumerator
        While IEnum.MoveNext
          .Add(IEnum.Current)
        End While
      End With
      Return AL
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
  'This converts a cursor object into a hashtable object
  Public Shared Function Cursor2HashTable(ByVal Cur As ICursor, ByVal FieldIndexKey As Integer, ByVal FieldIndexValue As Integer) As Hashtable
    Try
      Dim HT As New Hashtable
      ' Each row adds one key/value pair taken from two field indexes. How a repeated key is
      ' handled is left to ApConfigBasic.HashtableAddValue and its False argument.
      HT.Clear()
      Dim pRow As IRow = Cur.NextRow
      Do Until pRow Is Nothing
        ApConfigBasic.HashtableAddValue(HT, pRow.Value(FieldIndexKey), pRow.Value(FieldIndexValue), False)
        pRow = Cur.NextRow
      Loop
      Return HT
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
  'Returns a UniqueID for objects and features
  Public Shared Function AssignUniqueID() As Integer
    Dim enteredValue As Integer
    Dim CurrentDayOfYear As Integer
    Dim digit8 As Long
    Dim digit6 As Integer
    Dim digit6String As String
    Dim digit7String As String
    Dim enteredValueString As String
    Try
      ' The time code is milliseconds since midnight, built from hour, minute, second and
      ' millisecond, padded to eight digits.
      digit8 = (DateTime.Now.Hour * 60 * 60)
      digit8 = digit8 + (DateTime.Now.Minute * 60)
      digit8 = digit8 + DateTime.Now.Second
      digit8 = digit8 * 1000
      digit8 = digit8 + DateTime.Now.Millisecond
      digit6String = CStr(digit8).PadLeft(8, "0"c)
      ' Keeping the first six of the eight padded digits drops the last two, so the time
      ' resolution is one tenth of a second. In the example, "49530250" becomes "495302", and
      ' calls within the same tenth of a second give the same ID.
      digit6String = digit6String.Substring(0, 6)
      digit6 = CInt(digit6String)

      CurrentDayOfYear = DateTime.Now.DayOfYear
      ' The day of the year is not zero-padded, so day 42 gives "42495302" and day 365 gives
      ' "365495302". The largest possible value, 366863999, fits in an Integer. IDs repeat every
      ' year, and an exception returns 0.
      digit7String = CStr(CurrentDayOfYear) & digit6String

      enteredValueString = digit7String
      enteredValue = CType(enteredValueString, Integer)
      Return enteredValue

    Catch ex As Exception
    End Try
  End Function

End Class

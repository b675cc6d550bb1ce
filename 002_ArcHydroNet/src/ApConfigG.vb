Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Serialization
Imports System.Collections

''' -------------------------------------------------------------------------------
''' <summary>
''' Config File Utilities
''' </summary>
''' <remarks>This module contains utility functions etc. that will be project specific
'''  </remarks>
''' -------------------------------------------------------------------------------

Public Class ApConfigG
    Inherits ApConfigBasic

    ''' <summary>
    ''' Shows sMsg in a message box, or writes it to the log instead when bSilent is set. In the
    ''' silent path, and after any exception, the function returns without a value, so callers get
    ''' the default DialogResult.None and must not treat that as a user choice.
    ''' </summary>
    Public Shared Function ShowMessage(ByVal sMsg As String, Optional ByVal sTitle As String = "", _
                                        Optional ByVal buttons As MessageBoxButtons = MessageBoxButtons.OK, _
                                        Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.None, _
                                        Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                                        Optional ByVal options As MessageBoxOptions = 0, _
                                        Optional ByVal bAddTime As Boolean = False, _
                                        Optional ByVal nTime As Long = -1) _
                                               As Windows.Forms.DialogResult
        Dim nStart As Long = DateTime.Now.Ticks

        Try


            If Not bSilent Then
                If bAddTime Then
                    sMsg = sMsg & " @" & DateTime.Now
                End If
                If nTime > 0 Then
                    ' Ticks are 100-nanosecond units, so dividing by 10,000,000 gives seconds. For
                    ' example, an nTime taken 25,000,000 ticks earlier appends " ds=2.5s".
                    sMsg = sMsg & " ds=" & (DateTime.Now.Ticks - nTime) / 10000000.0 & "s"
                End If
                If sTitle <> "" Then
                    Return MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                Else
                    ' With no title given, the caption becomes the executing assembly's file
                    ' location and version, so the dialog shows which build raised it.
                    sTitle = System.Reflection.Assembly.GetExecutingAssembly().Location & ", " _
                             & System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString

                    Return MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                End If
            Else
                ' The message is logged after any time suffixes are added, so the log line matches
                ' what the dialog would have shown.
                write2Log(sMsg, True)
            End If
        Catch ex As Exception
        End Try

    End Function

    ''-------------------------------------------------------------------------------
    '' Name:    cboSetText
    '' Purpose:	Sets the combobox control to the specified text, if text is not found
    ''          and bAdd is true, then add it
    ''Parameters:
    ''  cboBox           the combobox conrol
    ''  sText            the text to search for
    ''  bCaseSensitive   if true, search case sensitively
    ''  bAdd             if true add it if not found
    ''Returns
    ''  >0               the 0 based index to the text, if found
    ''  -1               the item was added to the combobox
    ''  -2               the item was not found
    ''  -3               err in execution
    ''-------------------------------------------------------------------------------
    Public Shared Function cboSetText(ByVal cboBox As System.Windows.Forms.ComboBox, _
                               ByVal sText As String, _
                               Optional ByVal bCaseSensitive As Boolean = False, _
                               Optional ByVal bAdd As Boolean = False) As Integer
        Dim nStart As Long = DateTime.Now.Ticks
        Dim bFound As Boolean = False
        Dim nIndex As Integer
        Try
            Dim ctr As Integer, nCount As Integer
            Dim sTemp As String, sThisOne As String
            ' Both the search text and each item are trimmed, and both are upper-cased unless the
            ' search is case sensitive. For example, item " abc" matches sText "ABC " when
            ' bCaseSensitive is False.
            If Not bCaseSensitive Then
                sThisOne = UCase(sText).Trim
            Else
                sThisOne = sText.Trim
            End If

            nCount = cboBox.Items.Count
            bFound = False
            ' An empty list returns early. The later "not found" branch sets SelectedIndex to 0,
            ' which needs at least one item.
            If nCount = 0 Then
                If bAdd Then
                    ' The untrimmed sText is stored, even though matching uses the trimmed form.
                    cboBox.Items.Add(sText)
                    Return -1
                Else
                    Return -2
                End If
            End If
            ' Only the first matching item is used, so duplicate entries resolve to the lowest
            ' index. A match at index 0 returns 0, not a positive value.
            For ctr = 0 To nCount - 1

                sTemp = CStr(cboBox.Items(ctr)).Trim
                If Not bCaseSensitive Then sTemp = UCase(sTemp)
                If sTemp.Equals(sThisOne) Then
                    nIndex = ctr
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                cboBox.SelectedIndex = nIndex
                cboSetText = nIndex
            ElseIf bAdd Then
                cboBox.Items.Add(sText)
                ' The new item is selected by taking the last index, because Items.Add appends to
                ' the end.
                cboBox.SelectedIndex() = cboBox.Items.Count - 1
                cboSetText = -1
            Else
                ' When the text is not found, the first item is selected, so the combo box never
                ' keeps its previous selection.
                cboBox.SelectedIndex() = 0
                cboSetText = -2
            End If
        Catch ex As Exception
            ' Errors, such as an item that CStr cannot convert, return -3. Any selection changes
            ' made before the error remain.
            cboSetText = -3
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' Name:	GetFormControls
    ' Purpose:  Get a list of all the Form Controls
    ' Inputs:   oForm           the form
    ' Returns:  an arrayList of controls
    '-------------------------------------------------------------------------------
    Public Shared Function GetFormControls(ByVal oForm As Form) As ArrayList
        Dim nStart As Long = DateTime.Now.Ticks
        Dim arList As New ArrayList

        Dim ctr As Control
        Try
            ' Each top-level control is passed to GetControls. A top-level control with no
            ' children is added to the list itself.
            For Each ctr In oForm.Controls

                GetControls(ctr, arList)
            Next
        Catch ex As Exception
        Finally
            ' Timing is logged only when bit 4 of ProgDebugLevel is set. Because this runs in
            ' Finally, the list built so far is still returned after an error.
            If (ProgDebugLevel And 4) = 4 Then
                write2Log("GetFormControls:", True, nStart)
            End If
        End Try
        Return arList
    End Function


    '-------------------------------------------------------------------------------
    ' Name:	GetControls
    ' Purpose:  Recursively add the controls without child controls to the list
    '-------------------------------------------------------------------------------
    Public Shared Sub GetControls(ByVal cContainer As Control, ByVal arList As ArrayList)
        ' Only leaf controls are collected. A control that has children is searched recursively
        ' but never added itself, so panels and group boxes do not appear in the result.
        If Not cContainer.Controls Is Nothing Then
            If cContainer.Controls.Count > 0 Then
                For Each ctl As Control In cContainer.Controls
                    If ctl.Controls.Count > 0 Then
                        GetControls(ctl, arList)
                    Else
                        arList.Add(ctl)
                    End If
                Next
            Else
                arList.Add(cContainer)
            End If
        End If

    End Sub

    Public Shared Function saveToSoap(ByVal sPath As String, ByVal o As Object) As Boolean
        Dim fs As FileStream = Nothing
        Try
            ' FileMode.Create overwrites an existing file at sPath. The whole object graph of o is
            ' written in SOAP format, so o and the objects it references must be serializable.
            fs = New FileStream(sPath, System.IO.FileMode.Create)
            Dim sc As New System.Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.File)
            Dim sf As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter(Nothing, sc)
            sf.Serialize(fs, o)
            fs.Close()
            ' Clearing fs after a successful close keeps the Finally block from closing it again.
            fs = Nothing
            Return True
        Catch ex As Exception
            ' Every failure, whether opening the file or serializing the object, is reported only
            ' as False.
            Return False
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function
    Public Shared Function loadFromSoap(ByVal sPath As String) As Object
        Dim fs As FileStream = Nothing
        Try
            ' FileMode.Open requires an existing file. A missing file, like unreadable content,
            ' falls through to the Catch and returns Nothing.
            fs = New FileStream(sPath, System.IO.FileMode.Open)
            Dim sc As New System.Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.File)
            Dim sf As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter(Nothing, sc)

            Dim o As Object = sf.Deserialize(fs)
            fs.Close()
            ' The caller receives an untyped Object and must cast it to the type that saveToSoap
            ' wrote.
            Return o

        Catch ex As Exception
            Return Nothing
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function


    '-------------------------------------------------------------------------------
    ' Name:	LoadEnumToCombo
    '-------------------------------------------------------------------------------
    Public Shared Function LoadEnumToCombo(cboList As System.Windows.Forms.ComboBox, _
                                           ByVal Source As Type, _
                                           Optional ByVal SelectedIndex As Integer = 0, _
                                           Optional ByVal bClearAll As Boolean = True) As Integer
        ' The result is 0 on success and -1 on any exception.
        LoadEnumToCombo = 0
        Try
            Dim EnumsStrings As Array = Nothing
            Dim EnumsIntegers As Array = Nothing
            Dim nEnums As Integer
            Dim ctr As Integer
            Dim sVal As String
            Dim nVal As Integer

            ' The loop reads nEnums entries from both arrays, so the count returned by EnumsGet
            ' must not exceed the arrays it fills.
            nEnums = EnumsGet(Source, EnumsStrings, EnumsIntegers)

            ' With bClearAll False, the names are appended after the existing items, so
            ' SelectedIndex then counts from the start of the combined list.
            If bClearAll Then
                cboList.Items.Clear()
            End If

            For ctr = 0 To nEnums - 1
                sVal = EnumsStrings(ctr)
                nVal = EnumsIntegers(ctr)
                ' Only the names are added to the combo box. A caller that needs the numeric value
                ' must map the selected index or name back itself.
                cboList.Items.Add(sVal)
            Next
            ' A negative SelectedIndex leaves the selection unchanged. An index at or beyond
            ' Items.Count makes the ComboBox throw, which returns -1, but the items already added
            ' stay in the list.
            If SelectedIndex >= 0 And cboList.Items.Count > 0 Then
                cboList.SelectedIndex = SelectedIndex
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class

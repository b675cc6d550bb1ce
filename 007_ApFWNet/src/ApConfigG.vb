Public Class ApConfigG
    'Gui specific config for apFramework
    Inherits ApConfigBasic
    Public Shared Function ShowMessage(ByVal sMsg As String, _
                                 Optional ByVal sTitle As String = "", _
                                 Optional ByVal buttons As System.Windows.Forms.MessageBoxButtons = System.Windows.Forms.MessageBoxButtons.OK, _
                                 Optional ByVal icon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.None, _
                                 Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1, _
                                 Optional ByVal options As System.Windows.Forms.MessageBoxOptions = CType(0, System.Windows.Forms.MessageBoxOptions), Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1) As System.Windows.Forms.DialogResult
        'Either show to msg box or log file depending on bSilent flags
        'Optionally add time stamp
        'if nTime is specified, add time delta since nTime
        '           - useful for showing duration of a sub 10/3/2012
        Dim MyMsgResults As System.Windows.Forms.DialogResult
        Dim ticks0 As Long = DateTime.Now.Ticks
        Dim ex As Exception
        Dim nticksNow As Date

        Try
            '4/19/06
            '.bSilent for non-gui programs, i.e., all evidence but !Authoritative/DEV_MODE
            If ApConfigBasic.bSilent = True Then
                '2/7/08
                write2Log(sMsg, True)
                Exit Function
            End If

            'time stamp?
            If bAddTime = True Then
                sMsg = sMsg + " @" + CType(DateTime.Now, String)
            End If
            If nTime > 0 Then
                'add delat t
                nticksNow = DateTime.Now
                sMsg = sMsg + " ds=" + CType(((nticksNow.Ticks - nTime) / (1000 * 10000)), String) + "s"
            End If
            If sTitle <> "" Then
                MyMsgResults = System.Windows.Forms.MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
            Else
                'add module info
                sTitle = Reflection.Assembly.GetExecutingAssembly.Location + ", " + Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                MyMsgResults = System.Windows.Forms.MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
            End If

        Catch ex
        End Try
        ShowMessage = MyMsgResults

    End Function
    Public Shared Function cboSetText(ByVal cboBox As System.Windows.Forms.ComboBox, _
                               ByVal sText As String, _
                               Optional ByVal bCaseSensitive As Boolean = False, _
                               Optional ByVal bAdd As Boolean = False) As Integer
        'set the index of the input combo box input to an item with the specified text
        '    In:
        '       cboBox - the combo box
        '       sText - the speciified text
        '       bAdd - whether to add the text to the list if it is not found
        '   Out: returns index of item selected. -1 if the item was added
        '           -2 if failed to find item, -3 if failed with error
        ' 12/18/07
        Dim iItem As Integer
        Dim iItemSel As Integer
        Dim nCnt As Integer
        Dim sItem As String
        Dim bSet As Boolean
        Dim sSearch As String
        Dim ticks0 As Long = DateTime.Now.Ticks
        Dim ex As Exception

        Try
            bSet = False
            If bCaseSensitive = False Then
                sSearch = UCase(sText).Trim
            Else
                sSearch = sText.Trim
            End If

            nCnt = cboBox.Items.Count
            bSet = False
            If nCnt = 0 Then
                If bAdd = True Then
                    cboBox.Items.Add(sText)
                    cboSetText = -1
                Else
                    cboSetText = -2
                End If
                Exit Function
            End If

            For iItem = 0 To nCnt - 1
                sItem = CType(cboBox.Items.Item(iItem), String).Trim
                If bCaseSensitive = False Then sItem = UCase(sItem)
                If sItem.Equals(sSearch) = True Then
                    iItemSel = iItem
                    bSet = True
                    Exit For
                End If
            Next

            If bSet = True Then
                cboBox.SelectedIndex = iItemSel
                cboSetText = iItemSel
            Else
                If bAdd = True Then
                    cboBox.Items.Add(sText)
                    cboBox.SelectedIndex = cboBox.Items.Count - 1
                    cboSetText = -1
                Else
                    cboBox.SelectedIndex = 0
                    cboSetText = -2
                End If
            End If

        Catch ex
            cboSetText = -3
        End Try

    End Function
    Public Shared Function GetFormControls(ByVal oForm As System.Windows.Forms.Form) As ArrayList
        '9/4/07
        'oForm - the form to get controls on 
        'function returns - a object for all the controls of the form
        Dim control As System.Windows.Forms.Control
        Dim arrControls As New ArrayList
        Dim ticks0 As Long = DateTime.Now.Ticks
        Dim ex As Exception

        Try
            For Each control In oForm.Controls
                ApConfigG.GetControls(control, arrControls)
            Next

        Catch ex
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                write2Log("GetFormControls:", True, ticks0)
            End If

        End Try
        GetFormControls = arrControls

    End Function

    Public Shared Sub GetControls(ByVal cContainer As System.Windows.Forms.Control, ByVal arList As ArrayList)
        '9/4/07

        Dim control As System.Windows.Forms.Control

        If (cContainer.Controls Is Nothing) = False Then
            If cContainer.Controls.Count > 0 Then
                For Each control In cContainer.Controls
                    If control.Controls.Count > 0 Then
                        GetControls(control, arList)
                    Else
                        arList.Add(control)
                    End If
                Next
            Else
                arList.Add(cContainer)
            End If
        End If
    End Sub


    Public Shared Function saveToSoap(ByVal sPath As String, ByVal o As Object) As Boolean
        '9/24/07
        Dim oStream As System.IO.FileStream = Nothing
        Dim oSoapFormatter As System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        'Create an instance of the StreamingContext object and set the Context Property to StreamingContextState.File
        Dim oStreamingContext As System.Runtime.Serialization.StreamingContext
        'Initialize an instance of the SoapFormatter object.

        Try
            oStream = New System.IO.FileStream(sPath, System.IO.FileMode.Create)
            oStreamingContext = New System.Runtime.Serialization.StreamingContext(System.Runtime.Serialization.StreamingContextStates.File)
            oSoapFormatter = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter(Nothing, oStreamingContext)

            'Call the Serialize method of the SoapFormatter object to serialize the object and send it to the filestream object.
            oSoapFormatter.Serialize(oStream, o)
            oStream.Close()
            oStream = Nothing
            saveToSoap = True
        Catch ex As Exception
            saveToSoap = False

        Finally
            If oStream IsNot Nothing Then
                oStream.Close()
            End If
        End Try

    End Function
    Public Shared Function loadFromSoap(ByVal sPath As String) As Object
        '9/24/07
        Dim oStreamFrom As System.IO.FileStream = Nothing
        Dim oSoapFormatter As System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        'Create an instance of the StreamingContext object and set the Context Property to StreamingContextState.File
        Dim oStreamingContext As System.Runtime.Serialization.StreamingContext
        Dim o As Object

        Try
            oStreamFrom = New System.IO.FileStream(sPath, System.IO.FileMode.Open)
            oStreamingContext = New System.Runtime.Serialization.StreamingContext(System.Runtime.Serialization.StreamingContextStates.File)
            oSoapFormatter = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter(Nothing, oStreamingContext)

            'Call the Descrialize method of the SoapFormatter object to descrialize the object.
            o = oSoapFormatter.Deserialize(oStreamFrom)
            oStreamFrom.Close()
            Return o
        Catch ex As Exception
            Return Nothing
        Finally
            If oStreamFrom IsNot Nothing Then
                oStreamFrom.Close()
            End If
        End Try


    End Function

    Public Shared Function LoadEnumToCombo(ByVal cboList As System.Windows.Forms.ComboBox, _
                    ByVal Source As System.Type, Optional ByVal SelectedIndex As Integer = 0, Optional ByVal bClearAll As Boolean = True) As Integer
        ' given an enum type and a combo box to fill:
        ' 1) get the enum names and values
        ' 2) add the enum names to the combo list
        ' 3) set the SelectedIndex property to the specified list item
        'Return value =0 if success, < 0 if failure
        ' 10/17/2007
        Dim bOk As Int32 = 0
        Dim nItms As Int32
        Dim n As Int32
        Dim EnumArray As System.Array
        Dim EnumValArray As System.Array
        Dim sKey As String
        Dim nVal As Int32
        Dim ex As Exception

        Try
            EnumArray = Nothing  'note, may contain duplicate enums, as for LocationType "" vs PointOfInterest
            EnumValArray = Nothing
            nItms = ApConfigBasic.EnumsGet(Source, EnumArray, EnumValArray)


            If bClearAll = True Then
                cboList.Items.Clear()
            End If
            For n = 0 To nItms - 1
                sKey = EnumArray(n)
                nVal = EnumValArray(n)
                cboList.Items.Add(sKey)
            Next

            If SelectedIndex >= 0 And cboList.Items.Count > 0 Then
                cboList.SelectedIndex = SelectedIndex
            End If

        Catch ex
            bOk = -1
        End Try
        LoadEnumToCombo = bOk

    End Function


End Class 'ApConfigG

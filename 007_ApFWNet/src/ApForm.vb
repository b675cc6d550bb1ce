Partial Public Class ApForm

    'minimalistic form base class probably tightly coupled with ApFramework app 
    Public Const K_CboApInput As String = "CBOAPINPUT"
    Public Const K_TxtApOutput As String = "TXTAPOUTPUT"

    Public Const K_LBLAPINPUT As String = "LBLAPINPUT"
    Public Const K_LBLAPOUTPUT As String = "LBLAPOUTPUT"

    Public bOk As Boolean = False
    Public bCancelled As Boolean = False
    ''' <summary>
    ''' Created with the form; Load recreates it only if it is Nothing, and Closed disposes it and
    ''' sets it to Nothing.
    ''' </summary>
    Public pToolTip As New ToolTip()

    Protected sHelpTopic As String
    Private sHelpFileName As String

    ''' <summary>
    ''' Both declarations bind the same WinHelpA entry point and differ only in the type of the last
    ''' argument; the String form lets GetHelp pass topic text as a search keyword.
    ''' </summary>
    Declare Function WinHelp Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As Long) As Long  'version 2 for local SEARCH
    Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Long  'version 2 for local SEARCH
    Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, _
                      ByVal lpFile As String, ByVal lpParameters As String, _
                      ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Long

    'Default properties & storage
    'dFormParams conatains all formal params sent to form as name/value 
    Dim m_pProcessor As ApInputProcessor
    Dim m_pApProgMgr As ApFramework9.ApProgWorkMgr
    Dim dFormParams As ApFramework9.dCollection
    ''' <summary>
    ''' The read-only properties below return this list itself, so callers can add or remove items
    ''' even though they cannot replace the list.
    ''' </summary>
    Dim m_TxtOutputs As ArrayList = New ArrayList
    Dim m_cboInputs As ArrayList = New ArrayList

    Private Sub ApForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If pToolTip Is Nothing Then pToolTip = New ToolTip()

    End Sub
    Private Sub ApForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        If pToolTip IsNot Nothing Then pToolTip.Dispose()
        pToolTip = Nothing
    End Sub
    '---------------------- Form Parent Interface (to ApFramework) -------------------------------
    Public ReadOnly Property pApProgMgr() As ApFramework9.ApProgWorkMgr
        Get
            Return m_pApProgMgr
        End Get
    End Property

    Public ReadOnly Property pProcessor() As ApInputProcessor
        Get
            Return m_pProcessor
        End Get
    End Property
    Public ReadOnly Property CboInputs() As ArrayList
        Get
            Return (m_cboInputs)
        End Get
    End Property

    Public ReadOnly Property TxtOutputs() As ArrayList
        Get
            Return (m_TxtOutputs)
        End Get
    End Property

    Public Property HelpTopic() As String
        Get
            Return (sHelpTopic)
        End Get
        Set(ByVal Value As String)
            sHelpTopic = Value
        End Set
    End Property
    Public Property HelpFileName() As String
        Get
            Return (sHelpFileName)
        End Get
        Set(ByVal Value As String)
            sHelpFileName = Value
        End Set
    End Property


    ''' <summary>
    ''' Stores the parameter collection, processor and program manager first, then reads the help
    ''' topic, help file and title from the collection. Any exception ends Init silently. For
    ''' example, if the collection is Nothing, the three references are still stored, but the help
    ''' fields and the form caption stay unchanged.
    ''' </summary>
    Public Overridable Sub Init(ByVal dUserFormParams As ApFramework9.dCollection, ByVal pApProgMgrIn As ApFramework9.ApProgWorkMgr, ByVal pProcessorIn As ApInputProcessor)

        Dim sTitle As String
        Try

            dFormParams = dUserFormParams
            m_pProcessor = pProcessorIn
            m_pApProgMgr = pApProgMgrIn
            If pApProgMgr Is Nothing = False Then
                ' Only bit 1 of the debug level is tested. A level of 3 shows the message; a level
                ' of 2 does not.
                If (pApProgMgr.iProgDebug And 1) = 1 Then
                    ApConfigBasic.ShowMsg(Me.GetType.ToString() + ", in Init()")
                End If
            End If

            '9/12/07
            sHelpTopic = CType(dUserFormParams.GetValueString(ApConfig.K_HelpTopic), String)
            sHelpFileName = CType(dUserFormParams.GetValueString(ApConfig.K_HelpFileName), String)
            sTitle = CType(dUserFormParams.GetValueString(ApConfig.K_Title), String)
            ' An empty or missing title falls back to the default caption.
            sTitle = IIf(sTitle = "", "Select input layers", sTitle)
            Me.Text = sTitle

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The base version performs no checks and returns True; derived forms may override it.
    ''' </summary>
    Public Overridable Function BeforeDisplay(ByVal dFormParams As ApFramework9.dCollection) As Boolean
        Return True
    End Function
    Public Overridable Function BeforeUnload(Optional ByVal dFormParams_unload As ApFramework9.dCollection = Nothing) As Boolean
        '5/31/07

        Return True

    End Function

    ''' <summary>
    ''' Detaches the processor's handlers from this form, but only if Init supplied a processor. An
    ''' exception just ends the handler. The close is never cancelled, because e.Cancel is left
    ''' untouched.
    ''' </summary>
    Private Sub ApForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            If (pProcessor Is Nothing = False) Then
                pProcessor.RemoveEventHandlers(Me)
            End If
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Empty arguments fall back to the values stored by Init or the properties. The dispatch then
    ''' depends on the file name. A name containing ".HLP" in any case, such as "Guide.hlp", opens
    ''' WinHelp with a partial-key search for the topic. Any other name, such as "guide.pdf", is
    ''' opened through ShellExecute with show command 1. With no file name, only the topic text is
    ''' shown in a message box.
    ''' </summary>
    Protected Overridable Sub GetHelp(Optional ByVal sHelpFileNameIn As String = "", Optional ByVal sHelpTopicIn As String = "")
        '4/25/07 4/24/07
        ' 11/28/05
        Dim lRetval As Long

        If sHelpFileNameIn = "" Then sHelpFileNameIn = Me.sHelpFileName
        If sHelpTopicIn = "" Then sHelpTopicIn = Me.sHelpTopic
        If sHelpFileNameIn <> "" Then
            If InStr(UCase(sHelpFileNameIn), ".HLP") > 0 Then
                WinHelpSearch(Handle.ToInt32, sHelpFileNameIn, ApConfigBasic.HELP_PARTIALKEY, sHelpTopicIn)
            Else
                ' The return value is stored but not examined afterwards.
                lRetval = ShellExecute(Handle.ToInt32, "open", sHelpFileNameIn, vbNullString, vbNullString, 1)
            End If
        Else
            MsgBox(sHelpTopicIn)
        End If

    End Sub


End Class

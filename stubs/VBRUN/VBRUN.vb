' Stand-in for the VB6 runtime type library (VBRUN): the constants the code names
' (README: stubs). The code passes FormShowConstants to ApProgWorkMgr.ShowMsgBox.

Namespace VBRUN

    ''' <summary>How a form is shown: vbModal waits until it is closed.</summary>
    Public Enum FormShowConstants
        vbModeless = 0
        vbModal = 1
    End Enum

End Namespace

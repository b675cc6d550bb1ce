' Starts the host: ArcMapHost [document.mxd] [data.shp|table.dbf|grid.asc|db.gdb/name|db.mdb/name ...] [ProgID]
' The datasets are added to the map; the document, when named, is saved there so that the
' commands that need a saved document run; a ProgID is clicked once the window is up.
Imports System.IO
Imports System.Windows.Forms

Public Module Program
    Public Sub Main(ByVal args As String())
        System.Windows.Forms.Application.EnableVisualStyles()
        Dim host As New Host
        Dim sProgId As String = ""
        Dim sDocument As String = ""
        For Each a As String In args
            Select Case Path.GetExtension(a).ToLowerInvariant()
                Case ".mxd" : sDocument = Path.GetFullPath(a)
                Case ".shp", ".dbf", ".asc" : host.AddData(a)
                Case Else
                    If Host.IsGeodatabase(Path.GetDirectoryName(a)) Then host.AddData(a) Else sProgId = a
            End Select
        Next
        If sDocument <> "" Then host.App.SaveDocument(sDocument)
        host.RegisterParts(AppDomain.CurrentDomain.BaseDirectory)
        System.Windows.Forms.Application.Run(New MainForm(host, sProgId))
    End Sub
End Module

' The part's dialogs, written from their callers (ImpactDelineation, ExportData, AHExportData,
' AHComputePointParameter, AHGenerateReport). Each closes with OK or Cancel; bCancel tells which.

''' <summary>A dialog with OK and Cancel under a column of labelled controls.</summary>
Public Class ImpactDialogBase
    Inherits Form
    Public bCancel As Boolean = True
    Private mTop As Integer = 12

    Protected Sub New(ByVal sTitle As String)
        Text = sTitle
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(380, 100)
    End Sub

    Protected Function AddRow(Of C As Control)(ByVal sLabel As String, ByVal ctl As C) As C
        Controls.Add(New Label With {.Text = sLabel, .Left = 12, .Top = mTop + 3, .Width = 110})
        ctl.Left = 125 : ctl.Top = mTop : ctl.Width = 240
        Controls.Add(ctl)
        mTop += ctl.Height + 8
        Return ctl
    End Function

    Protected Sub AddButtons()
        Dim ok As New Button With {.Text = "OK", .Left = 210, .Top = mTop + 4, .Width = 75}
        Dim cancel As New Button With {.Text = "Cancel", .Left = 290, .Top = mTop + 4, .Width = 75}
        AddHandler ok.Click, Sub()
                                 bCancel = False
                                 Close()
                             End Sub
        AddHandler cancel.Click, Sub()
                                     bCancel = True
                                     Close()
                                 End Sub
        Controls.Add(ok) : Controls.Add(cancel)
        AcceptButton = ok : CancelButton = cancel
        ClientSize = New Size(380, mTop + 40)
    End Sub

    ''' <summary>A row whose list holds the TagName attributes of the children of node named
    ''' sChild, in order, with sActive (else the first) chosen.</summary>
    Protected Function AddTagCombo(ByVal sLabel As String, ByVal node As MSXML2.IXMLDOMNode, ByVal sChild As String, ByVal sActive As String) As ComboBox
        Dim cbo As ComboBox = AddRow(sLabel, New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList})
        If node Is Nothing Then Return cbo
        Dim nl As MSXML2.IXMLDOMNodeList = node.selectNodes(sChild)
        For i As Integer = 0 To nl.length - 1
            cbo.Items.Add(CStr(CType(nl.item(i), MSXML2.IXMLDOMElement).getAttribute("TagName")))
        Next
        If cbo.Items.Count > 0 Then cbo.SelectedIndex = Math.Max(0, cbo.Items.IndexOf(sActive))
        Return cbo
    End Function
End Class

''' <summary>The name, description and project manager of a new impact watershed.</summary>
Public Class frmImpactDelineation
    Inherits ImpactDialogBase
    Public txtName As TextBox, txtDescription As TextBox, txtPM As TextBox
    Public Sub New()
        MyBase.New("Impact Delineation")
        txtName = AddRow("Name", New TextBox)
        txtDescription = AddRow("Description", New TextBox)
        txtPM = AddRow("Project manager", New TextBox)
        AddButtons()
    End Sub
End Class

''' <summary>The export's output: a shapefile folder (0) or a new personal geodatabase (1) in a
''' folder, and the spatial reference of the exported feature classes.</summary>
Public Class frmExportData
    Inherits ImpactDialogBase
    Public cboExportType As ComboBox, txtOutputPath As TextBox, txtSpatialRef As TextBox
    Public Property m_SpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
    Public Sub New()
        MyBase.New("Export Analysis Data")
        cboExportType = AddRow("Output type", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList})
        cboExportType.Items.AddRange({"Shapefile", "Personal Geodatabase"})
        cboExportType.SelectedIndex = 0
        txtOutputPath = AddRow("Output folder", New TextBox)
        txtSpatialRef = AddRow("Spatial reference", New TextBox With {.ReadOnly = True})
        AddButtons()
    End Sub
End Class

''' <summary>Picks one ApExport (by TagName) of the ExportData configuration.</summary>
Public Class frmSelectDataExport
    Inherits ImpactDialogBase
    Public cboExportType As ComboBox
    Public Sub New(ByVal configNode As MSXML2.IXMLDOMNode, ByVal sActive As String)
        MyBase.New("Export Data")
        cboExportType = AddTagCombo("Export", configNode, "ApExport", sActive)
        AddButtons()
    End Sub
End Class

''' <summary>Picks one ApReport (by TagName) of the GenerateReport configuration.</summary>
Public Class frmSelectReport
    Inherits ImpactDialogBase
    Public cboReportType As ComboBox
    Public Sub New(ByVal configNode As MSXML2.IXMLDOMNode, ByVal sActive As String)
        MyBase.New("Generate Report")
        cboReportType = AddTagCombo("Report", configNode, "ApReport", sActive)
        AddButtons()
    End Sub
End Class

''' <summary>The point parameters to compute: one check box per field, checked when Required;
''' OK writes the choice back to the fields' Required.</summary>
Public Class frmParameters
    Inherits ImpactDialogBase
    Public cApFields As ApFramework9.ApFields
    Private ReadOnly mList As New CheckedListBox With {.Height = 150, .CheckOnClick = True}
    Public Sub New(ByVal fields As ApFramework9.ApFields, ByVal iMode As Integer)
        MyBase.New("Compute Point Parameters")
        cApFields = fields
        AddRow("Parameters", mList)
        For Each f As ApFramework9.ApField In fields
            mList.Items.Add(f.Name, f.Required)
        Next
        AddButtons()
        AddHandler FormClosing, Sub()
                                    If bCancel Then Return
                                    Dim i As Integer = 0
                                    For Each f As ApFramework9.ApField In cApFields
                                        f.Required = mList.GetItemChecked(i)
                                        i += 1
                                    Next
                                End Sub
    End Sub
End Class

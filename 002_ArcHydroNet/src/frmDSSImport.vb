Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
''' <summary>
''' Dialog that collects a time series type and an existing DSS file to import from. The constructor
''' lists the types from the type-info table and Browse fills the file path. OK splits the chosen
''' entry into m_tsTypeID and m_tsTypeVariable, sets m_bOK and hides the form. Cancel hides it with
''' m_bOK False and clears ApConfigHydro.FRM_DSSIMPORT.
''' </summary>
Public Class frmDSSImport
    Inherits System.Windows.Forms.Form
    ''' <summary>True only after OK with a type and an existing DSS file chosen.</summary>
    Public m_bOK As Boolean = False
    Public m_tsTypeID As Integer
    Public m_tsTypeVariable As String = ""

    ''' <summary>The time series types come from TSTYPEINFO as "TSTYPEID: VARIABLE".</summary>
    Public Sub New(ByVal apLayerTypeInfo As ApFramework9.ApLayer)
        MyBase.New()
        InitializeComponent()
        Dim pCursor As ICursor = apLayerTypeInfo.pTable.Search(Nothing, False)
        Dim pRow As IRow = pCursor.NextRow
        While pRow IsNot Nothing
            cboTSType.Items.Add(pRow.Value(pRow.Fields.FindField("TSTYPEID")) & ": " & pRow.Value(pRow.Fields.FindField("VARIABLE")))
            pRow = pCursor.NextRow
        End While
        If cboTSType.Items.Count > 0 Then cboTSType.SelectedIndex = 0
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Using dlg As New OpenFileDialog With {.Filter = "DSS files (*.dss)|*.dss"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtDSSFile.Text = dlg.FileName
        End Using
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigHydro.FRM_DSSIMPORT = Nothing
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The path must name a file that exists, so a typed path to a missing file is refused.
        If cboTSType.Text = "" OrElse Not IO.File.Exists(txtDSSFile.Text) Then
            MsgBox("Select a time series type and an existing DSS file.")
            Exit Sub
        End If
        ' The split is limited to two parts, so "3: Flow: daily" gives ID 3 and variable "Flow:
        ' daily".
        Dim sParts() As String = Split(cboTSType.Text, ":", 2)
        m_tsTypeID = CInt(sParts(0))
        m_tsTypeVariable = Trim(sParts(1))
        m_bOK = True
        Me.Hide()
    End Sub

End Class

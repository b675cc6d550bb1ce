Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
''' <summary>
''' Dialog that collects what a DSS export needs: a time series type, a target DSS file and a start
''' and end date. The constructor lists the types from the type-info table. Selecting a type shows
''' its details in the labels and loads the distinct dates of its values into both date combos. OK
''' checks the four inputs, parses the dates into m_startDate and m_endDate, sets m_bOK and hides
''' the form. Cancel hides it with m_bOK still False and clears ApConfigHydro.FRM_DSSEXPORT. The
''' caller reads the public fields once the form is hidden.
''' </summary>
Public Class frmDSSExport
    Inherits System.Windows.Forms.Form
    ''' <summary>True only after OK with a type, a file and a date range chosen.</summary>
    Public m_bOK As Boolean = False
    Public m_tsTypeID As Integer
    Public m_selectedTSTypeId As Integer
    Public m_startDate As Date
    Public m_endDate As Date

    Private ReadOnly m_tsTable As ITable
    Private ReadOnly m_tsTypeInfo As ITable

    ''' <summary>
    ''' The time series types come from TSTYPEINFO as "TSTYPEID: VARIABLE"; the dates offered are
    ''' those of the chosen type's values in TSTABLE.
    ''' </summary>
    Public Sub New(ByVal apLayerTS As ApFramework9.ApLayer, ByVal apLayerTypeInfo As ApFramework9.ApLayer, ByVal dssFilePath As String)
        MyBase.New()
        InitializeComponent()
        ' Both tables are assigned before the combo is filled, because setting SelectedIndex at
        ' the end raises SelectedIndexChanged, which searches both of them.
        m_tsTable = apLayerTS.pTable
        m_tsTypeInfo = apLayerTypeInfo.pTable
        txtDSSFile.Text = dssFilePath
        Dim pCursor As ICursor = m_tsTypeInfo.Search(Nothing, False)
        Dim pRow As IRow = pCursor.NextRow
        While pRow IsNot Nothing
            ' Type 3 with variable Flow shows as "3: Flow"; the selection handler splits this text
            ' at the colon to get the ID back.
            cboTSType.Items.Add(pRow.Value(pRow.Fields.FindField("TSTYPEID")) & ": " & pRow.Value(pRow.Fields.FindField("VARIABLE")))
            pRow = pCursor.NextRow
        End While
        If cboTSType.Items.Count > 0 Then cboTSType.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' A field missing from the table gives an empty label text instead of a Value call with index
    ''' -1.
    ''' </summary>
    Private Shared Function FieldText(ByVal pRow As IRow, ByVal sField As String) As String
        Dim i As Integer = pRow.Fields.FindField(sField)
        Return If(i < 0, "", "" & pRow.Value(i))
    End Function

    Private Sub cboTSType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTSType.SelectedIndexChanged
        ' "3: Flow" gives 3; both ID fields hold the same value.
        m_tsTypeID = CInt(Split(cboTSType.Text, ":")(0))
        m_selectedTSTypeId = m_tsTypeID
        Dim pQF As IQueryFilter = New QueryFilter
        ' The same filter is applied to the type-info table here and to the value table below.
        pQF.WhereClause = "TSTYPEID = " & m_tsTypeID
        Dim pRow As IRow = m_tsTypeInfo.Search(pQF, False).NextRow
        If pRow IsNot Nothing Then
            lblTimeInterval.Text = FieldText(pRow, "TSINTERVAL")
            lblDataSource.Text = FieldText(pRow, "ORIGIN")
            lblDataType.Text = FieldText(pRow, "DATATYPE")
            lblsDType.Text = FieldText(pRow, "ISREGULAR")
            lblUnits.Text = FieldText(pRow, "UNITS")
        End If
        ' The SortedSet drops repeated timestamps and keeps them in ascending order, so the start
        ' defaults to the earliest date and the end to the latest. Null dates are skipped.
        Dim dates As New SortedSet(Of Date)
        Dim pCursor As ICursor = m_tsTable.Search(pQF, False)
        Dim iDate As Integer = pCursor.FindField("TSDATETIME")
        Dim pValue As IRow = pCursor.NextRow
        While pValue IsNot Nothing
            If Not IsDBNull(pValue.Value(iDate)) Then dates.Add(CDate(pValue.Value(iDate)))
            pValue = pCursor.NextRow
        End While
        cboStartDate.Items.Clear()
        cboEndDate.Items.Clear()
        For Each d As Date In dates
            cboStartDate.Items.Add(CStr(d))
            cboEndDate.Items.Add(CStr(d))
        Next
        If dates.Count > 0 Then
            cboStartDate.SelectedIndex = 0
            cboEndDate.SelectedIndex = dates.Count - 1
        End If
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        ' With the overwrite prompt off, an existing DSS file can be chosen without a warning.
        Using dlg As New SaveFileDialog With {.Filter = "DSS files (*.dss)|*.dss", .FileName = txtDSSFile.Text, .OverwritePrompt = False}
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtDSSFile.Text = dlg.FileName
        End Using
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigHydro.FRM_DSSEXPORT = Nothing
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The date texts are checked with IsDate, so an empty or unparsable date shows the message
        ' instead of reaching CDate.
        If cboTSType.Text = "" OrElse txtDSSFile.Text = "" OrElse Not IsDate(cboStartDate.Text) OrElse Not IsDate(cboEndDate.Text) Then
            MsgBox("Select a time series type, a DSS file and a valid start and end date.")
            Exit Sub
        End If
        ' This parses back the text that CStr wrote into the combos in the selection handler.
        m_startDate = CDate(cboStartDate.Text)
        m_endDate = CDate(cboEndDate.Text)
        m_bOK = True
        Me.Hide()
    End Sub

End Class

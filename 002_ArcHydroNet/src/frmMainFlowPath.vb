' Collects a stream threshold as a number of cells and, when the spatial reference is projected,
' shows the same threshold as an area in square kilometres. The constructor stores the threshold,
' spatial reference and cell size, then runs Form_Load to derive the factor dCF that links the two
' text boxes. Each box's TextChanged handler rewrites the other, with bIsChanged stopping the
' echo. OK validates the cell count, clears bCancel and hides the form so the caller can read its
' fields.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Partial Public Class frmMainFlowPath
    Inherits System.Windows.Forms.Form
    Public bCancel As Boolean = True
    Public m_SpatialReference As ISpatialReference
    Public m_CellSize As Object
    Public m_threshold As Long
    ''' <summary>
    ''' Square kilometres per cell; it stays 0 when no projected reference is given.
    ''' </summary>
    Dim dCF As Double
    Public bIsChanged As Boolean

    Public Sub New(ByVal threshold As Long, ByVal spatialref As ISpatialReference, ByVal dcellsize As Double)
        MyBase.New()

        m_SpatialReference = spatialref
        m_CellSize = dcellsize
        m_threshold = threshold
        'This call is needed by the Windows Form Designer.
        InitializeComponent()

        ' Form_Load must run after InitializeComponent because it writes to the text boxes.
        Call Form_Load()
    End Sub

    Private Sub Form_Load()
        Try
            If Not m_SpatialReference Is Nothing Then

                If TypeOf m_SpatialReference Is IProjectedCoordinateSystem Then
                    Dim projCoordSystem As IProjectedCoordinateSystem = m_SpatialReference
                    Dim linUnit As ILinearUnit
                    linUnit = projCoordSystem.CoordinateUnit
                    'measure sqkm
                    dCF = (linUnit.MetersPerUnit * m_CellSize) ^ 2 / (1000 * 1000)
                    ' With a metre unit and cell size 30, dCF = (1*30)^2/1e6 = 0.0009, so 1000
                    ' cells shows 0.900000. Setting this text fires txtArea_TextChanged, which
                    ' writes 1000 back into the cell box.
                    txtArea.Text = Format(m_threshold * dCF, "0.000000")
                Else
                    ' Disabling the area box makes both handlers skip the conversion, so dCF = 0
                    ' is never used as a multiplier or divisor.
                    txtArea.Text = ""
                    txtArea.Enabled = False
                    lblArea.Enabled = False
                End If
            Else
                txtArea.Text = ""
                txtArea.Enabled = False
                lblArea.Enabled = False
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If IsNumeric(txtSmallThreshold.Text) = False Then
            MsgBox("Enter a numeric value for stream threshold in number of cells")
            Exit Sub
        ElseIf CDbl(txtSmallThreshold.Text) <= 0 Then
            MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
            Exit Sub
        End If
        ' bCancel starts True and only this path clears it; Hide keeps the form alive for the
        ' caller.
        bCancel = False
        Me.Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Clears the shared form reference.
        ApConfigHydro.FRM_MAINFLOWPATH = Nothing
        Me.Hide()
    End Sub

    Dim m_helptopic As String = "::/ARCHYDRO_rtf/Main_Flow_Path"
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath() & ApConfig.helpFileName, m_helptopic)
    End Sub

    Private Sub txtSmallThreshold_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSmallThreshold.TextChanged
        Try
            ' Stops the cell box and the area box from updating each other in a loop.
            If bIsChanged Then Exit Sub
            bIsChanged = True
            If IsNumeric(txtSmallThreshold.Text) Then
                If CLng(txtSmallThreshold.Text) <= 0 Then
                    MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
                Else
                    If txtArea.Enabled = True Then
                        txtArea.Text = Format(CLng(txtSmallThreshold.Text) * dCF, "0.000000")
                    End If
                End If
            Else
                MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
            End If
            bIsChanged = False
        Catch ex As System.Exception
            bIsChanged = False
        End Try
    End Sub

    Private Sub txtArea_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtArea.TextChanged
        Try
            If txtArea.Enabled Then
                If bIsChanged Then Exit Sub
                bIsChanged = True
                If IsNumeric(txtArea.Text) Then
                    If CDbl(txtArea.Text) <= 0 Then
                        MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
                    Else
                        ' The "0" format rounds the area back to a whole number of cells.
                        txtSmallThreshold.Text = Format(CDbl(txtArea.Text) / dCF, "0")
                    End If
                Else
                    MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
                End If
                bIsChanged = False
            End If
        Catch ex As System.Exception

        End Try
    End Sub
End Class

' Dialog that lists the table layers from the ApLayers collection it is given, all preselected,
' and shows the layer tagged HYDRAULIC_ELEMENT_POINT in the HEP text box. OK only hides the form,
' keeping its selections, while Cancel also clears the shared ApConfigLANVANEX.FRM_HEID before
' hiding.
Option Strict Off
Option Explicit On

Imports System
Imports ESRI.ArcGIS.Carto
Imports System.Windows
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.ComponentModel
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ApplicationMaker
Imports ESRI.APWR.ApHydro.Common


Public Class frmHydraulicElementID

    'list of elements and subelements to be used for hydroid assignment
    Private m_apLayers As ApFramework9.ApLayers
    Private m_helptopic As String = "::/ARCHYDRO_rtf/Hydraulic_Element_ID"

    Public Sub New(ByVal apLayers As ApFramework9.ApLayers)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_apLayers = apLayers
    End Sub

    Private Sub btnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        ApConfigLANVANEX.FRM_HEID = Nothing
        Me.Hide()
    End Sub

    Private Sub frmHydraulicElementID_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Try
            For Each apLayer As ApFramework9.ApLayer In m_apLayers
                Dim lInd As Integer
                If apLayer.LayerType = ApFramework9.ApLayerType.apTableLayer Then
                    ' Layers whose trimmed name reads NULL in any letter case are skipped, so they
                    ' neither appear in the list nor shift the index.
                    If Trim(UCase(apLayer.Name)) <> "NULL" Then  'looks like we can get a NULL returned from m_aplayers
                        lstSubElements.Items.Add(apLayer.Name)
                        ' lInd starts at 0 and counts only added items, so it always equals the
                        ' index of the item just added, and every listed table ends up selected.
                        lstSubElements.SetSelected(lInd, True)
                        lInd = lInd + 1
                    End If
                ElseIf String.Compare(apLayer.TagName, "HYDRAULIC_ELEMENT_POINT", True) = 0 Then
                    txtHEP.Text = apLayer.Name
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnHelp.Click
        ' The help file is looked up in the application folder and opened at this form's own
        ' topic.
        Dim helpFile As String = ApConfigG.getAppPath() & ApConfig.helpFileName
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, helpFile, m_helptopic)
    End Sub
End Class

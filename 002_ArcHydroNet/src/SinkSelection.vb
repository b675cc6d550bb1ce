Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SpatialAnalyst

Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog


<ComClass(SinkSelection.ClassId, SinkSelection.InterfaceId, SinkSelection.EventsId)> _
Public Class SinkSelection
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "21229D2B-0F93-481C-948D-9C92A12CBA97"
    Public Const InterfaceId As String = "CE4632B9-F00C-4229-87DC-65AB61E777B2"
    Public Const EventsId As String = "5B6488C8-AB80-4A71-9556-2823062C0795"
#End Region

    ' private global variables 
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    Private m_helpTopic As String
    ' registration and unregistration routines for component category registration
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        CATIDs.MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        CATIDs.MxCommands.Unregister(regKey)
    End Sub

#Region "Constructor, destructor"
    Public Sub New()
        MyBase.New()
        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try

    End Sub
#End Region

#Region "Overriden class methods"
    ' WARNING: do not edit these routines.
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                m_caption = "Sink Selection"    ' localizable text
                m_category = "ArcHydroNet"
                m_message = "Sink Selection" ' localizable text 
                m_toolTip = "Sink Selection" ' localizable text 
                m_name = "Sink Selection"   ' unique id, non-localizable (e.g. "MyCategory_MyCommand") 
                m_helpFile = ApConfig.helpFileName
                m_helpID = 186
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "SinkSelection", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))

                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False)
        Finally
        End Try
    End Sub
    Public Overrides Sub OnClick()
        Try
            'check if doc was saved by the user
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption) Then Exit Sub
            'check for license
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)
            'call sink selection Workprocess
            SinkSelectionWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False)
        Finally
        End Try
    End Sub

#End Region

    ' Workprocess and workgroup subroutines
    Private Sub SinkSelectionWp(ByVal silent As Integer)
        ' layers
        Dim pApHydroLayers As ApFramework9.ApLayers
        Dim pdcolLayersInput As ApFramework9.dCollection
        Dim pApLayerDerangedPoly As ApFramework9.ApLayer
        ' fields
        Dim pApFields As ApFramework9.ApFields
        ' strings
        Dim sMessage As String
        Dim pApField As ApFramework9.ApField
        Dim pApError As ApFramework9.ApError
        Dim oResult As String
        Try
            'error if config file is not loaded
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            ' create DerangedPoly
            pApHydroLayers = New ApFramework9.ApLayers
            pApLayerDerangedPoly = pApHydroLayers.Create("DerangedPoly")
            pApHydroLayers.Add(pApLayerDerangedPoly, pApLayerDerangedPoly.TagName)
            ' open fields
            pApFields = pApLayerDerangedPoly.Fields

            'IsSink
            pApField = pApFields.Create("ISSINK", ApFramework9.ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger, , , 0, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)
            'FillDepth
            pApField = pApFields.Create("FILLDEPTH", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , 0, 2, , 1)
            pApFields.Add(pApField, pApField.TagName)
            'FillArea
            pApField = pApFields.Create("FILLAREA", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , 0, 2, , 1)
            pApFields.Add(pApField, pApField.TagName)
            'FillVolume
            pApField = pApFields.Create("FILLVOLUME", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , 0, 2, , 1)
            pApFields.Add(pApField, pApField.TagName)
            'DrainageArea
            pApField = pApFields.Create("DRAINAREA", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , 0, 2, , 1)
            pApFields.Add(pApField, pApField.TagName)

            ' open new empty collection
            pdcolLayersInput = New ApFramework9.dCollection
            pdcolLayersInput.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            pdcolLayersInput.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            pdcolLayersInput.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            pdcolLayersInput.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            pdcolLayersInput.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            pdcolLayersInput.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))
            pdcolLayersInput = ApConfig.apProgMgr.GetApLayersByCollection(pApHydroLayers, pdcolLayersInput)
            If pdcolLayersInput Is Nothing Then
                sMessage = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(sMessage)
            End If
            'extract layers from input process collection
            pApHydroLayers = pdcolLayersInput.GetValue(CStr(0))
            If pApHydroLayers Is Nothing Then
                pApError = pdcolLayersInput.GetValue(CStr(1))
                If Not pApError Is Nothing Then
                    sMessage = "Problem with input themes.  Operation cancelled!"
                    If pApError.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        sMessage = pApError.toString & " " & sMessage
                        Throw New System.ApplicationException(sMessage)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                If pApHydroLayers.Count = 0 Then
                    sMessage = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(sMessage)
                End If
                oResult = Me.SinkSelectionWk(pApHydroLayers, m_caption)
                If oResult <> "" Then
                    If silent = 0 Then
                        MsgBox(oResult, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "SinkSelectionWp")
        End Try
    End Sub
    Public Function SinkSelectionWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        ' layers
        Dim pApLayer As ApFramework9.ApLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        'fields
        Dim pIsSinkFieldIndex As Long
        Dim pFillDepthFieldIndex As Long
        Dim pFillAreaFieldIndex As Long
        Dim pFillVolumeFieldIndex As Long
        Dim pDrainageAreaFieldIndex As Long
        'variables
        Dim sMessage As String
        Dim sSelResult As String
        Dim pSelectionSet As ISelectionSet
        Dim lSelFeatureCount As Long
        Dim bSel As Boolean
        Dim pWs As IWorkspace
        Dim pDataset As IDataset
        'sink parameters
        Dim pFrmSinkSelection As frmSinkSelection
        Dim bIsDepth, bIsArea, bIsVolume, bIsDrainageArea As Boolean
        Dim bDepth, bArea, bVolume, bDrainageArea As Double
        Dim dMin, dMax As Double
        Dim pFeatureCursor As IFeatureCursor
        Dim startedEditing As Boolean = False
        Dim pFeature As IFeature
        Dim nEditOper As Long
        Dim sDepth, sArea, sVolume, sDrainageArea As Object
        Dim bDrainageAreaOverride, bDepthOverride, bAreaOverride, bVolumeOverride As Boolean
        Dim sIsSink As Object
        Dim bIsSink As Boolean
        Dim selCheck As Long
        Dim bIsSel As Boolean
        Dim bOverwrite As Boolean
        Try

            pApLayer = apLayers.GetApLayerByTagName("DerangedPoly")
            pFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
            pFeatureClass = pFeatureLayer.FeatureClass
            '//Update fields index for the layer
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            'get field indexes
            pIsSinkFieldIndex = pApLayer.Fields.GetApFieldByTagName("ISSINK").index
            pFillDepthFieldIndex = pApLayer.Fields.GetApFieldByTagName("FILLDEPTH").index
            pFillAreaFieldIndex = pApLayer.Fields.GetApFieldByTagName("FILLAREA").index
            pFillVolumeFieldIndex = pApLayer.Fields.GetApFieldByTagName("FILLVOLUME").index
            pDrainageAreaFieldIndex = pApLayer.Fields.GetApFieldByTagName("DRAINAREA").index

            ' Get Current Selection
            sSelResult = m_apConfigHydro.GetSelectionFeatureLayer(pFeatureLayer, pFeatureCursor, lSelFeatureCount, pSelectionSet, bSel)
            If sSelResult <> "" Then
                sMessage = "Could not get the selection set for " & pApLayer.Name & ",Operation cancelled!"
                Exit Try
            End If
            'propose user to select all or cancel if selection is null
            If bSel Then
                If pFeatureLayer.FeatureClass.FeatureCount(Nothing) = 0 Then
                    sMessage = "Layer " & pFeatureLayer.Name & " is empty."
                    Exit Try
                Else
                    selCheck = MsgBox("There are no selected features in the layer " & pApLayer.Name & "." & vbNewLine & _
                    "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                    If selCheck = MsgBoxResult.Cancel Then
                        sMessage = ""
                        Exit Try
                    End If
                End If

            End If
            'open Sink selection form to get parameters
            pFrmSinkSelection = New frmSinkSelection()
            m_apConfigHydro.GetNumericFieldMinMax(pFeatureClass, "FILLDEPTH", dMin, dMax)
            pFrmSinkSelection.tltpDepth.SetToolTip(pFrmSinkSelection.txtDepth, Format(dMin, "0.00") & " - " & Format(dMax, "0.00"))

            m_apConfigHydro.GetNumericFieldMinMax(pFeatureClass, "FILLAREA", dMin, dMax)
            pFrmSinkSelection.tltpArea.SetToolTip(pFrmSinkSelection.txtArea, Format(dMin, "0.00") & " - " & Format(dMax, "0.00"))

            m_apConfigHydro.GetNumericFieldMinMax(pFeatureClass, "FILLVOLUME", dMin, dMax)
            pFrmSinkSelection.tltpVolume.SetToolTip(pFrmSinkSelection.txtVolume, Format(dMin, "0.00") & " - " & Format(dMax, "0.00"))

            m_apConfigHydro.GetNumericFieldMinMax(pFeatureClass, "DRAINAREA", dMin, dMax)
            pFrmSinkSelection.tltpDrainageArea.SetToolTip(pFrmSinkSelection.txtDrainageArea, Format(dMin, "0.00") & " - " & Format(dMax, "0.00"))

            ApConfigHydro.FRM_SINKLSELECTION = pFrmSinkSelection
            ApConfigHydro.FRM_SINKLSELECTION.ShowDialog()
            If ApConfigHydro.FRM_SINKLSELECTION Is Nothing Then Exit Try
            If ApConfigHydro.FRM_SINKLSELECTION.bCancel Then Exit Try
            'select sinks
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Selecting sinks.."
            pDataset = CType(pFeatureClass, IDataset)
            pWs = pDataset.Workspace
            ApConfig.Editor.StartEditing(pWs)
            startedEditing = True
            ApConfig.Editor.StartOperation()
            bOverwrite = ApConfigHydro.FRM_SINKLSELECTION.chkOverwrite.Checked
            bIsDepth = ApConfigHydro.FRM_SINKLSELECTION.chkDepth.Checked
            bIsArea = ApConfigHydro.FRM_SINKLSELECTION.chkArea.Checked
            bIsVolume = ApConfigHydro.FRM_SINKLSELECTION.chkVolume.Checked
            bIsDrainageArea = ApConfigHydro.FRM_SINKLSELECTION.chkDrainageArea.Checked
            If bIsDepth Then
                bDepth = CDbl(ApConfigHydro.FRM_SINKLSELECTION.txtDepth.Text)
            Else
                bDepthOverride = True
            End If
            If bIsArea Then
                bArea = CDbl(ApConfigHydro.FRM_SINKLSELECTION.txtArea.Text)
            Else
                bAreaOverride = True
            End If
            If bIsVolume Then
                bVolume = CDbl(ApConfigHydro.FRM_SINKLSELECTION.txtVolume.Text)
            Else
                bVolumeOverride = True
            End If
            If bIsDrainageArea Then
                bDrainageArea = CDbl(ApConfigHydro.FRM_SINKLSELECTION.txtDrainageArea.Text)
            Else
                bDrainageAreaOverride = True
            End If
            pFeature = pFeatureCursor.NextFeature
            While Not pFeature Is Nothing
                bIsSel = False
                bIsSink = False
                sIsSink = pFeature.Value(pIsSinkFieldIndex)
                If IsDBNull(sIsSink) = False Then
                    If bOverwrite = True Then
                        bIsSel = True
                    Else
                        'if overwrite=no then check if ISSink value=0
                        If sIsSink = 0 Then
                            bIsSel = True
                        End If
                    End If
                Else
                    bIsSel = True
                End If
                If bIsSel Then
                    bDepthOverride = Not bIsDepth
                    bAreaOverride = Not bIsArea
                    bVolumeOverride = Not bIsVolume
                    bDrainageAreaOverride = Not bIsDrainageArea
                    If bIsDepth Then
                        sDepth = pFeature.Value(pFillDepthFieldIndex)
                        If IsDBNull(sDepth) = False Then
                            If sDepth > bDepth Then
                                bDepthOverride = True
                            Else
                                bDepthOverride = False
                            End If
                        End If
                    End If
                    If bIsArea Then
                        sArea = pFeature.Value(pFillAreaFieldIndex)
                        If IsDBNull(sArea) = False Then
                            If sArea > bArea Then
                                bAreaOverride = True
                            Else
                                bAreaOverride = False
                            End If
                        End If
                    End If
                    If bIsVolume Then
                        sVolume = pFeature.Value(pFillVolumeFieldIndex)
                        If IsDBNull(sVolume) = False Then
                            If sVolume > bVolume Then
                                bVolumeOverride = True
                            Else
                                bVolumeOverride = False
                            End If
                        End If
                    End If
                    If bIsDrainageArea Then
                        sDrainageArea = pFeature.Value(pDrainageAreaFieldIndex)
                        If IsDBNull(sDrainageArea) = False Then
                            If sDrainageArea > bDrainageArea Then
                                bDrainageAreaOverride = True
                            Else
                                bDrainageAreaOverride = False
                            End If
                        End If
                    End If

                    bIsSink = bDepthOverride And bAreaOverride And bVolumeOverride And bDrainageAreaOverride
                    If bIsSink Then
                        pFeature.Value(pIsSinkFieldIndex) = 1
                    Else
                        pFeature.Value(pIsSinkFieldIndex) = 0
                    End If
                    pFeature.Store()
                End If
                nEditOper = nEditOper + 1
                If nEditOper = 5000 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(pWs)
                    ApConfig.Editor.StartOperation()
                    nEditOper = 0
                End If
                pFeature = pFeatureCursor.NextFeature()
            End While

            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If
            If bSel = False Then
                m_apConfigHydro.ReAssignSelectionSet(m_map, pFeatureLayer, pSelectionSet)
            End If

            sMessage = "Sink Selection operation successfully completed!"
            Exit Try
        Catch ex As Exception
            If startedEditing AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            sMessage = ex.ToString
        Finally
            If Not pFrmSinkSelection Is Nothing Then
                pFrmSinkSelection.Dispose()
            End If
            m_activeview.Refresh()
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If


        End Try
        Return sMessage

    End Function

End Class

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.APWR.ApHydro

''' <summary>
''' ArcMap tool. Each left click stores a hydraulic element point with its DEM elevation and dialog
''' attributes. On the closing click it adds a HEP_LINE and a subelement row. Cancelling either
''' dialog deletes the edits still pending.
''' </summary>
<ComClass(CreateHEP.ClassId, CreateHEP.InterfaceId, CreateHEP.EventsId)> Public Class CreateHEP
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId must match the Guid attribute on the class. ArcMap finds the registered tool by
    ''' these ids.
    ''' </summary>
    Public Const ClassId As String = "dfc92320-7769-4859-84cf-2d5803e23ecc"
    Public Const InterfaceId As String = "acefea58-831a-40bf-94b3-82416d9d145a"
    Public Const EventsId As String = "69134342-a8d0-4733-aff5-9c5162962f13"
#End Region

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_ApConfigLANVANEX As LANVANEX.ApConfigLANVANEX
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_point As ESRI.ArcGIS.Geometry.IPoint
    Private m_apLayers As ApFramework9.ApLayers
    Private m_helpTopic As String
    Private m_clickCount As Integer
    Private m_pointsHash As System.Collections.Hashtable
    Private m_subElemEditAttributesForm As frmEditAttributes
    Private m_uidMgr As ApUniqueIDMgr.IApUIDGen
    Private m_deleteStringHEPPoint As String
    Private m_deleteStringHEPLine As String
    Private m_snapEnv As ISnapEnvironment
    Private m_isUpstream As Boolean

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' This registers the class in ArcMap's command category so it appears among customizable
    ''' tools.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Create HEP"
            m_category = "LANVANEX"
            m_message = "Create HEP"
            m_toolTip = "Create HEP"
            m_name = "CreateHEP"
            ' The resource name is the root namespace plus the file name. A rename of either makes
            ' the bitmap load throw, and the constructor reports it in a message box.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("LANVANEX.hep.bmp"))
            m_cursor = System.Windows.Forms.Cursors.Cross
            m_helpID = 227

        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        'DEFECT 808: Sets up the ApConfigLANVANEX class.
        Try
            ' Only inside ArcMap are m_app and m_doc set. Elsewhere the tool stays unconfigured.
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)
                m_ApConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")

                m_helpFile = ApConfig.helpFileName

                m_helpTopic = "Create HEP"

                ' For example, "Create HEP" becomes "::/ARCHYDRO_rtf/Create_HEP".
                m_helpTopic = "::/" & _
                               "ARCHYDRO_rtf" & "/" & _
                               Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' BRIDGE types are handed to the separate CreateHEPBridge tool. That tool is made
            ' current through a shortcut command bar, so this tool's map fields are not refreshed.
            If ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text.StartsWith("BRIDGE") Then
                Dim com As ICommandBars
                com = m_app.Document.CommandBars
                Dim cmds(1) As ICommandItem
                Dim cmdBar As ICommandBar
                cmdBar = com.Create("HEP", esriCmdBarType.esriCmdBarTypeShortcutMenu)
                Dim cmd As UIDClass
                cmd = New UIDClass
                cmd.Value = "LANVANEX.CreateHEPBridge"
                cmds(0) = cmdBar.Add(cmd, System.Reflection.Missing.Value)
                m_app.CurrentTool = cmds(0)
            Else
                ' m_map and m_activeview are read by CreateHEPWp and CreateHEPWk. Those methods
                ' rely on this activation step having run.
                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_mousecursor = New MouseCursor
                m_activeview = m_map
            End If
        Catch ex As Exception
            ApConfigG.ShowMsg(Me.m_caption & " activation failure:" & vbCrLf & Me.GetType().ToString() & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        Finally

        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Tooltip() As String
        Get
            'this property will populate the text displayed for the tooltip help
            'If the cboHEP.text is PIPE or BARREL, display instructions for how the user 
            'should click (upstream invert then downstream invert)
            'Otherwise display a generic message
            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) = 0 Or
                StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) = 0 Then
                Return "For PIPE and BARREL, First Click = Upstream Invert, Second Click = Downstream Invert"
            Else
                Return "Click on a point to create HEP"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            'this property will populate text on the status bar
            'If the cboHEP.text is PIPE or BARREL, display instructions for how the user 
            'should click (upstream invert then downstream invert)
            'Otherwise display a generic message
            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) = 0 Or
                StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) = 0 Then
                Return "For PIPE and BARREL, First Click = Upstream Invert, Second Click = Downstream Invert"
            Else
                Return "Click on a point to create HEP"
            End If
        End Get
    End Property

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim bOK As Boolean = False

            ' Only the left button (1) places points.
            If (Button = 1) Then
                Dim sErMsg As String
                ' Layers are resolved on the first click. If the check fails, the user is prompted
                ' through CreateHEPWp. If they cancel, m_apLayers is Nothing and the click is
                ' dropped without a message.
                bOK = ArcHydroNet.ApConfig.allLayersOk(m_apLayers, sErMsg)

                If bOK = False Then
                    CreateHEPWp(1)
                    If m_apLayers Is Nothing Then
                        bOK = False
                        Return
                    End If
                    bOK = ApConfig.allLayersOk(m_apLayers, sErMsg)
                End If

                If bOK = False Then
                    MsgBox(sErMsg)
                    Return
                End If
                Dim pMxApp As IMxApplication = m_app
                Dim pScreenDisp As IScreenDisplay = pMxApp.Display.FocusScreen
                Dim pDispTrans As IDisplayTransformation = pScreenDisp.DisplayTransformation
                'assign map point to point outside event
                m_point = pDispTrans.ToMapPoint(X, Y)

                Dim sErrMsg As String
                Dim iRv As Long
                iRv = CreateHEPWk(m_apLayers, Me.m_caption, sErrMsg)

                ' 0 is success and 20000 is the cancel code, and neither shows a message.
                ' CreateHEPWk reports its failures as 20003.
                If iRv <> ApFramework9.ApErrorCode.ApCancel AndAlso iRv <> 0 Then
                    MsgBox(sErrMsg, MsgBoxStyle.Information, Me.m_caption)

                End If

            End If
        Catch ex As Exception

            ' An exception whose message is "20000" is treated as a silent cancel.
            If StrComp(ex.Message, CStr(ApFramework9.ApErrorCode.ApCancel), CompareMethod.Text) = 0 Then

            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, Me.m_caption)
            End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Builds the layer requirements, then lets the framework match them to map layers through its
    ''' dialog. On a cancel (ApError 20000) m_apLayers is left Nothing with no message. Other
    ''' failures are shown here, not thrown.
    ''' </summary>
    Private Function CreateHEPWp(ByVal silent As Integer) As Long

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Try
            End If

            m_apLayers = New ApFramework9.ApLayers
            'add the DEM layer

            Dim pLayer As ApFramework9.ApLayer
            Dim pFields As ApFramework9.ApFields
            Dim pField As ApFramework9.ApField

            ' RawDEM is the grid whose cell value at the clicked point becomes the elevation.
            pLayer = m_apLayers.Create("RawDEM", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, _
                         ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            m_apLayers.Add(pLayer, pLayer.TagName)

            'now add the points, through layer point    
            pLayer = m_apLayers.Create("HYDRAULIC_ELEMENT_POINT", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apMustAppendToFC, Nothing, _
             ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            pFields = pLayer.Fields

            'add in the fields
            pField = pFields.Create("HYDROCODE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SUBELEMENT_TYPE", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("POINT_TYPE_DESC", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SUBELEMENT_INDEX_CNT", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("ELEMENTZ", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, vbNullString, vbNullString, 8, 0, vbNullString, 1)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SUBELEMENTID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)

            'now add hydro junction
            m_apLayers.Add(pLayer, pLayer.TagName)
            ' The Add just above registers HYDRAULIC_ELEMENT_POINT. Each layer is added only after
            ' its fields are filled in.
            pLayer = m_apLayers.Create("HydroJunction", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, _
             ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            pFields = pLayer.Fields

            'add in the fields
            pField = pFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apfmeIgnore, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("HYDROCODE", ApFramework9.ApFieldMustExist.apfmeIgnore, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            pFields.Add(pField, pField.TagName)

            'now add hydro edge
            m_apLayers.Add(pLayer, pLayer.TagName)
            pLayer = m_apLayers.Create("HydroEdge", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, _
             ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            pFields = pLayer.Fields

            'add in the fields
            pField = pFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apfmeIgnore, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("HYDROCODE", ApFramework9.ApFieldMustExist.apfmeIgnore, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            pFields.Add(pField, pField.TagName)

            'Add HEP_LINE Hydroline
            m_apLayers.Add(pLayer, pLayer.TagName)
            pLayer = m_apLayers.Create("HEP_LINE", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, _
             ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)
            pFields = pLayer.Fields

            'add in the fields
            pField = pFields.Create("SUBELEMENTID", ApFramework9.ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)

            'get user to select the rest of the layers, add them to ApLayers collection.
            m_apLayers.Add(pLayer, pLayer.TagName)
            Dim cCollection As New ApFramework9.dCollection: Dim sErrMsg As String
            cCollection.Add(Me.m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            cCollection.Add(ApConfigG.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            cCollection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            cCollection.Add(0, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            cCollection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            cCollection.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))
            ' The returned collection holds the resolved ApLayers under key "0" and an ApError
            ' under key "1".
            cCollection = ApConfig.apProgMgr.GetApLayersByCollection(m_apLayers, cCollection)
            If cCollection Is Nothing Then
                sErrMsg = "Problem with input themes.  Operation cancelled!"
                Dim ex As New ApplicationException(sErrMsg)
                Throw ex
            End If
            Me.m_apLayers = CType(cCollection.GetValue(CStr(0)), ApFramework9.ApLayers)
            If m_apLayers Is Nothing Then
                Dim apErr As ApFramework9.ApError
                apErr = CType(cCollection.GetValue(CStr(1)), ApFramework9.ApError)
                If apErr Is Nothing Then
                Else
                    m_apLayers = Nothing
                    sErrMsg = "Problem with input themes.  Operation cancelled!"
                    If apErr.Number <> ApFramework9.ApErrorCode.ApCancel Then
                        sErrMsg = apErr.toString & " " & sErrMsg
                        Dim ex As New ApplicationException(sErrMsg)
                        Throw ex
                    End If
                    Exit Try
                End If
            ElseIf m_apLayers.Count = 0 Then
                sErrMsg = "Problem with input layers,Operation cancelled!"
                Dim ex As New ApplicationException(sErrMsg)
                Throw ex
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "CreateHEPWp")
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 on success or cancel, and 20003 with msgReturn set on any failure. Reads m_point,
    ''' m_map and the HEP type chosen in FRM_HELPLIST.
    ''' </summary>
    Public Function CreateHEPWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim pCodedValueDomain As ICodedValueDomain = Nothing
        Dim apField As ApFramework9.ApField
        Dim apFields As ApFramework9.ApFields
        Dim apLayer As ApFramework9.ApLayer
        Dim cfeatureCursor As IFeatureCursor
        Dim miscUtils As IGPUtilities2
        Dim pDefWorkspace As IWorkspace
        Dim pSourceWorkspace As IWorkspace
        Dim pWorkspaceDomains As IWorkspaceDomains
        Dim hydroJunctionLayer As IFeatureLayer
        Dim hydroEdgeLayer As IFeatureLayer
        Dim nHydroJunctionSelCount As Long
        Dim nHydroEdgeSelCount As Long
        Dim pHydroJunctionSelSet As ISelectionSet
        Dim pHydroEdgeSelSet As ISelectionSet
        Dim hydroJunctionFeaturecurse As IFeatureCursor
        Dim hydroEdgeFeatureCurse As IFeatureCursor
        Dim subelement_edit_attributes_form As frmEditAttributes

        Try

            'create subelement,based off hydrojunction
            're-use these var
            Dim fFilterSource As IFeatureLayer
            Dim target_fields As Integer
            Dim errMsg As String

            miscUtils = New GPUtilities
            'turn on snapping
            m_snapEnv = ApConfig.Editor
            Dim pRawDEMApLayer As ApFramework9.ApLayer = m_apLayers.GetApLayerByTagName("RawDEM")
            Dim pRawDEMLayer As IRasterLayer = CType(pRawDEMApLayer.pLayer, IRasterLayer)
            Dim geo As IGeoDataset = pRawDEMLayer.Raster

            'Changed source class to 'HYDRAULIC_ELEMENT_POINT'.. this is what we are digitizing here. Not the high res dam points (geometric network points)
            Dim sourceApLayer As ApFramework9.ApLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            fFilterSource = CType(sourceApLayer.pLayer, IFeatureLayer)
            Dim source_class As IFeatureClass = fFilterSource.FeatureClass
            ' This refreshes field indexes against the actual class. Later code uses ApField.index
            ' directly.
            sourceApLayer.Fields.UpdateFieldsIndex(source_class)
            Dim hydroCodeField As ApFramework9.ApField = sourceApLayer.Fields.GetApFieldByTagName("HYDROCODE")
            Dim subelemIndexCntField As ApFramework9.ApField = sourceApLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
            Dim SubelementIdField As ApFramework9.ApField = sourceApLayer.Fields.GetApFieldByTagName("SUBELEMENTID")
            Dim pointTypeDescField As ApFramework9.ApField = sourceApLayer.Fields.GetApFieldByTagName("POINT_TYPE_DESC")

            'if there is no subtype field then get out
            Dim proxy As ISubtypes
            proxy = CType(source_class, ISubtypes)
            ' A subtype field is required because the HEP type is resolved to a subtype code, and
            ' the point type domain is taken per subtype.
            If proxy.HasSubtype = False Then
                msgReturn = "Subtype field not defined for layer " & sourceApLayer.Name & "."
                Return 20003
            End If

            'if doing this by hand then assign code directly
            Dim checkHEP As String
            Dim hepCode As Long
            checkHEP = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text

            Dim pointTypeDescDomain As IDomain = Nothing
            Dim pDataset As IDataset
            pDataset = CType(source_class, IDataset)
            pSourceWorkspace = pDataset.Workspace
            hepCode = GDBHelper.ReturnSubTypeCode(proxy, checkHEP, errMsg)
            pointTypeDescDomain = proxy.Domain(CInt(hepCode), pointTypeDescField.Name)

            If pointTypeDescDomain Is Nothing Then
                pWorkspaceDomains = pSourceWorkspace
                Dim sDomainName As String
                ' When the subtype has no point type domain, a workspace domain is looked up by
                ' name. The name is the HEP type upper-cased with spaces removed, after
                ' dPOINTTYPE_, e.g. "Flap Gate" becomes dPOINTTYPE_FLAPGATE. PIPE and BARREL share
                ' dPOINTTYPE_PIPEBARREL.
                sDomainName = Trim(UCase(checkHEP))
                sDomainName = Replace(sDomainName, " ", "")
                If sDomainName = "PIPE" Or sDomainName = "BARREL" Then
                    sDomainName = "dPOINTTYPE_PIPEBARREL"
                Else
                    sDomainName = "dPOINTTYPE_" & sDomainName
                End If
                If Not pWorkspaceDomains Is Nothing Then pointTypeDescDomain = pWorkspaceDomains.DomainByName(sDomainName)
                If pointTypeDescDomain Is Nothing Then
                    'lets get the defaults
                    pDefWorkspace = ApConfig.apProgMgr.GetSchemaWorkspace(ApConfig.configNodeName(""))
                    If Not pDefWorkspace Is Nothing Then
                        Dim pCreateWorkspaceDomains As IWorkspaceDomains
                        pCreateWorkspaceDomains = pDefWorkspace
                        'add in the domain
                        pointTypeDescDomain = pCreateWorkspaceDomains.DomainByName(sDomainName)
                        If Not pointTypeDescDomain Is Nothing Then
                            ' When the schema workspace has the domain, all its domains are copied
                            ' into the source workspace before the lookup below.
                            m_utilsGen.CopyDomains(pDefWorkspace, pSourceWorkspace)
                        End If
                    End If
                End If

                pointTypeDescDomain = pWorkspaceDomains.DomainByName(sDomainName)
                If Not pointTypeDescDomain Is Nothing Then

                    Try

                        ' A failure to attach the domain to the subtype is ignored. The value loop
                        ' later falls back to pointTypeDescDomain directly.
                        proxy.Domain(CInt(hepCode), pointTypeDescField.Name) = pointTypeDescDomain

                    Catch ex As Exception


                    End Try
                End If
            End If

            'READ SECTION CALLED HEPDataEntry. IF SECTION HEPTYPES of that node has a HEPTYPE with name attribute
            'equal to the selected HEP type, then use ApLayersNode for SpatialAnchor points and pointTypeDomain option to get a list of values to display in the combo box
            'next assign a selected feature requirement for the spatial anchor
            'then assign a flag if a line is to be created for the HEP or if it is simply a point HEP. 

            Dim pHEPDataEntryNode As MSXML2.IXMLDOMNode = Nothing
            Dim pApLayersNode As MSXML2.IXMLDOMNode = Nothing
            ' The HEPType node is chosen by a Name attribute equal to the combo text. It supplies
            ' the SubElementTable, Selection and HEPLine settings used below.
            pHEPDataEntryNode = ArcHydroNet.ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "HEPTypes/HEPType[@Name='" & checkHEP & "']", "")
            If pHEPDataEntryNode Is Nothing Then
                msgReturn = "HEPDataEntry Node not defined for " + checkHEP + "!"
                Return 20003
            End If

            pApLayersNode = ArcHydroNet.ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']", "")

            If pApLayersNode Is Nothing Then
                msgReturn = "HEPDataEntry/ApLayers Node not defined!"
                Return 20003
            End If

            Dim HEPApLayers As ApFramework9.ApLayers
            HEPApLayers = ArcHydroNet.ApConfig.apProgMgr.GetApLayers(pApLayersNode, "TagName")

            'pSpatialAnchorfeature will serve as the spatial record for this table item within the point table
            Dim pSpatialAnchorfeature As IFeature = Nothing
            '---------------------------------------------------------------------------------------
            Dim hepAPLayer As ApFramework9.ApLayer
            Dim hepPointTable As ITable
            Dim hepLineAPLayer As ApFramework9.ApLayer
            Dim hepLineFeatureClass As IFeatureClass
            Dim hepLineLayer As IFeatureLayer

            Dim subElemTableName As String
            subElemTableName = pHEPDataEntryNode.attributes.getNamedItem("SubElementTable").text
            ' "None" (any case) means this HEP type has no subelement table. Otherwise the table
            ' must be defined in HEPApLayers.
            If StrComp(subElemTableName, "None", CompareMethod.Text) <> 0 Then 'if selection table is being used

                hepAPLayer = HEPApLayers.GetApLayerByTagName(subElemTableName)
                If Not hepAPLayer Is Nothing Then
                    hepPointTable = m_utilsGen.OpenTable(pSourceWorkspace, subElemTableName)
                    If hepPointTable Is Nothing Then
                        'if the data was a first run prior to database code link at a specific workspace object 
                        'then copy from the workspace down
                        '----------------------------------------------------------------------------------------
                        pDefWorkspace = ApConfig.apProgMgr.GetSchemaWorkspace(ApConfig.configNodeName(""))
                        m_utilsGen.CopyDomains(pDefWorkspace, pSourceWorkspace)
                        target_fields = m_utilsGen.CreateFeatureLayerFromApLayer(hepAPLayer, pSourceWorkspace, "OBJECTID", "SHAPE")
                        hepPointTable = hepAPLayer.pTable 'assign to table
                        If hepPointTable Is Nothing Then
                            msgReturn = "Subelement table " & subElemTableName & " associated to subtype " & checkHEP & " does not exist in workspace " & pSourceWorkspace.PathName & "."
                            Return 20003
                        End If
                        '---------------------------------------------------------
                    End If
                Else
                    msgReturn = "Subelement table ApLayer not properly defined for subelement table " & subElemTableName & "."
                    Return 20003
                End If
            End If 'if selection table is being used


            'Finally, add the HEP_Line
            hepLineAPLayer = m_apLayers.GetApLayerByTagName("HEP_LINE")
            hepLineLayer = CType(hepLineAPLayer.pLayer, IFeatureLayer)
            hepLineFeatureClass = hepLineLayer.FeatureClass
            hepLineAPLayer.Fields.UpdateFieldsIndex(hepLineFeatureClass)


            '----------------------------------------------------------------------------------
            Dim hydrJunctionAPLayer As ApFramework9.ApLayer
            Dim hydroJunctionFeatureClass As IFeatureClass

            hydrJunctionAPLayer = m_apLayers.GetApLayerByTagName("HydroJunction")
            hydroJunctionLayer = CType(hydrJunctionAPLayer.pLayer, IFeatureLayer)
            hydroJunctionFeatureClass = hydroJunctionLayer.FeatureClass
            hydrJunctionAPLayer.Fields.UpdateFieldsIndex2(hydroJunctionFeatureClass)

            '----------------------------------------------------------------------------------
            Dim hydroEdgeAPLayer As ApFramework9.ApLayer
            Dim hydroEdgeFeatureClass As IFeatureClass
            hydroEdgeAPLayer = m_apLayers.GetApLayerByTagName("HydroEdge")
            hydroEdgeLayer = CType(hydroEdgeAPLayer.pLayer, IFeatureLayer)
            hydroEdgeFeatureClass = hydroEdgeLayer.FeatureClass
            hydroEdgeAPLayer.Fields.UpdateFieldsIndex2(hydroEdgeFeatureClass)

            'evaluate a feature selection set as well.....
            'if selection set ON then attach new records to HydroJunction and HydroEdge features)
            '----------------------------------------------------------------------------------------
            Dim pFeature As IFeature
            Dim pJunctionFeature As IFeature
            Dim pEdgeFeature As IFeature
            Dim pHydroJunctionFeatureSelection As IFeatureSelection
            Dim pHydroEdgeFeatureSelection As IFeatureSelection

            pHydroJunctionFeatureSelection = CType(hydroJunctionLayer, IFeatureSelection)
            pHydroJunctionSelSet = pHydroJunctionFeatureSelection.SelectionSet
            nHydroJunctionSelCount = pHydroJunctionSelSet.Count
            ' Only the first selected feature is read. The Selection rule below rejects more than
            ' one anyway.
            pHydroJunctionSelSet.Search(Nothing, False, hydroJunctionFeaturecurse)
            pJunctionFeature = hydroJunctionFeaturecurse.NextFeature

            pHydroEdgeFeatureSelection = CType(hydroEdgeLayer, IFeatureSelection)
            pHydroEdgeSelSet = pHydroEdgeFeatureSelection.SelectionSet
            nHydroEdgeSelCount = pHydroEdgeSelSet.Count
            pHydroEdgeSelSet.Search(Nothing, False, hydroEdgeFeatureCurse)
            pEdgeFeature = hydroEdgeFeatureCurse.NextFeature
            Dim selectionField As String 'HydroEdge/HydroJunction
            selectionField = pHEPDataEntryNode.attributes.getNamedItem("Selection").text
            ' Selection is "None", "HydroJunction" or "HydroEdge". Any other value passes these
            ' checks with pFeature left Nothing.
            If StrComp(selectionField, "None", CompareMethod.Text) <> 0 Then
                If m_map.SelectionCount = 0 Then
                    msgReturn = "Please select a feature from " & selectionField & " and try again!"
                    Return 20003
                Else
                    If StrComp(selectionField, "HydroJunction", CompareMethod.Text) = 0 Then
                        If nHydroJunctionSelCount = 0 Then
                            msgReturn = "Please select a HydroJunction feature and try again!"
                            Return 20003
                        End If
                        If nHydroJunctionSelCount > 1 Then
                            msgReturn = "Please select only one feature from " & selectionField & " and try again!"
                            Return 20003
                        End If

                        pFeature = pJunctionFeature
                    End If
                    If StrComp(selectionField, "HydroEdge", CompareMethod.Text) = 0 Then
                        If nHydroEdgeSelCount = 0 Then
                            msgReturn = "Please select a HydroEdge feature and try again!"
                            Return 20003
                        End If
                        If nHydroEdgeSelCount > 1 Then
                            msgReturn = "Please select only one feature from " & selectionField & " and try again!"
                            Return 20003
                        End If
                        pFeature = pEdgeFeature
                    End If
                End If
            End If

            'If the cboHEP.text is PIPE or BARREL and m_clickCount <> 0, a line has already been created.  We want to reset the status bar to prevent future clicks
            'This increment happens both for the initial placment of a click and successive clicks.  So for PIPE or BARREL, every other click will be with a m_clickcount
            'of zero
            m_clickCount += 1

            'now just use the GENERAL_POINTS or the HYDRAULIC_ELEMENT_POINT depending on which one is used

            If ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text.StartsWith("GENERAL") Then
                apLayer = HEPApLayers.GetApLayerByTagName("GENERAL_POINTS")
            Else
                apLayer = HEPApLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            End If
            apFields = apLayer.Fields



            'get elevation from the DEM
            Dim tmp_string As String
            Dim elev As Double
            tmp_string = RasterHelper.GetCellValue(m_point, pRawDEMLayer, errMsg)
            ' A non-numeric cell value leaves the elevation at 0.
            If IsNumeric(tmp_string) Then
                elev = CDbl(tmp_string)
            End If

            'give the user a chance to enter the data, like flow of the junction, etc
            subelement_edit_attributes_form = New frmEditAttributes
            ' The form's settings are members set on the frmEditAttributes type, not on the
            ' instance. They must be set before ShowDialog.
            frmEditAttributes.m_apFields = apFields
            'BUG: Add "-" in between the title & ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            subelement_edit_attributes_form.Text = "Hydraulic Element Point - " & ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            frmEditAttributes.m_map = m_map

            'write the points to a global hash for the line creation
            If m_clickCount Mod 2 = 0 Then
                m_isUpstream = False
                If (m_pointsHash.Contains("ToPoint")) Then
                    m_pointsHash.Remove("ToPoint")
                End If
                m_pointsHash.Add("ToPoint", m_point)
                'Add the subelementIndex value set for the last point since it is the downstream point
                frmEditAttributes.m_subelementIndexCount = frmEditAttributes.m_subelementIndexCount
            Else
                m_isUpstream = True

                m_subElemEditAttributesForm = New frmEditAttributes
                m_pointsHash = New System.Collections.Hashtable 'reset the points hash
                m_pointsHash.Add("FromPoint", m_point)
            End If

            'Determine upstream or downstream
            'for pipe and barrels, its the second click
            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) <> 0 And
                StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) <> 0 Then

                'otherwise set to true to get rid of the steam line
                m_isUpstream = True

            End If


            frmEditAttributes.m_upstream = m_isUpstream

            frmEditAttributes.m_hepApLayer = sourceApLayer
            frmEditAttributes.m_elevation = elev
            frmEditAttributes.m_selectedFeature = pFeature
            frmEditAttributes.m_objectClass = source_class

            'now show the form..when it closes all should be good
            'global access to frmEditAttributes
            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES = subelement_edit_attributes_form
            ' The dialog reports cancel by setting the global FRM_HEP_EDITATTRIBUTES to Nothing.
            ' It does not use a DialogResult.
            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.ShowDialog()
            If ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES Is Nothing Then

                'if running via a line from a pipe, don't increment if click count, since for subsequent
                'clicks this routine is not called
                If m_isUpstream Then m_clickCount -= 1

                ' On cancel, every point still pending in m_deleteStringHEPPoint is deleted,
                ' including the first point of an unfinished pair. The list only gets its closing
                ' parenthesis here, e.g. "(41,42" becomes "OBJECTID IN (41,42)".
                If m_deleteStringHEPPoint <> "" Then 'remove any added features
                    miscUtils.SetupEditSession(source_class)
                    m_deleteStringHEPPoint += ")"
                    Dim queryFilter As IQueryFilter = New QueryFilter
                    queryFilter.WhereClause = source_class.OIDFieldName & " IN " & m_deleteStringHEPPoint
                    Dim pDelTable As ITable
                    pDelTable = CType(source_class, ITable)
                    pDelTable.DeleteSearchedRows(queryFilter)
                    m_deleteStringHEPPoint = ""
                    miscUtils.CleanupEditSession(False)
                End If
                Exit Try
            End If

            m_mousecursor.SetCursor(2)

            'create a point feature on the spatial anchor layer
            '-----------------------------------------------------------------
            If m_uidMgr Is Nothing Then
                'Create a new uid manager.
                m_uidMgr = CreateObject("ApUniqueIDMgr.ApUIDGen")

            End If
            ' This makes sure the unique id tables exist before HYDROIDs are drawn below.
            ApConfig.apProgMgr.CreateUniqueIdTables(pDataset.Workspace, ApConfig.apProgMgr.GetAppConst(ApFramework9.ApProgConstants.apLongConst_DefaultFuncNamespace), ApConfig.apProgMgr.GetAppConst(ApFramework9.ApProgConstants.apLongConst_DefaultFuncNameComponent), "LAYERKEY", "HYDROID", "LAYERNAME", "", "IDNAME")
            Dim pGridRow As DataGridViewRow 'selected item
            Dim xx As Long
            Dim subElemIndex As Long
            Try

                ' Points are written inside an editor session. It is saved on success and
                ' discarded on any exception in this block.
                ApConfig.startEditor(pSourceWorkspace, source_class)

                'assign geometry and store point
                m_snapEnv.SnapPoint(m_point)


                'now set the attributes on this layer
                '-----------------------------------------------------------------
                pSpatialAnchorfeature = source_class.CreateFeature
                If Not pSpatialAnchorfeature.Shape.SpatialReference Is Nothing Then
                    m_point.Project(pSpatialAnchorfeature.Shape.SpatialReference)
                End If
                pSpatialAnchorfeature.Shape = m_point
                pSpatialAnchorfeature.Store()

                ' Each stored point OID is added to the pending list, e.g. "(41" then "(41,42".
                ' The list stays open until a cancel closes and runs it.
                If m_deleteStringHEPPoint = "" Then
                    m_deleteStringHEPPoint = "(" & pSpatialAnchorfeature.OID
                Else
                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & "," & pSpatialAnchorfeature.OID
                End If

                '-----------------------------------------------------------
                Dim sFieldNameSubTypeField As String = proxy.SubtypeFieldName
                'subtypeField Domain testing has been removed from these code lines since the user is supposed to 
                'have as part of the upgrade for this update all the new point type domain definitions into the
                'GDB temporarily in order to bring in the updated definitions from the workspace.... if there 
                'were changes to the type descriptions, the upgrade procedure requires the user to edit them 
                'into the new schema and re-run the upgrade (because there was no way to programtically deal)
                'with new types, because the old types have no historic record on what they meant to costal...
                '---------------------------------------------------------------------------------------------------

                'THIS CODE DID THE DOMAIN LOOP UP BUT USED THE MAIN APFIELD LIST AS OPPOSED TO SUBELEMENT APFIELD LIST
                For Each apField In apFields
                    xx = source_class.FindField(apField.Name)
                    Dim icolumnlen As Integer = -1
                    If xx <> -1 Then
                        If source_class.Fields.Field(xx).Editable Then
                            pGridRow = ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.dgrdFeatures.Rows(subElemIndex)
                            Dim codeObj As Object
                            codeObj = pGridRow.Cells(1).Value
                            If IsDBNull(codeObj) = False Then 'if value is not null
                                ' The literal text "Null" in the grid means leave the field unset.
                                ' A DBNull cell is skipped the same way.
                                If codeObj <> "Null" Then
                                    If StrComp(apField.Name, sFieldNameSubTypeField, CompareMethod.Text) = 0 Then

                                        'removed subtypeField Testing from following decision code block
                                        hepCode = GDBHelper.ReturnSubTypeCode(proxy, CStr(codeObj), errMsg)
                                        If hepCode = -1 Then
                                            codeObj = proxy.DefaultSubtypeCode
                                        Else
                                            codeObj = hepCode
                                        End If
                                    Else
                                        'BUG: Attempt to get the domain CoveredValues from the  ".Fields.Field(xx).Domain" and if unsuccessful attempt to get the 
                                        'CoveredValues from the domain from the subTypes interface else use the point type description domain.
                                        pCodedValueDomain = CType(source_class.Fields.Field(xx).Domain, ICodedValueDomain)
                                        If pCodedValueDomain Is Nothing Then
                                            pCodedValueDomain = CType(proxy.Domain(CInt(hepCode), apField.Name), ICodedValueDomain)
                                        End If
                                        'DEFECT 775: pipe shows as zero ILE in GDB and Annotation
                                        If pCodedValueDomain Is Nothing Then
                                            ' POINT_TYPE_DESC falls back to the point type domain
                                            ' found above. With no domain at all, a string value
                                            ' is trimmed and cut to the column length. For
                                            ' example, 60 characters into a 50-character field
                                            ' keeps the first 50.
                                            If apField.Name = pointTypeDescField.Name Then
                                                pCodedValueDomain = pointTypeDescDomain
                                                If pCodedValueDomain Is Nothing Then
                                                    If source_class.Fields.Field(xx).Type = esriFieldType.esriFieldTypeString Then
                                                        icolumnlen = source_class.Fields.Field(xx).Length
                                                        codeObj = Left$(Trim(codeObj), icolumnlen)
                                                    End If
                                                End If
                                            End If
                                        End If


                                        If Not pCodedValueDomain Is Nothing Then
                                            ' Coded-value domains are filled from the description
                                            ' shown in the grid. This turns the description back
                                            ' into the stored code.
                                            codeObj = GDBHelper.ReturnCodedValueDomainCode(pCodedValueDomain, CStr(codeObj), errMsg)
                                        End If
                                    End If
                                    pSpatialAnchorfeature.Value(xx) = codeObj

                                End If

                            End If

                        End If
                    End If
                    subElemIndex += 1
                Next

                pSpatialAnchorfeature.Store()
                ApConfig.stopEditor(pSourceWorkspace, True, "")
            Catch ex As Exception

                ApConfig.stopEditor(pSourceWorkspace, False, "")
                msgReturn = ex.ToString
                Return 20003
            End Try

            ' The closing point of a pair is the downstream feature, and the opening point is the
            ' upstream one.
            If m_clickCount Mod 2 = 0 Then
                frmEditAttributes.m_dsFeature = pSpatialAnchorfeature
            Else
                frmEditAttributes.m_usFeature = pSpatialAnchorfeature
            End If

            'for weir to be graphically represented at two points, ignore the upstream/downstream issue here and simply set the clickCount to zero
            'this will get past the upstream/downstream test below and ensure each click creates a HEP_line feature,
            'which starts and ends at the clicked point
            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "WEIR", CompareMethod.Text) = 0 Then
                m_clickCount = 0
                m_pointsHash.Item("ToPoint") = m_point
            End If

            'Moved inside the main if condition clicking count is an even number
            'for Piope and Barrels, a new HEP_Line is created for every pair of click joining the upstream and the downstream invert points
            'for all other HEPS, every new HEP_Line starts at the previous point and extends to the current point
            If m_clickCount Mod 2 = 0 Then
                'now create a HEP_LINE, just for graphic reasons...begin and end points are the hepsamplelocs we are going through...
                '--------------------------------------------------------------
                Dim hepLineName As String
                Dim pSnappedLine As IFeature
                ' "None" means this HEP type gets no HEP_LINE. The line runs from the pair's
                ' FromPoint to its ToPoint.
                hepLineName = pHEPDataEntryNode.attributes.getNamedItem("HEPLine").text
                If StrComp(hepLineName, "None", CompareMethod.Text) <> 0 Then 'if database table exists and the ApLayers has a layer of that name

                    'Create the new feature and assign the proper geometry using the reprojection
                    miscUtils.SetupEditSession(hepLineFeatureClass)
                    'assign geometry and store point
                    Dim hepGraphicLine As IPolyline
                    hepGraphicLine = New PolylineClass

                    hepGraphicLine.FromPoint = m_pointsHash.Item("FromPoint")
                    hepGraphicLine.ToPoint = m_pointsHash.Item("ToPoint")

                    pSnappedLine = hepLineFeatureClass.CreateFeature
                    pSnappedLine.Shape = hepGraphicLine
                    pSnappedLine.Store()

                    'Changing this to only store the HEP_LINE feature identifier and not a simple count
                    If m_deleteStringHEPLine = "" Then
                        m_deleteStringHEPLine = "(" & pSnappedLine.OID
                    Else
                        m_deleteStringHEPLine = m_deleteStringHEPLine & "," & pSnappedLine.OID
                    End If

                    miscUtils.CleanupEditSession(False)

                    'now tag the featureID on subelementId field
                    '--------------------------------------------------------------
                    frmEditAttributes.m_hepLineFeature = pSnappedLine

                End If

                ' The subelement row is stored with a new HYDROID before its dialog opens. That
                ' gives the dialog a HYDROID to show and a row to delete on cancel.
                If Not hepPointTable Is Nothing Then
                    'Create a row in subelement table as well
                    miscUtils.SetupEditSession(CType(hepPointTable, IClass))
                    Dim hepRawDEMRow As IRow

                    hepRawDEMRow = hepPointTable.CreateRow

                    If Not (m_uidMgr Is Nothing) Then
                        Dim hydroIDArray() As Double
                        ' Unique IDs are drawn under the HEP point dataset's name. The tables that
                        ' back them are created in advance by CreateUniqueIdTables above.
                        m_uidMgr.GetUniqueIDs(pDataset.Name, CType(source_class, ITable), 1, hydroIDArray, "HYDROID", "", "")
                        'get hydroid table, field index
                        xx = hepPointTable.FindField("HYDROID")
                        If xx <> -1 Then
                            hepRawDEMRow.Value(xx) = hydroIDArray(0)
                            hepRawDEMRow.Store()
                        End If
                    End If

                    miscUtils.CleanupEditSession(False)

                    'now set edit attributes info
                    'fillup the attributes form for this set
                    'add feature to the map
                    '------------------------------------------
                    apFields = hepAPLayer.Fields
                    frmEditAttributes.m_apFields = apFields
                    frmEditAttributes.m_map = m_map
                    frmEditAttributes.m_hepApLayer = sourceApLayer
                    m_subElemEditAttributesForm.Text = "SubElement Table - " _
                                                            & ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
                    frmEditAttributes.m_objectClass = hepPointTable
                    Dim hepAPField As ApFramework9.ApField
                    Dim oHydroID As Object
                    hepAPField = apFields.GetApFieldByTagName("HYDROID")
                    xx = hepPointTable.FindField(hepAPField.Name)
                    If (xx <> -1) Then
                        ' The HYDROID read back here is later written as SUBELEMENTID on the line
                        ' and on matching points.
                        oHydroID = hepRawDEMRow.Value(xx)
                        If Not IsDBNull(oHydroID) Then
                            frmEditAttributes.m_hydroID = oHydroID
                        End If
                    End If

                    'now show the form..when it closes all should be good
                    'Added the global variable to make the form accessable to other routines
                    ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES = m_subElemEditAttributesForm
                    ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.ShowDialog()
                    ' Cancelling the subelement dialog removes this row and every pending line and
                    ' point. The lists are then emptied, so the whole pair must be digitised
                    ' again.
                    If ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES Is Nothing Then
                        'if the form was terminated then remove any feature data from the subelement and hepLine layers for the current
                        'iteration of CreateHepWk if they were added (if a previous iteration added them and they should remain)

                        If Not hepRawDEMRow Is Nothing Then
                            hepRawDEMRow.Delete()
                        End If

                        If m_deleteStringHEPLine <> "" Then 'remove any added features to HPE_Line
                            m_deleteStringHEPLine += ")"
                            Dim pDelTable As ITable
                            Dim queryFilter As IQueryFilter = New QueryFilter
                            queryFilter.WhereClause = hepLineFeatureClass.OIDFieldName & " IN " & m_deleteStringHEPLine
                            pDelTable = CType(hepLineFeatureClass, ITable)
                            miscUtils.SetupEditSession(hepLineFeatureClass)
                            pDelTable.DeleteSearchedRows(queryFilter)
                            miscUtils.CleanupEditSession(False)
                        End If

                        '-----------------------------
                        If m_deleteStringHEPPoint <> "" Then 'remove any added features to the HEP point layer
                            m_deleteStringHEPPoint += ")"
                            Dim pDelTable As ITable
                            Dim queryFilter As IQueryFilter = New QueryFilter
                            queryFilter.WhereClause = source_class.OIDFieldName & " IN " & m_deleteStringHEPPoint
                            pDelTable = CType(source_class, ITable)
                            miscUtils.SetupEditSession(source_class)
                            pDelTable.DeleteSearchedRows(queryFilter)
                            miscUtils.CleanupEditSession(False)
                        End If
                        '-----------------------------
                        m_deleteStringHEPPoint = ""
                        m_deleteStringHEPLine = ""
                        Exit Try
                    End If

                    ' This uses the same positional row-to-field rule as the point loop. The
                    ' domain comes from the table field first, then from the ApField's DomainName
                    ' in the source workspace.
                    miscUtils.SetupEditSession(CType(hepPointTable, IClass))

                    subElemIndex = 0
                    For Each apField In apFields
                        '..........just as before .... provide for set data capability
                        xx = hepPointTable.FindField(apField.Name)
                        If xx <> -1 Then
                            If hepPointTable.Fields.Field(xx).Editable Then
                                pGridRow = ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.dgrdFeatures.Rows(subElemIndex)
                                Dim codeObj As Object
                                codeObj = pGridRow.Cells(1).Value
                                If IsDBNull(codeObj) = False Then
                                    pCodedValueDomain = CType(hepPointTable.Fields.Field(xx).Domain, ICodedValueDomain)
                                    If Not pCodedValueDomain Is Nothing Then
                                        codeObj = GDBHelper.ReturnCodedValueDomainCode(pCodedValueDomain, CStr(codeObj), errMsg)
                                    Else
                                        If apField.DomainName <> "" Then
                                            pWorkspaceDomains = pSourceWorkspace
                                            pCodedValueDomain = CType(pWorkspaceDomains.DomainByName(apField.DomainName), ICodedValueDomain)
                                            If Not pCodedValueDomain Is Nothing Then
                                                codeObj = GDBHelper.ReturnCodedValueDomainCode(pCodedValueDomain, CStr(codeObj), errMsg)
                                            End If
                                        End If

                                    End If

                                    '2011.07.09 DEFECT
                                    If codeObj <> "Null" Then
                                        hepRawDEMRow.Value(xx) = codeObj
                                    End If
                                End If
                            End If
                        End If

                        subElemIndex += 1


                    Next


                    'normally this default method sets attribute field to an empty string, but
                    'this should be simpler for simple info tables....this should be considered
                    'if weirdness ensues..
                    '-----------------------------------------------------------------
                    hepRawDEMRow.Store()
                    miscUtils.CleanupEditSession(False)

                    'assign the SUBELEMENTID to the HEP_LINE feature for the record.
                    '---------------------------------------------------
                    miscUtils.SetupEditSession(hepLineFeatureClass)


                    ' pSnappedLine stays Nothing when the HEPLine attribute is "None", and then no
                    ' line gets the id.
                    If Not pSnappedLine Is Nothing Then
                        'assign the subelement id to the line object as well
                        xx = pSnappedLine.Class.FindField("SUBELEMENTID")
                        If xx <> -1 Then
                            pSnappedLine.Value(xx) = oHydroID
                            pSnappedLine.Store()
                        End If
                    End If


                    miscUtils.CleanupEditSession(False)

                    'start a new 'steam bed' line at a new location
                    'this pointer is going to need to be tied into the subelement id ultimately...
                    m_deleteStringHEPLine = ""
                    m_deleteStringHEPPoint = ""


                    'now tag the matching HEP points with the subelement id
                    '------------------------------------------------------------
                    xx = hepPointTable.FindField(hydroCodeField.Name)
                    Dim oHydroCode As Object
                    oHydroCode = hepRawDEMRow.Value(xx)
                    Dim oSubElementIndexCount As Object
                    xx = hepPointTable.FindField(subelemIndexCntField.Name)
                    oSubElementIndexCount = hepRawDEMRow.Value(xx)

                    miscUtils.SetupEditSession(source_class)
                    If Not IsDBNull(oHydroCode) And Not IsDBNull(oSubElementIndexCount) Then
                        Dim whereClause As String = hydroCodeField.Name & " = '" & Replace(oHydroCode & "", "'", "''") & "' AND " & subelemIndexCntField.Name & " = " & oSubElementIndexCount
                        Dim queryfilter As IQueryFilter = New QueryFilter
                        queryfilter.WhereClause = whereClause
                        Dim spatialFeature As IFeature
                        cfeatureCursor = source_class.Search(queryfilter, False)
                        spatialFeature = cfeatureCursor.NextFeature
                        While Not spatialFeature Is Nothing
                            ' SubelementIdField.index is valid only because UpdateFieldsIndex ran
                            ' against source_class at the start.
                            spatialFeature.Value(SubelementIdField.index) = oHydroID
                            spatialFeature.Store()
                            spatialFeature = cfeatureCursor.NextFeature
                        End While
                        If Not (cfeatureCursor Is Nothing) Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(cfeatureCursor)
                            cfeatureCursor = Nothing
                        End If
                    End If 'If Not IsDBNull(oHydroCode) And Not IsDBNull(oSubElementIndexCount) Then
                    miscUtils.CleanupEditSession(False)

                End If 'Not hepPointTable Is Nothing Then

                'Release the form
                If Not (m_subElemEditAttributesForm Is Nothing) Then
                    m_subElemEditAttributesForm.Dispose()
                    m_subElemEditAttributesForm = Nothing
                End If

            End If


        Catch ex As Exception
            miscUtils.CleanupEditSession(True)
            msgReturn = ex.ToString
            Return 20003

        Finally
            ' The COM objects gathered in this call are released here on every exit path.
            m_activeview.Refresh()
            If Not hydroJunctionFeaturecurse Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(hydroJunctionFeaturecurse)
                hydroJunctionFeaturecurse = Nothing
            End If
            If Not cfeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(cfeatureCursor)
                cfeatureCursor = Nothing
            End If
            If Not hydroEdgeFeatureCurse Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(hydroEdgeFeatureCurse)
                hydroEdgeFeatureCurse = Nothing
            End If
            If Not pDefWorkspace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pDefWorkspace)
                pDefWorkspace = Nothing
            End If
            If Not pSourceWorkspace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pSourceWorkspace)
                pSourceWorkspace = Nothing
            End If
            If Not pCodedValueDomain Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCodedValueDomain)
                pCodedValueDomain = Nothing
            End If
            If Not pWorkspaceDomains Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceDomains)
                pWorkspaceDomains = Nothing
            End If
            If Not subelement_edit_attributes_form Is Nothing Then
                subelement_edit_attributes_form.Dispose()
                subelement_edit_attributes_form = Nothing
            End If
            ' The selection set saved at the start is reassigned only when exactly one feature was
            ' selected. That single-feature selection is what the Selection rule asks for on the
            ' next click.
            If nHydroJunctionSelCount = 1 Then
                m_ApConfigLANVANEX.ReAssignSelectionSet(m_map, hydroJunctionLayer, pHydroJunctionSelSet)
                m_activeview.Refresh()
            End If
            If nHydroEdgeSelCount = 1 Then
                m_ApConfigLANVANEX.ReAssignSelectionSet(m_map, hydroEdgeLayer, pHydroEdgeSelSet)
                m_activeview.Refresh()
            End If
        End Try
    End Function
End Class

' An ArcMap command that exports the one selected feature of a configured key layer into a new
' output, along with the rows that lookup fields link to it. It writes either shapefiles in a
' folder or a new .mdb workspace. OnCreate captures the application and builds the help topic.
' OnClick makes the user pick an export type and loads that type's layer tree into m_ApLayers.
' ExportDataWp flattens the tree into an input collection, resolves it through the framework and
' calls ExportDataWk. ExportDataWk asks for the output settings and copies the key feature, its
' lookups and their targets, three levels deep.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Utility.CATIDs
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ApFramework9
Imports MSXML2

<ComClass(AHExportData.ClassId, AHExportData.InterfaceId, AHExportData.EventsId)> _
Public Class AHExportData
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    ''' <summary>
    ''' Layer tree of the export type chosen in OnClick. ExportDataWp and ExportDataWk both read it,
    ''' so OnClick must set it before either one runs.
    ''' </summary>
    Private m_ApLayers As ApLayers
    ''' <summary>
    ''' TagName of the chosen ApExport node. It starts as the config's ActiveNode attribute, which
    ''' preselects the dialog. It is then replaced by the user's choice and placed in the XPath that
    ''' finds the layers.
    ''' </summary>
    Private m_activeexportnode As String

#Region "COM GUIDs"
    'Traverse the ApLayers structure to create the export db
    'Leave the ClassId, InterfaceId, and EventsId GUIDs unchanged, as the GUIDs define the component.
    Public Const ClassId As String = "3e90644e-445c-4895-9f33-2cf2a609fdd4"
    Public Const InterfaceId As String = "fcfcb561-30a8-49bc-aa8f-a3d2dc9a3647"
    Public Const EventsId As String = "145a96e9-10cd-4a1e-bec7-111dcfcae9b5"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigImpact As ApConfigImpact
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass
    Private m_helpTopic As String
    Private m_activenode As String


#Region "ApAddin registration"
    ''' <summary>
    ''' COM registration hooks. They add the class to ArcMap's command category so it can be placed
    ''' on a toolbar.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        MyBase.New()


        ']----------------------------------------------------------------
        'Generic Command
        ']----------------------------------------------------------------

        ' Set the properties of the Command

        Try
            m_caption = "Export Data"  'localizable text
            m_category = "ImpactAnalysis" 'localizable text
            m_message = "Export Data" 'localizable text
            m_toolTip = "Export Data" 'localizable text

            m_name = "Export Data" 'unique id, non-localizable (Used as button name)

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub


    ''' <summary>
    ''' The hook is stored only when it is an IMxApplication. If it is not, m_app stays Nothing and
    ''' OnClick fails on its first use.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "Export Data"
                ' The caption is a fallback only when the topic literal is blank. With "Export
                ' Data", the next line gives "::/ARCHYDRO_rtf/Export_Data".
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 256 'item # of Table of Contents

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try

    End Sub

    ''' <summary>
    ''' Gathers the export type and its layer tree, then hands off to ExportDataWp. Every early exit
    ''' leaves m_ApLayers unchanged.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            ' Make sure all other docs are saved
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip, False) Then Exit Sub
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursor
            Dim configNode As IXMLDOMNode
            ' Reads the ApExports node under the ExportData function parameters. It lists the
            ' export types the selection dialog offers.
            configNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, _
                                               "ExportData", _
                                               "ApExports", "")
            If configNode Is Nothing Then
                MsgBox("ExportData node not defined under ApFunctions!")
                Exit Sub
            Else

                m_activeexportnode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(configNode, "ActiveNode", Nothing)

                Dim frmExportData As frmSelectDataExport = New frmSelectDataExport(configNode, m_activeexportnode)
                frmExportData.ShowDialog()

                If frmExportData Is Nothing Then Exit Sub

                ' A cancelled dialog is disposed before returning, so nothing is exported.
                If frmExportData.bCancel Then
                    frmExportData.Dispose()
                    frmExportData = Nothing
                    Exit Sub
                End If

                ' The combo's selected item is the TagName used in the XPath. For example, "Flood"
                ' gives "ApExports/ApExport[@TagName='Flood']/ApLayers".
                m_activeexportnode = frmExportData.cboExportType.SelectedItem
                frmExportData.Dispose()
                Dim layersNode As IXMLDOMNode
                layersNode = ApConfig.apProgMgr.GetFunctionParamNode( _
                   ApConfig.configNodeName, "ExportData", "ApExports/ApExport[@TagName='" & m_activeexportnode & "']/ApLayers", "")

                If Not layersNode Is Nothing Then
                    ' Builds the ApLayers keyed by each layer's TagName. ExportDataWp and
                    ' ExportDataWk later look layers up by that key.
                    m_ApLayers = ApConfig.apProgMgr.GetApLayers(layersNode, "TagName")
                Else
                    MsgBox("ExportData node not defined under ApFunctions!")
                    Exit Sub
                End If

            End If

            ' A silent value of 0 lets ExportDataWp show the completion message.
            ExportDataWp(0)

        Catch ex As Exception
            ' StrComp returns nonzero when the texts differ. So the box is shown unless the
            ' message is exactly the ApCancel code, which makes cancellation quiet.
            If StrComp(ex.Message, CStr(ApErrorCode.ApCancel), CompareMethod.Text) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Always enabled. The checks for a saved document, the framework and a single selection all
    ''' happen after the click.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds the input layer set, validates it through the framework and runs ExportDataWk. A
    ''' silent value of 0 shows the result text in a message box.
    ''' </summary>
    Private Sub ExportDataWp(ByVal silent As Integer)

        Try
            If ApConfig.apProgMgr Is Nothing Then

                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub

            End If

            'Prepare the layer collection for the ApFunction
            'Select the layers as input
            Dim pLayer As ApLayer
            Dim apFld As ApField
            Dim lkpLayer As ApLayer
            Dim lkpFld As ApField
            Dim tgtLayer As ApLayer
            Dim inputLayers As ApLayers
            ' Flattens the tree three levels deep: root layers, then layers linked from their
            ' fields, then layers linked from those lookup layers' fields. Each one is flagged
            ' ForInput and keyed by TagName. This matches the three levels ExportDataWk walks,
            ' which finds the resolved layers here by TagName.
            inputLayers = New ApLayers
            For Each pLayer In m_ApLayers
                pLayer.ForInput = True
                inputLayers.Add(pLayer, pLayer.TagName)
                For Each apFld In pLayer.Fields
                    If Not apFld.ApLayers Is Nothing Then
                        For Each lkpLayer In apFld.ApLayers
                            lkpLayer.ForInput = True
                            inputLayers.Add(lkpLayer, lkpLayer.TagName)
                            For Each lkpFld In lkpLayer.Fields
                                If Not lkpFld.ApLayers Is Nothing Then
                                    'set ForInput=True for Target ApLayer
                                    For Each tgtLayer In lkpFld.ApLayers
                                        tgtLayer.ForInput = True
                                        inputLayers.Add(tgtLayer, tgtLayer.TagName)
                                    Next 'tgtLayer
                                End If '(lkpFld.ApLayers Is Nothing)
                            Next 'lkpFld
                        Next 'lkpLayer
                    End If '(apFld.ApLayers Is Nothing)
                Next 'apFld
            Next 'pLayer

            ' Settings passed along with the layers, each keyed by a framework resource string:
            ' title, help file path, help topic, a verify flag of 1, the map name and the config
            ' node name.
            Dim pDC As dCollection
            pDC = New dCollection
            pDC.Add(Me.Caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            pDC.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            pDC.Add(Me.m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            pDC.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            pDC.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            pDC.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            ' The result holds the resolved layers under key "0" and an ApError under key "1", as
            ' read below. A Nothing result means the call failed outright.
            pDC = ApConfig.apProgMgr.GetApLayersByCollection(inputLayers, pDC)

            Dim strMsg As String
            Dim ex As ApplicationException
            If pDC Is Nothing Then
                strMsg = "Problem with input themes.  Operation cancelled!"
                ex = New ApplicationException(strMsg)
                Throw ex
            End If
            Dim apErr As ApError
            inputLayers = pDC.GetValue(CStr(0))
            ' With no resolved layers, an ApError of ApCancel ends the command quietly. Any other
            ' error is thrown with its text prefixed, and the Catch shows it.
            If inputLayers Is Nothing Then
                apErr = pDC.GetValue(CStr(1))
                If Not apErr Is Nothing Then
                    strMsg = "Problem with input themes.  Operation cancelled!"
                    If Not (apErr.Number = ApErrorCode.ApCancel) Then
                        strMsg = apErr.toString & " " & strMsg
                        ex = New ApplicationException(strMsg)
                        Throw ex
                    Else
                        Exit Sub
                    End If

                End If
            Else

                ' Resolution can succeed yet match no layers. That is still treated as a failure.
                If inputLayers.Count = 0 Then
                    strMsg = "Problem with input layers,Operation cancelled!"
                    'Problem in input layers vs function requirements
                    ex = New ApplicationException(strMsg)
                    Throw ex
                End If

                'Now execute the function
                Dim strSuccess As String = ExportDataWk(inputLayers, Caption)

                ' ExportDataWk returns "" or Nothing on paths that already showed their own
                ' message. VB treats Nothing as equal to "", so no second box appears.
                If strSuccess <> "" AndAlso silent = 0 Then
                    MsgBox(strSuccess, MsgBoxStyle.Information, Caption)
                End If
            End If

        Catch ex As Exception
            ' Every failure in this routine is shown and swallowed, so OnClick's handler is not
            ' reached from here.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ComputePointParameterWp")
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Exports the single selected feature of the key layer, then walks its lookup fields. The
    ''' input apLayers holds the resolved layers, while m_ApLayers holds the definition tree. It
    ''' returns a text for the caller to show: a success message, the exception text, or ""/Nothing
    ''' when a message was already shown.
    ''' </summary>
    Public Function ExportDataWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim appOwns As Boolean
        Dim lKeyFld As ApField
        Dim lKeyCodeFld As String
        Dim uniqueIDHash As Hashtable
        Dim lyrApFeat As ApLayer
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatClass As IFeatureClass
        Dim pFeatCursor As IFeatureCursor
        Dim indxKeyFld As Integer
        Dim uniqueKey As String
        Dim pTargetClass As IFeatureClass
        Dim pTargetClass2 As IFeatureClass
        Dim pTargetClassTbl As ITable
        Dim ptblLayer As ITable
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim lCount As Long
        Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim fld1 As ApField
        Dim uniqueid1 As String
        Dim appOwnsSelection As Boolean
        Dim pWorkspaceEd As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit
        Dim pDataset As IDataset
        Dim pdbSpace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pFeatCursor1 As IFeatureCursor
        Dim pTableCursor1 As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pFeatCursor2 As IFeatureCursor

        Try
            Dim layer1 As ApLayer
            ' The key layer is the single root layer of m_ApLayers. Its TagName then selects the
            ' matching resolved layer, which carries the live layer object.
            If m_ApLayers.Count = 1 Then
                For Each layer1 In m_ApLayers
                    uniqueid1 = layer1.TagName
                Next
            End If
            'layer is of the layer that will be selected in the user interface according to the name saved in the XML file
            Dim layer As ApLayer
            layer = apLayers.GetApLayerByTagName(uniqueid1)

            pFeatLayer = layer.pLayer
            pFeatClass = pFeatLayer.FeatureClass

            ' Fills each ApField's index from the feature class schema. Later code reads field
            ' values through ApField.index.
            layer.Fields.UpdateFieldsIndex(pFeatClass)  'find indexes of the fields in the table
            Dim pGeodataset As IGeoDataset


            'get the key layer index for getting its feature layer ID
            lKeyFld = layer.Fields.GetApFieldByTagName("NAME")
            pGeodataset = pFeatClass

            If lKeyFld Is Nothing Then
                lKeyCodeFld = pFeatClass.FindField("NAME")
            Else
                lKeyCodeFld = lKeyFld.index
            End If

            If CDbl(lKeyCodeFld) < 0 Then
                MsgBox("Name field not found in key layer " & layer.Name & ".", , m_caption)
                Exit Function
            End If

            Dim strMsg As String
            ' A non-empty return means the selection could not be read. On success it also outputs
            ' a cursor, the count, the current selection set and whether the application owns the
            ' selection.
            strMsg = m_apConfigImpact.GetSelectionFeatureLayer(pFeatLayer, pFeatCursor, lCount, pSelSet, appOwnsSelection)
            If strMsg <> "" Then
                ExportDataWk = "Could not get the selection set for " & layer.Name & "."
                Exit Function
            End If

            ' Exactly one feature is required, because its NAME value names the output and its
            ' field values drive every lookup query.
            If lCount <> 1 Then
                MsgBox("You must select one and only one feature to process from " & layer.Name & "." _
                & vbCrLf & "Please select one feature and rerun the function.", , m_caption)
                ExportDataWk = ""
                Exit Function
            End If

            Dim frmExportData As New frmExportData

            Dim dirExportData As String
            dirExportData = ""
            ' The last ExportDir and OutputType are read from the config to preset the form. Only
            ' 0 (shapefiles) or 1 (.mdb) is applied to the combo.
            dirExportData = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "ExportData", "ExportDir", "")
            Dim strOutputType As String
            strOutputType = ""
            strOutputType = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "ExportData", "OutputType", "")
            If IsNumeric(strOutputType) Then
                If CInt(strOutputType) = 0 Or CInt(strOutputType) = 1 Then frmExportData.cboExportType.SelectedIndex = CInt(strOutputType)
            End If

            frmExportData.txtOutputPath.Text = dirExportData
            ' The output spatial reference defaults to the key layer's. The user may change it on
            ' the form, and the form's value is used for every copy.
            frmExportData.m_SpatialRef = pGeodataset.SpatialReference
            If Not pGeodataset.SpatialReference Is Nothing Then
                frmExportData.txtSpatialRef.Text = pGeodataset.SpatialReference.Name
            End If

            frmExportData.ShowDialog()

            If frmExportData Is Nothing Then Exit Function

            If frmExportData.bCancel Then frmExportData.Dispose() : Exit Function

            dirExportData = frmExportData.txtOutputPath.Text
            ' The chosen folder and type are written back so the next run starts with them.
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "ExportData", "ExportDir", dirExportData, "")

            Dim spatialRef As ISpatialReference
            spatialRef = frmExportData.m_SpatialRef


            Dim intExportType As Integer
            intExportType = frmExportData.cboExportType.SelectedIndex
            frmExportData.Dispose()
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "ExportData", "OutputType", CStr(intExportType), "")

            pDataset = pFeatClass
            pWorkspace = pDataset.Workspace

            'get data about the key layer
            Dim uniqueid As Long
            uniqueid = 0
            Dim pFeature As IFeature
            ' The selection cursor yields the one selected feature. Its NAME value becomes
            ' uniqueKey. A null NAME leaves uniqueKey unset, so the output name begins with the
            ' underscore.
            pFeature = pFeatCursor.NextFeature
            If Not pFeature Is Nothing Then
                If Not (IsDBNull(pFeature.Value(lKeyCodeFld))) Then
                    uniqueKey = pFeature.Value(lKeyCodeFld)
                End If
            Else
                MsgBox("No selected feature found in feature class " & pFeatClass.AliasName & ".", , m_caption)
                Exit Function

            End If
            Dim today As Date, includeTime As Boolean, Yrs As Integer, Mths As Integer, days As Integer, hrs As Integer, _
            mins As Integer, secs As Integer, strDateTime As String

            '#####################################################
            'Prepare data using feature get ready for traversing
            '#####################################################

            'Modify the file name to add time and date to the file name
            'include date and time in the file name
            today = Now
            includeTime = True
            strDateTime = ApConfigImpact.getReportDateTimeAsString(today, includeTime, Yrs, Mths, days, hrs, mins, secs)
            ' With NAME "Basin7" and a date-time string S, uniqueKey becomes "Basin7_S". The .mdb
            ' is then "Basin7_S.mdb", and the shapefile prefix is "Basin7_S_".
            uniqueKey = uniqueKey & "_" & strDateTime

            ' Type 0 opens a shapefile workspace on the export folder. Any other value creates a
            ' new .mdb named after uniqueKey in that folder.
            If intExportType = 0 Then
                pdbSpace = ApConfigImpact.CreateShapeWorkspace(dirExportData)
            Else
                pdbSpace = ApConfig.apUtilsGen.CreateMDBWorkSpace(uniqueKey & ".mdb", appOwns, dirExportData)
                pWorkspaceEd = pdbSpace

            End If

            'create targets for features and tables in the export DB
            'ATTENTION: the targets are created using "CopyFeatureClass" function
            '           which does not deal with domains or lookup tables
            Dim pTargetFClass As IFeatureClass
            ' Creates the target for the key feature class. Only the shapefile copy receives
            ' uniqueIDHash; for .mdb output it is set to Nothing, so CopyRow2Table gets Nothing
            ' too.
            If intExportType = 0 Then
                pTargetFClass = ApConfigImpact.CopyFeatureClass2ShapeFile(pFeatClass, pdbSpace, appOwns, uniqueIDHash, Nothing, fld1, "Shape", uniqueKey & "_", "", spatialRef)
            Else
                pTargetFClass = ApConfigImpact.CopyFeatureClassRoot(pFeatClass, pdbSpace, appOwns, Nothing, fld1, Nothing, spatialRef)
                uniqueIDHash = Nothing
            End If

            'free pfeatCursor
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            'Prepare to loop through the layers by copying the first layer
            appOwns = ApConfigImpact.CopyRow2Table(pTargetFClass, pFeature, fld1, uniqueIDHash)

            Dim lyrFeat As ApLayer

            'traverse layer's fields if the field has layers go to that layer else skip the field
            lyrFeat = m_ApLayers.GetApLayerByTagName(uniqueid1)
            Dim fld As ApField
            ' Walks the definition's fields. indxKeyFld comes from the resolved layer, whose
            ' indexes were filled above. A field missing there makes .index throw, and the Catch
            ' turns that into the returned text.
            For Each fld In lyrFeat.Fields

                Dim lyrLookup As ApLayer
                Dim lyrLookupDef As ApLayer
                indxKeyFld = layer.Fields.GetApFieldByTagName(fld.TagName).index

                'get the corresponding lookup layer
                ' This adds other tables linked to fields
                If Not fld.ApLayers Is Nothing Then
                    ' For each lookup layer linked from the field, a target is created from the
                    ' resolved layer's feature class. This happens even if no rows match.
                    For Each lyrLookup In fld.ApLayers

                        lyrLookupDef = fld.ApLayers.GetApLayerByTagName(lyrLookup.TagName)
                        'get the feature layer of the lookup layer
                        Dim pFeatLayer1 As IFeatureLayer
                        pFeatLayer1 = apLayers.GetApLayerByTagName(lyrLookup.TagName).pLayer

                        If Not pFeatLayer1 Is Nothing Then
                            Dim pFeatClass1 As IFeatureClass
                            pFeatClass1 = pFeatLayer1.FeatureClass
                            If intExportType = 0 Then
                                pTargetClass = ApConfigImpact.CopyFeatureClass2ShapeFile(pFeatClass1, pdbSpace, appOwns, uniqueIDHash, Nothing, fld1, "Shape", uniqueKey & "_", "", spatialRef)
                            Else
                                pTargetClass = ApConfigImpact.CopyFeatureClassRoot(pFeatClass1, pdbSpace, appOwns, Nothing, fld1, Nothing, spatialRef)
                                uniqueIDHash = Nothing
                            End If

                            'look for the field in lyrLookup
                            Dim lkpFldTo As ApField
                            ' The lookup field tagged TOFIELD is matched against the key feature's
                            ' value. For column BASIN_ID and value 12 the filter is "BASIN_ID=12";
                            ' a null value gives "BASIN_ID is Null". The value is placed in the
                            ' clause as-is.
                            lkpFldTo = lyrLookup.Fields.GetApFieldByTagName("TOFIELD")
                            If Not lkpFldTo Is Nothing Then
                                'get the features of the lookup layer matching the value from pFeature
                                Dim pQFilter As IQueryFilter

                                pQFilter = New QueryFilter
                                If Not IsDBNull(pFeature.Value(indxKeyFld)) Then
                                    pQFilter.WhereClause = lkpFldTo.Name & "=" & pFeature.Value(indxKeyFld)
                                Else
                                    pQFilter.WhereClause = lkpFldTo.Name & " is Null"
                                End If

                                Dim pFeature1 As IFeature
                                Dim lkpFld As ApField
                                Dim lyrTarget As ApLayer
                                ' A non-recycling cursor returns a distinct object per feature.
                                ' pFeature1 is still read after the nested searches below run.
                                pFeatCursor1 = pFeatClass1.Search(pQFilter, False)
                                pFeature1 = pFeatCursor1.NextFeature

                                While Not pFeature1 Is Nothing
                                    'get AoI tables
                                    appOwns = ApConfigImpact.CopyRow2Table(pTargetClass, pFeature1, fld1, uniqueIDHash)

                                    'traverse the lookup layer's fields for further linked layers
                                    For Each lkpFld In lyrLookupDef.Fields
                                        If Not lkpFld.ApLayers Is Nothing Then
                                            For Each lyrTarget In lkpFld.ApLayers
                                                Dim pFeatClass2 As IFeatureClass
                                                Dim pFeatLayer2 As IFeatureLayer
                                                pFeatClass2 = Nothing
                                                lyrApFeat = apLayers.GetApLayerByTagName(lyrTarget.TagName)
                                                ' A target with a feature layer is copied as a
                                                ' feature class. Otherwise the ApLayer's pTable is
                                                ' copied as a table, and its field indexes are
                                                ' refreshed with UpdateFieldsIndex2.
                                                pFeatLayer2 = lyrApFeat.pLayer

                                                If Not pFeatLayer2 Is Nothing Then
                                                    pFeatClass2 = pFeatLayer2.FeatureClass
                                                    ptblLayer = pFeatClass2
                                                    lyrApFeat.Fields.UpdateFieldsIndex(pFeatClass2)
                                                    If intExportType = 0 Then
                                                        pTargetClass2 = ApConfigImpact.CopyFeatureClass2ShapeFile(pFeatClass2, pdbSpace, appOwns, uniqueIDHash, Nothing, fld1, "Shape", uniqueKey & "_", "", spatialRef)
                                                    Else
                                                        pTargetClass2 = ApConfigImpact.CopyFeatureClassRoot(pFeatClass2, pdbSpace, appOwns, Nothing, fld1, Nothing, spatialRef)
                                                        uniqueIDHash = Nothing
                                                    End If
                                                Else
                                                    'lyrApFeat has a table layer
                                                    ptblLayer = lyrApFeat.pTable
                                                    lyrApFeat.Fields.UpdateFieldsIndex2(ptblLayer)
                                                    If intExportType = 0 Then
                                                        pTargetClassTbl = ApConfigImpact.CopyTable2ShapeFileWks(ptblLayer, pdbSpace, appOwns, uniqueIDHash, Nothing, fld1, lyrApFeat.Name, uniqueKey, "")
                                                    Else
                                                        pTargetClassTbl = ApConfigImpact.CopyTableRoot(ptblLayer, pdbSpace, appOwns, Nothing, fld1, lyrApFeat.Name)
                                                        uniqueIDHash = Nothing
                                                    End If
                                                End If

                                                If Not ptblLayer Is Nothing Then
                                                    Dim lkpFldTo2 As ApField
                                                    lkpFldTo2 = lyrTarget.Fields.GetApFieldByTagName("TOFIELD")
                                                    If Not lkpFldTo2 Is Nothing Then
                                                        Dim indxLkpFld As Integer
                                                        ' The value to match is read from the current lookup
                                                        ' feature, at the index this field has in the
                                                        ' resolved lookup layer.
                                                        indxLkpFld = apLayers.GetApLayerByTagName(lyrLookup.TagName).Fields.GetApFieldByTagName(lkpFld.TagName).index

                                                        pQFilter = New QueryFilter
                                                        If Not IsDBNull(pFeature1.Value(indxLkpFld)) Then
                                                            pQFilter.WhereClause = lkpFldTo2.Name & "=" & pFeature1.Value(indxLkpFld)
                                                        Else
                                                            pQFilter.WhereClause = lkpFldTo2.Name & " is Null"
                                                        End If
                                                        ' The same filter runs against either the feature
                                                        ' class or the plain table, depending on which
                                                        ' source the target had. Each match is copied into
                                                        ' the target created just above.
                                                        If Not pFeatLayer2 Is Nothing Then
                                                            Dim pFeature2 As IFeature
                                                            pFeatCursor2 = pFeatClass2.Search(pQFilter, False)
                                                            pFeature2 = pFeatCursor2.NextFeature

                                                            While Not pFeature2 Is Nothing
                                                                appOwns = ApConfigImpact.CopyRow2Table(pTargetClass2, pFeature2, fld1, uniqueIDHash)
                                                                pFeature2 = pFeatCursor2.NextFeature
                                                            End While

                                                            'free pFeatCursor2
                                                            If Not pFeatCursor2 Is Nothing Then
                                                                ' Cursors are released after each inner search, so
                                                                ' one is not left open per lookup feature.
                                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor2)
                                                                pFeatCursor2 = Nothing
                                                            End If
                                                        Else
                                                            'Looks for other tables not feature classes
                                                            Dim pRow1 As IRow
                                                            pTableCursor1 = ptblLayer.Search(pQFilter, False)
                                                            pRow1 = pTableCursor1.NextRow

                                                            While Not pRow1 Is Nothing
                                                                appOwns = ApConfigImpact.CopyRow2Table(pTargetClassTbl, pRow1, fld1, uniqueIDHash)
                                                                pRow1 = pTableCursor1.NextRow
                                                            End While
                                                            'free pTableCursor
                                                            If Not pTableCursor1 Is Nothing Then
                                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTableCursor1)
                                                                pTableCursor1 = Nothing
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next

                                    pFeature1 = pFeatCursor1.NextFeature
                                End While

                                'free pFeatCursor1
                                If Not pFeatCursor1 Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor1)
                                    pFeatCursor1 = Nothing
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            ' When appOwnsSelection is False, the saved pSelSet and the key layer are handed back
            ' to ReAssignSelectionSet.
            If Not appOwnsSelection Then
                ' remove original selection sets
                m_apConfigImpact.ReAssignSelectionSet(m_map, pFeatLayer, pSelSet)

            End If

            ExportDataWk = "Export Data successfully completed!"
            Exit Function

        Catch ex As Exception
            ' The full exception text is returned. ExportDataWp shows it in the same box as a
            ' success message.
            ExportDataWk = ex.ToString
            Exit Function
        Finally
            ' The Finally block also runs on every early Exit Function. Cursors already released
            ' were set to Nothing, so they are skipped here.
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            If Not pdbSpace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pdbSpace)
                pdbSpace = Nothing
            End If
            If Not pFeatCursor1 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor1)
                pFeatCursor1 = Nothing
            End If
            If Not pTableCursor1 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTableCursor1)
                pTableCursor1 = Nothing
            End If
            If Not pFeatCursor2 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor2)
                pFeatCursor2 = Nothing
            End If
            If Not pFeatClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatClass)
                pFeatClass = Nothing
            End If

        End Try

    End Function

End Class

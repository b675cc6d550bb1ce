' Shared helpers for an ArcMap extension: name constants for menu captions, feature classes,
' fields, tables, tree-node keys and XML keys, plus routines that use them. Template lookups walk
' an XmlDocument from a config node to its ApLayers and ApFields children and match TagName
' attributes ignoring case. Map helpers open a feature class, raster, TIN or table, look for an
' existing layer or table of the same name, and add and expand a new one only when none is found.
' Other routines build master-dataset XML elements and find the geodatabase named after the open
' map document through ApConfig.apProgMgr. Each routine catches its own exceptions and then yields
' Nothing, False, an empty string or no change, so callers must check results.
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Office.Interop

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Xml
Imports VB = Microsoft.VisualBasic

Partial Public Class ImpactUtilities


#Region "MenuDefinitions"
    ''' <summary>
    ''' Menu captions, compared as text. Several hold the same text, such as "Activate" for master
    ''' datasets, groups and scenarios, "Configure" twice, and "Copy Scenario" for both
    ''' GroupCopyScenario and ScenarioCopy, so those items cannot be told apart by caption alone.
    ''' </summary>
    Public Const MDSNew As String = "New"
    Public Const MDSCopy As String = "Copy"
    Public Const MDSPaste As String = "Paste"
    Public Const MDSDelete As String = "Delete"
    Public Const MDSActivate As String = "Activate"
    Public Const MDSRename As String = "Rename"
    Public Const MDSRefresh As String = "Refresh"
    Public Const MDSMove As String = "Move"
    Public Const MDSConfigure As String = "Configure"
    Public Const ProjectsConfigure As String = "Configure"
    ''' <summary>
    ''' Project-level captions. Their text differs from the MDS ones except for "Configure", which
    ''' both sets use.
    ''' </summary>
    Public Const ProjectsNewProject As String = "New Project"
    Public Const ProjectsNew As String = "New Project Group"
    Public Const ProjectsAdd As String = "Add Project Group"
    Public Const GroupNew As String = "New Group"
    Public Const GroupPaste As String = "Paste Group"
    Public Const ProjectDeleteProject As String = "Delete Project"
    Public Const ProjectRenameProject As String = "Rename Project"
    Public Const GroupActivate As String = "Activate"
    Public Const GroupDelete As String = "Delete Group"
    Public Const GroupRename As String = "Rename Group"

    ''' <summary>
    ''' Scenario actions offered on a group node. GroupCopyScenario has the same text as
    ''' ScenarioCopy below.
    ''' </summary>
    Public Const GroupNewScenario As String = "New Scenario"
    Public Const GroupCopyScenario As String = "Copy Scenario"
    Public Const GroupPasteScenario As String = "Paste Scenario"
    Public Const GroupCopy As String = "Copy Group"

    Public Const ScenarioActivate As String = "Activate"
    Public Const ScenarioDelete As String = "Delete Scenario"
    Public Const ScenarioCopy As String = "Copy Scenario"
    Public Const ScenarioInformation As String = "Information"
    Public Const ScenarioConfigure As String = "Configure Scenario"
    Public Const ScenarioExtent As String = "Set Extent"
    Public Const ScenarioRename As String = "Rename Scenario"

#End Region

#Region "Feature Classes Fields and Tables"


    'ImpactPoint
    Public Shared ImpactPointLayer As String = "ImpactPoint"
    ''' <summary>
    ''' Field names of the ImpactPoint feature class. These are Shared fields, not Const, so any
    ''' code can reassign them at run time, and every later reader then sees the new name.
    ''' </summary>
    Public Shared ImpactPoint_HydroID As String = "HydroID"
    Public Shared ImpactPoint_DrainID As String = "DrainID"
    Public Shared ImpactPoint_Name As String = "Name"
    Public Shared ImpactPoint_Descript As String = "Descript"
    Public Shared ImpactPoint_LATITUDE As String = "LATITUDE"
    Public Shared ImpactPoint_LONGITUDE As String = "LONGITUDE"
    Public Shared ImpactPoint_HUC As String = "HUC"
    Public Shared ImpactPoint_HU_AREA As String = "HU_AREA"
    Public Shared ImpactPoint_HUC_EX As String = "HUC_EX"
    Public Shared ImpactPoint_Projects As String = "Projects"
    Public Shared ImpactPoint_Landuse As String = "Landuse"
    Public Shared ImpactPoint_HU_NAME As String = "HU_NAME"


    'LandUse
    Public Shared LandUseLayer As String = "LandUse"
    ''' <summary>
    ''' LandUse fields. ImpactID holds the value that links a land-use polygon to an impact point.
    ''' </summary>
    Public Shared LandUse_HydroID As String = "HydroID"
    Public Shared LandUse_ImpactID As String = "ImpactID"
    Public Shared LandUse_Landuse As String = "Landuse"
    Public Shared LandUse_LUArea As String = "LUArea"
    Public Shared LandUse_FeatureID As String = "FeatureID"

    Public Shared LandUse_GridCode As String = "GridCode"

    ''' <summary>
    ''' Lookup table that pairs a land-use code (LUCode) with its description (LUDesc).
    ''' </summary>
    Public Shared LanduseLUTTable As String = "LanduseLUT"

    Public Shared LanduseLUT_LUCode As String = "LUCode"
    Public Shared LanduseLUT_LUDesc As String = "LUDesc"

    'Trace
    Public Shared TraceLayer As String = "Trace"
    ''' <summary>
    ''' Trace features carry both an ImpactID and a DrainID, which tie them to the impact point and
    ''' to the drainage feature.
    ''' </summary>
    Public Shared Trace_HydroID As String = "HydroID"
    Public Shared Trace_ImpactID As String = "ImpactID"
    Public Shared Trace_DrainID As String = "DrainID"

    'TracePath table
    Public Shared TracePathTable As String = "TracePath"
    ''' <summary>
    ''' Rows of TracePath are ordered by Sequence within one FeatureID. CumDist and Distance hold
    ''' the running distance and the per-step distance.
    ''' </summary>
    Public Shared TracePath_FeatureID As String = "FeatureID"
    Public Shared TracePath_Sequence As String = "Sequence"
    Public Shared TracePath_ComID As String = "ComID"
    Public Shared TracePath_ReachCode As String = "ReachCode"
    Public Shared TracePath_Name As String = "Name"
    Public Shared TracePath_CumDist As String = "CumDist"
    Public Shared TracePath_Distance As String = "Distance"

    'Watershed
    Public Shared WatershedLayer As String = "Watershed"
    ''' <summary>
    ''' Watershed fields. RELATEDOIDS and DRNAREA are kept in upper case as stored.
    ''' </summary>
    Public Shared Watershed_HydroID As String = "HydroID"
    Public Shared Watershed_DrainID As String = "DrainID"
    Public Shared Watershed_Name As String = "Name"
    Public Shared Watershed_Descript As String = "Descript"
    Public Shared Watershed_GlobalWshd As String = "GlobalWshd"
    Public Shared Watershed_RELATEDOIDS As String = "RELATEDOIDS"
    Public Shared Watershed_DRNAREA As String = "DRNAREA"

    'HUC8 related
    Public Shared HUC8Layer As String = "HUC8"
    ''' <summary>
    ''' HUC8 basin fields. HUC8_HUC names the same column text, "HUC", as ImpactPoint_HUC.
    ''' </summary>
    Public Shared HUC8_AREA As String = "AREA"
    Public Shared HUC8_PERIMETER As String = "PERIMETER"
    Public Shared HUC8_TX_BASINS_ As String = "TX_BASINS_"
    Public Shared HUC8_TX_BASINS1 As String = "TX_BASINS1"
    Public Shared HUC8_HUC As String = "HUC"
    Public Shared HUC8_NAME As String = "NAME"
    Public Shared HUC8_REGION As String = "REGION"
    Public Shared HUC8_SUB_REGION As String = "SUB_REGION"
    Public Shared HUC8_ACCT_UNIT As String = "ACCT_UNIT"
    Public Shared HUC8_CAT_UNIT As String = "CAT_UNIT"
    Public Shared HUC8_HydroID As String = "HydroID"
    Public Shared HUC8_GridID As String = "GridID"

#End Region

    ''' <summary>
    ''' Three dataset layer types, in the order Basin, Reach, Landuse.
    ''' </summary>
    Public Shared LayerTypesDataset() As String = {"Basin", "Reach", "Landuse"}

    Public Shared ErrMsg As String

    Private m_pXMLDoc As XmlDocument


    'treeview node
    Public Shared ImageMDSKey As Integer = 0
    ''' <summary>
    ''' Distinct numbers for each kind of tree node. The root master-dataset node uses 0.
    ''' </summary>
    Public Shared ImageProjectContainerKey As Integer = 5
    Public Shared ImageProjectsKey As Integer = 4
    Public Shared ImageProjectKey As Integer = 1
    Public Shared ImageGroupKey As Integer = 2
    Public Shared ImageScenarioKey As Integer = 3

    'Top Level Keys
    Public Shared MapKey As String = "Map"
    ''' <summary>
    ''' Key names, as strings, for the top-level objects such as the map, application, document and
    ''' tree view.
    ''' </summary>
    Public Shared AppKey As String = "Application"
    Public Shared DocKey As String = "Document"
    Public Shared TreeViewKey As String = "TreeView"
    Public Shared TreeNodeKey As String = "TreeNode"

    ''' <summary>
    ''' Keys for the node that was copied, kept apart by kind (any node, group or scenario) so a
    ''' paste can find its source.
    ''' </summary>
    Public Shared CopyTreeNodeKey As String = "CopyTreeNode"
    Public Shared CopyGroupKey As String = "CopyGroupNode"
    Public Shared CopyScenarioKey As String = "CopyScenarioNode"
    Public Shared XMLDOMNodeKey As String = "XMLDOMNODE"

    Public Shared XMLDocumentKey As String = "XMLDocument"

    'XML template keys
    Public Shared MDSXMLTableKey As String = "MDSXMLTable"

    ''' <summary>
    ''' ProjectDatapathKey and ProjDirKey are separate keys: one for the data path, one for the
    ''' project directory.
    ''' </summary>
    Public Shared ProjectDatapathKey As String = "ProjectDatapath"
    'The key is for the project directory (location)
    Public Shared ProjDirKey As String = "ProjDirKey"

    ''' <summary>
    ''' Attribute names read from tree XML nodes: "path" and "label".
    ''' </summary>
    Public Shared XMLPathAttribKey As String = "path"
    Public Shared XMLLabelAttribKey As String = "label"

    Public Shared TreeNodeCollectionKey As String = "TreeNodeCollection"
    Public Shared AttMenuType As String = "MenuType"

    Public Shared AttOperator As String = "OPERATOR"
    Public Shared AttMethod As String = "METHOD"

    ' master dataset
    Public Shared WAMSCN As String = "WAMSCN"
    ''' <summary>
    ''' Short type codes for master-dataset, project, group and scenario nodes. The "_WAMMDS" suffix
    ''' used by the XML builders below follows the same pattern.
    ''' </summary>
    Public Shared WAMPRJ As String = "WAMPRJ"
    Public Shared WAMPRS As String = "WAMPRS"
    Public Shared WAMGRP As String = "WAMGRP"
    Public Shared WAMMDS As String = "WAMMDS"
    Public Shared WAMPCN As String = "WAMPCN"

    Public Shared MDSLayerVisibleOption As Boolean = False
    Public Shared MDSSymbologyOption As Boolean = False

    Public Shared AEDataPathFunctionName As String = "DataPath"
    Public Shared AEDataPathAttribName As String = "Path"

    ''' <summary>
    ''' Group-layer names that hold basin, reach and land-use layers in the map.
    ''' </summary>
    Public Shared GroupLayerBasin As String = "Basins"
    Public Shared GroupLayerReach As String = "Reaches"
    Public Shared GroupLayerLanduse As String = "LandUses"

    Public Shared MasterDatasetNode As String = "MasterDatasets"
    Public Shared ProjectsNode As String = "Projects"
    Public Shared ConfigGDBAtAppLocation As String = "WAMConfig"

    'used by ConfigureMasterDataset form
    Public Shared MDSTable As String = "MasterDataset"
    ''' <summary>
    ''' Columns of the MasterDataset configuration table. LayerName holds a feature class, raster or
    ''' TIN name, and LayerPath holds its location.
    ''' </summary>
    Public Shared MDSDatasetField As String = "Dataset"
    Public Shared MDSLayerTypeField As String = "LayerType"
    Public Shared MDSLayerPathField As String = "LayerPath"
    Public Shared MDSLayerNameField As String = "LayerName"  'FeatureClass,Raster, or Tin name
    Public Shared MDSDateField As String = "MDSDate"
    Public Shared MDSPriorityField As String = "Priority"
    Public Shared MDSDataLevelField As String = "DataLevel"
    Public Shared MDSNodePathField As String = "NodePath"
    Public Shared MDSRequiredField As String = "Required"

    'used by add master dataset method
    Public Shared MDSXMLTable As String = "MasterDatasetXML"  ' define XML template table name
    ''' <summary>
    ''' The XML template table stores a tree as rows. Each NodeID points to its ParentID, and the
    ''' child's dataset name is kept in the "Dataset" column.
    ''' </summary>
    Public Shared MDSXMLNodeIDField As String = "NodeID"
    Public Shared MDSXMLParentIDField As String = "ParentID"
    Public Shared MDSXMLChildIDField As String = "Dataset"


    Public Shared ProjectsTable As String = "Projects"  ' define projects table name
    ''' <summary>
    ''' Path and Type columns of the Projects table. Type takes ProjectPathLocal or
    ''' ProjectPathNetwork.
    ''' </summary>
    Public Shared ProjectsPathField As String = "Path"
    Public Shared ProjectsTypeField As String = "Type"
    Public Shared ProjectsNameField As String = "Name"

    Public Shared ProjectPathLocal As String = "Local"
    Public Shared ProjectPathNetwork As String = "Network"

    Public Shared ScenarioConfigTable As String = "MetaData"

    'Configuration files
    Public Shared XMLConfig As String = "ArcHydroTools.xml"
    Public Shared Title As String = "Impact Analysis Tools"


#Region "Generic Functions and Routines"

    ''' <summary>
    ''' Opens the geodatabase named after the map document. Any exception there makes the function
    ''' yield Nothing.
    ''' </summary>
    Public Shared Function GetProjectTableConfig(ByRef iPath As String, ByRef iType As String) As ITable
        Dim pFWkspace As IFeatureWorkspace
        Try

            pFWkspace = GetGDBWithSameNameAsMxd()

        Catch ex As Exception
            GetProjectTableConfig = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns the value of the attribute whose name matches sAttribute ignoring case. The loop
    ''' does not stop at a hit, so if names differ only by case, the last match wins. With no match,
    ''' or a node without attributes, the result stays Nothing.
    ''' </summary>
    Private Shared Function GetNodeAttributeValue(ByVal pNode As XmlNode, ByVal sAttribute As String) As String
        Dim pNodeAttribute As XmlAttribute
        Try

            For Each pNodeAttribute In pNode.Attributes
                If VB.UCase(pNodeAttribute.Name) = VB.UCase(sAttribute) Then
                    GetNodeAttributeValue = pNodeAttribute.Value
                End If
            Next
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Example: with sConfigNode "Config" and TagName "Basin", the path
    ''' "Config/TemplateView/ApLayers" is taken from the document element, and the first child whose
    ''' TagName attribute equals "BASIN" ignoring case is returned.
    ''' </summary>
    Public Shared Function GetApLayerNodeInTemplate(ByVal xmlDoc As XmlDocument, ByVal sConfigNode As String, ByVal TagName As String) As XmlNode
        'output an ApLayer node in the template using a TagName input
        Dim xmlNode As XmlNode
        Dim xmlNodeList As XmlNodeList
        Dim sApLayerTagName As String

        Try
            Dim sXPath As String = sConfigNode & "/TemplateView/ApLayers"
            ' If the ApLayers node is missing, this is Nothing. Reading ChildNodes then throws,
            ' the catch swallows it, and the function returns Nothing.
            Dim xmlNodeApLayers As XmlNode = xmlDoc.DocumentElement.SelectSingleNode(sXPath)
            xmlNodeList = xmlNodeApLayers.ChildNodes
            For Each xmlNode In xmlNodeList
                sApLayerTagName = GetNodeAttributeValue(xmlNode, ApConfig.K_TagName)
                If UCase(sApLayerTagName) = UCase(TagName) Then
                    GetApLayerNodeInTemplate = xmlNode
                    Exit Function
                End If

            Next
        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Maps an ApField TagName to its real field name. It scans each ApFields child of the layer
    ''' node, and within it each ApField, comparing TagName ignoring case and returning that field's
    ''' Name attribute.
    ''' </summary>
    Public Shared Function GetFieldNameInTemplate(ByVal ApLayerNode As XmlNode, ByVal ApFieldName As String) As String


        Dim xmlChildNode As XmlNode
        Dim xmlNodeApFields As XmlNode

        Dim xmlNode As XmlNode
        Dim sTagName As String

        Try
            For Each xmlChildNode In ApLayerNode.ChildNodes 'ApFields
                If UCase(xmlChildNode.Name) = UCase("ApFields") Then
                    xmlNodeApFields = xmlChildNode

                    'loop to find the fieldname
                    For Each xmlNode In xmlNodeApFields.ChildNodes 'ApField
                        sTagName = GetNodeAttributeValue(xmlNode, ApConfig.K_TagName)
                        If UCase(sTagName) = UCase(ApFieldName) Then
                            GetFieldNameInTemplate = GetNodeAttributeValue(xmlNode, ApConfig.K_Name)
                            ' Exit For leaves only the inner loop. The outer loop keeps scanning,
                            ' so a later ApFields element with a matching TagName would replace
                            ' this result.
                            Exit For
                        End If

                    Next
                End If
            Next
        Catch ex As Exception


        End Try

    End Function

    ''' <summary>
    ''' Takes the last path segment as the raster name, treating the grid as a folder. For example,
    ''' "C:\data\grids\elev" gives "elev". An invalid path gives "".
    ''' </summary>
    Public Shared Function GetRasterName(ByVal sGridName As String) As String
        Try
            Dim fileInfo As System.IO.DirectoryInfo
            fileInfo = New System.IO.DirectoryInfo(sGridName)
            GetRasterName = fileInfo.Name


        Catch ex As Exception
            GetRasterName = ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the folder that holds the grid. For example, "C:\data\grids\elev" gives
    ''' "C:\data\grids". A root path has no parent, so FullName throws and the result is "".
    ''' </summary>
    Public Shared Function GetRasterPath(ByVal sGridName As String) As String
        Try
            Dim fileInfo As System.IO.DirectoryInfo
            Dim fPath As System.IO.DirectoryInfo
            fileInfo = New System.IO.DirectoryInfo(sGridName)
            fPath = fileInfo.Parent
            GetRasterPath = fPath.FullName

        Catch ex As Exception
            GetRasterPath = ""

        End Try

    End Function

    ''' <summary>
    ''' Finds the first map whose name matches sMap ignoring case and makes it the focus. Maps
    ''' before it are collapsed; maps after it are left as they were.
    ''' </summary>
    Public Shared Sub ActivateMap(ByRef pMxDoc As IMxDocument, ByVal sMap As String)
        Dim i As Integer
        Dim pActiveView As IActiveView
        Dim pMap As IMap
        Try
            For i = 0 To pMxDoc.Maps.Count - 1
                pMap = pMxDoc.Maps.Item(i)
                If VB.UCase(sMap) = VB.UCase(pMap.Name) Then
                    pMap.Expanded = True
                    pActiveView = pMxDoc.ActiveView
                    ' In layout view, the page layout stays active and only its focus map changes.
                    ' In data view, the map itself becomes the active view.
                    If TypeOf pActiveView Is IPageLayout Then
                        pMxDoc.ActiveView.FocusMap = pMap
                    Else
                        pMxDoc.ActiveView = pMap
                    End If
                    Exit Sub
                End If
                pMap.Expanded = False
            Next i
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A new layer is built only when the lookup by the class's alias name returns Nothing. The
    ''' layer takes the alias as its name, is added to the map, and then has its legend expanded or
    ''' collapsed.
    ''' </summary>
    Public Shared Sub AddFeatureClass2Map(ByRef pMap As IMap, ByRef pFClass As IFeatureClass, _
            ByVal IsVisible As Boolean, ByVal ExpandSymbology As Boolean, Optional ByVal GroupName As String = "")
        Dim pFLayer As IFeatureLayer

        Try
            If Not pFClass Is Nothing Then
                pFLayer = ApConfig.apProgMgr.pUtils.GetpLayerByDatasetName(pMap, pFClass.AliasName, "")
                If pFLayer Is Nothing Then
                    pFLayer = New FeatureLayer
                    pFLayer.FeatureClass = pFClass
                    pFLayer.Name = pFClass.AliasName
                    pFLayer.Visible = IsVisible
                    pMap.AddLayer(pFLayer)
                    ExpandLayer(pFLayer, ExpandSymbology)
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    Public Shared Sub AddRaster2Map(ByRef pMap As IMap, ByVal sGridName As String, _
                ByVal IsVisible As Boolean, ByVal ExpandSymbology As Boolean)
        Dim pRLayer As IRasterLayer
        Dim rlayer As ILayer

        Try
            ' The layer must be created from the file first, because its Name, taken from the
            ' raster, is the key used to look for an existing layer. If one exists, the new layer
            ' is dropped unadded.
            pRLayer = New RasterLayer
            pRLayer.CreateFromFilePath(sGridName)
            rlayer = ApConfig.apProgMgr.pUtils.GetpLayerByName(pMap, pRLayer.Name, False)
            If rlayer Is Nothing Then
                pRLayer.Visible = IsVisible
                pMap.AddLayer(pRLayer)
                ExpandLayer(pRLayer, ExpandSymbology)
            End If
            pRLayer = Nothing
            rlayer = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens a table from a path string with GPUtilities. It returns the table even when it is
    ''' already in the map. A standalone table entry is added only when no entry with the same
    ''' dataset name exists. Failure to open yields Nothing.
    ''' </summary>
    Public Shared Function AddTable2Map(ByVal pMap As IMap, ByVal sTableName As String) As ITable

        Dim gpu As IGPUtilities
        Dim pItable As ITable
        Dim pStTableColl As IStandaloneTableCollection
        Try
            gpu = New GPUtilities
            pItable = gpu.OpenTableFromString(sTableName)
            If pItable IsNot Nothing Then
                AddTable2Map = pItable
                ' IsTableInTOC compares the opened table's dataset name, ignoring case, with the
                ' dataset name of each standalone table.
                If IsTableInTOC(pMap, CType(pItable, IDataset).Name) = False Then
                    Dim pStandaloneTable As IStandaloneTable

                    pStandaloneTable = New StandaloneTable
                    pStandaloneTable.Table = pItable
                    ' IMap is cast to its standalone-table collection, which also serves
                    ' IsTableInTOC.
                    pStTableColl = pMap
                    pStTableColl.AddStandaloneTable(pStandaloneTable)
                End If
            End If
        Catch ex As Exception
            AddTable2Map = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same open as AddTable2Map, but nothing is added to the map. The result is Nothing when the
    ''' open throws.
    ''' </summary>
    Public Shared Function GetTableFromArcCatalogPath(ByVal sTableArcCatalogPath As String) As ITable
        Try
            Dim gpu As IGPUtilities
            gpu = New GPUtilities
            Dim pItable As ITable
            pItable = gpu.OpenTableFromString(sTableArcCatalogPath)
            GetTableFromArcCatalogPath = pItable
        Catch ex As Exception
            GetTableFromArcCatalogPath = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True on the first standalone table whose dataset name matches ignoring case. A
    ''' Nothing map or an empty name exits at once with the default False.
    ''' </summary>
    Public Shared Function IsTableInTOC(ByVal pMap As IMap, ByVal sTableName As String) As Boolean

        Dim i As Integer
        Dim pDataset As IDataset
        Dim pStandaloneTable As IStandaloneTable
        Dim pStandaloneTableCol As IStandaloneTableCollection
        Try
            If pMap Is Nothing Or sTableName = "" Then Exit Function
            pStandaloneTableCol = pMap
            IsTableInTOC = False
            For i = 0 To pStandaloneTableCol.StandaloneTableCount - 1
                pStandaloneTable = pStandaloneTableCol.StandaloneTable(i)
                pDataset = pStandaloneTable
                If VB.UCase(pDataset.Name) = VB.UCase(sTableName) Then
                    IsTableInTOC = True
                    Exit Function
                End If
            Next i
        Catch ex As Exception
            IsTableInTOC = False

        End Try

    End Function

    ''' <summary>
    ''' Opens the TIN at sTINFullName, wraps it in a TinLayer named after its dataset, and adds it
    ''' only if no layer of that name is already in the map.
    ''' </summary>
    Public Shared Sub AddTin2Map(ByVal pMap As IMap, ByVal sTINFullName As String, _
            ByVal IsVisible As Boolean, ByVal ExpandSymbology As Boolean)

        Dim pDataset As IDataset, pTinLayer As ITinLayer
        Dim mlayer As ILayer
        Dim pExistLayer As ILayer
        Dim pTin As ITinAdvanced
        Dim pTinEdit As ITinEdit

        Try
            pTin = New Tin
            pTin.Init(sTINFullName)
            ' The same TIN object is viewed through ITinEdit to set it as the layer's dataset, and
            ' through IDataset to read its name.
            pTinEdit = pTin
            pTinLayer = New TinLayer
            pTinLayer.Dataset = pTinEdit

            mlayer = pTinLayer
            pDataset = pTinEdit
            mlayer.Name = pDataset.Name

            pExistLayer = ApConfig.apProgMgr.pUtils.GetpLayerByName(pMap, pDataset.Name, False)

            If pExistLayer Is Nothing Then
                mlayer.Visible = IsVisible
                pMap.AddLayer(mlayer)
                ExpandLayer(mlayer, ExpandSymbology)
            End If

            pDataset = Nothing
            pExistLayer = Nothing
            mlayer = Nothing
            pTinEdit = Nothing
            pTin = Nothing
            pTinLayer = Nothing


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sets every legend group of the layer to visible or hidden, which shows or hides its
    ''' symbology classes in the table of contents. A layer that does not support ILegendInfo throws
    ''' on the cast, and nothing changes.
    ''' </summary>
    Public Shared Function ExpandLayer(ByVal pLayer As ILayer, ByVal bExpand As Boolean)
        Dim pLegendInfo As ILegendInfo  'expand the legend
        Dim idx As Integer
        Dim pLegendGroup As ILegendGroup

        Try

            pLegendInfo = pLayer
            For idx = 0 To pLegendInfo.LegendGroupCount - 1
                pLegendGroup = pLegendInfo.LegendGroup(idx)
                pLegendGroup.Visible = bExpand
            Next
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds a field with the given name and type and adds it to the table's schema. Length is set
    ''' only for the five listed types; for other types, lFieldLength is ignored. Any failure in
    ''' AddField, such as a duplicate name, is swallowed.
    ''' </summary>
    Public Shared Sub AddField2Table(ByRef pTable As ITable, ByVal sFieldName As String, ByVal esrifieldtype As esriFieldType, ByVal lFieldLength As Integer)
        Try

            Dim pField As IField
            Dim pFieldEdit As IFieldEdit
            pField = New Field
            pFieldEdit = pField
            pFieldEdit.Name = sFieldName
            If esrifieldtype = esriFieldType.esriFieldTypeDouble Or esrifieldtype = esriFieldType.esriFieldTypeInteger _
            Or esrifieldtype = esriFieldType.esriFieldTypeSingle Or esrifieldtype = esriFieldType.esriFieldTypeSmallInteger Or esrifieldtype = esriFieldType.esriFieldTypeString Then
                pFieldEdit.Length = lFieldLength
            End If
            ' The type is set after the length; both are set before AddField, since the field's
            ' definition is fixed once it is part of the table.
            pFieldEdit.Type = esrifieldtype
            pTable.AddField(pField)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends a new element named NodeName under MDSElement. Every node made here gets the same
    ''' label, "Master Dataset_WAMMDS", and only its description varies.
    ''' </summary>
    Public Shared Function CreateMDSNode(ByRef XMLDoc As XmlDocument, ByRef MDSELement As XmlElement, ByVal NodeName As String, ByVal Description As String)
        Try
            Dim pNewElement As XmlElement
            pNewElement = XMLDoc.CreateElement(NodeName)
            pNewElement.SetAttribute("label", "Master Dataset_WAMMDS")
            pNewElement.SetAttribute("description", Description)
            MDSELement.AppendChild(pNewElement)
        Catch ex As Exception


        End Try
    End Function

    ''' <summary>
    ''' Example: for a document "Study.mxd", the last four characters are removed to give "Study",
    ''' and the personal geodatabase of that name is opened in the document's folder. The result is
    ''' Nothing if the application handle is missing or any step throws.
    ''' </summary>
    Public Shared Function GetGDBWithSameNameAsMxd() As IFeatureWorkspace
        'used in WAM to form the name of the geodatabase
        'note that the geodatabase name comes from the name of the mxd
        'returns a feature workspace because that's what's needed in this Ap module.

        Dim sPath As String
        Dim pApp As IApplication
        Dim pMDBWorkspace As IWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim sMDBName As String


        Try
            pApp = ApConfig.apProgMgr.pApp 'get the applications current Document
            If pApp Is Nothing Then
                MsgBox("Failed to get handle to application", , "WAM")
                Exit Function
            End If

            sMDBName = ApConfig.apProgMgr.pUtils.GetMxdName(pApp)
            ' This assumes a four-character extension such as ".mxd". A name shorter than four
            ' characters throws here, which leads to the warning message and a Nothing result.
            sMDBName = sMDBName.Remove(sMDBName.Length - 4, 4) ''remove the file extension after second period
            sPath = ApConfig.apProgMgr.pUtils.GetMxdPath(pApp)
            pMDBWorkspace = ApConfig.apProgMgr.pUtils.GetMDBWorkspace(sMDBName, False, sPath)
            pFeatureWorkspace = pMDBWorkspace
            GetGDBWithSameNameAsMxd = pFeatureWorkspace
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Makes sure every element on a slash-separated path exists, creating only the missing ones.
    ''' It returns True even when the whole path already existed and nothing was changed.
    ''' </summary>
    Public Shared Function CreateNodeByXPath(ByRef xmlDoc As XmlDocument, ByVal XPath As String, ByRef XmlRootElement As XmlElement) As Boolean
        Dim XPathArray() As String
        Dim i As Integer
        Dim strField As String

        Dim pNode As XmlNode
        Dim pChildNode As XmlNode
        Dim LastNode As Integer
        Dim pElement As XmlElement
        Dim sXPath As String

        Try

            sXPath = XPath
            pNode = XmlRootElement
            ' When the full path already resolves from the document, the split loop is skipped
            ' entirely.
            pChildNode = xmlDoc.SelectSingleNode(XPath)

            If pChildNode Is Nothing Then
                ' Each segment becomes an element name, so the path may hold only plain names. A
                ' leading slash, "//" or a predicate gives an empty or invalid name, CreateElement
                ' throws, the rest of the path is dropped, and the function returns False.
                XPathArray = XPath.Split("/"c)
                LastNode = XPathArray.Length - 1

                XPath = ""
                ' Example: for "Basins/Reaches", "Basins" is looked up first and, if absent,
                ' created under XmlRootElement. Then "Basins/Reaches" is looked up and, if absent,
                ' created under the Basins node. Each new element is labelled with its segment
                ' name plus "_WAMMDS".
                For i = 0 To UBound(XPathArray)
                    If i = 0 Then   ' this is root element
                        XPath = XPathArray(i)
                        ' Each prefix is looked up from the document node, not from
                        ' XmlRootElement. So whether a segment counts as existing depends on where
                        ' that prefix resolves from the document.
                        pChildNode = xmlDoc.SelectSingleNode(XPath)
                        If pChildNode Is Nothing Then
                            pElement = xmlDoc.CreateElement(XPath)  ' create root element
                            strField = XPathArray(i) & "_WAMMDS"
                            pElement.SetAttribute("label", strField)
                            pElement.SetAttribute("description", "This is master dataset")
                            pChildNode = pElement
                            pNode.AppendChild(pChildNode)
                        End If
                        ' pNode always moves to the node for the current prefix, found or new, so
                        ' the next segment is appended beneath it.
                        pNode = pChildNode
                    Else
                        XPath = XPath & "/" & XPathArray(i) ' sub element
                        pChildNode = xmlDoc.SelectSingleNode(XPath)
                        If pChildNode Is Nothing Then
                            pElement = xmlDoc.CreateElement(XPathArray(i))  ' create sub element
                            strField = XPathArray(i) & "_WAMMDS"
                            pElement.SetAttribute("label", strField)
                            pElement.SetAttribute("description", "This is master dataset")
                            pChildNode = pElement
                            pNode.AppendChild(pChildNode)
                        End If
                        pNode = pChildNode
                    End If
                Next
            End If
            CreateNodeByXPath = True

        Catch ex As Exception
            CreateNodeByXPath = False


        End Try

    End Function

    ''' <summary>
    ''' MSXML version of GetNodeAttributeValue: case-insensitive name match, last match wins,
    ''' Nothing when no attribute matches.
    ''' </summary>
    Public Shared Function GetXMLDOMNodeAttribute(ByVal pNode As MSXML2.IXMLDOMNode, ByVal sAttribute As String) As String
        Dim pNodeAttribute As MSXML2.IXMLDOMAttribute

        Try
            For Each pNodeAttribute In pNode.attributes
                If VB.UCase(pNodeAttribute.name) = VB.UCase(sAttribute) Then
                    GetXMLDOMNodeAttribute = pNodeAttribute.value
                End If
            Next

        Catch ex As Exception


        End Try

    End Function

#End Region

End Class

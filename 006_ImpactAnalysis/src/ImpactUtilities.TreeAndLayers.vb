' Shared helpers for a map-based project tool: they add datasets and group layers to an ArcGIS
' map, look up or remove maps and layers by name, and walk Windows Forms project trees. Several
' lookups work together, so the same rules apply across them: map and layer names match
' case-insensitively, while tree node text matches exactly. The field-index helpers read a
' configuration template to turn logical field names into real column names, then resolve them to
' column positions. The copy and projection helpers stream rows through ArcObjects cursors and
' release those COM cursors explicitly. Most methods catch every exception and either show a
' warning or return their default value.
Imports Microsoft.Office.Interop
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices


Partial Public Class ImpactUtilities

    ''' <summary>
    ''' Opens the dataset at LayerPath and hands it to the add helper for its type. Only feature
    ''' classes get a duplicate check and the optional GroupName; rasters, TINs and tables are added
    ''' every time they are passed in.
    ''' </summary>
    Public Shared Sub AddLayer2Map(ByVal pNewMap As ESRI.ArcGIS.Carto.IMap, ByVal LayerPath As String, ByVal IsVisible As Boolean, ByVal ExpandSymbology As Boolean, Optional ByVal GroupName As String = "")
        Try
            Dim pGPUtil As IGPUtilities = New GPUtilitiesClass
            Dim pLayerDS As IDataset
            Dim pFClass As IFeatureClass
            Dim pFLayer As IFeatureLayer
            Dim pTable As ITable
            pLayerDS = pGPUtil.OpenDatasetFromLocation(LayerPath)

            If pLayerDS.Type = esriDatasetType.esriDTFeatureClass Then
                pFClass = pGPUtil.OpenFeatureClassFromString(LayerPath)
                ' A layer whose feature class alias matches is treated as already present, so the
                ' feature class is not added a second time.
                pFLayer = ApConfig.apProgMgr.pUtils.GetpLayerByFeatureClassName(pNewMap, pFClass.AliasName, False)
                If pFLayer Is Nothing Then
                    Call AddFeatureClass2Map(pNewMap, pFClass, IsVisible, ExpandSymbology, GroupName)
                End If
            End If

            ' The dataset-type tests are separate Ifs rather than an ElseIf chain, but a dataset
            ' has a single type, so at most one branch runs.
            If pLayerDS.Type = esriDatasetType.esriDTRasterDataset Then
                AddRaster2Map(pNewMap, LayerPath, IsVisible, ExpandSymbology)
            End If

            If pLayerDS.Type = esriDatasetType.esriDTTin Then
                AddTin2Map(pNewMap, LayerPath, IsVisible, ExpandSymbology)
            End If

            If pLayerDS.Type = esriDatasetType.esriDTTable Then
                pTable = AddTable2Map(pNewMap, LayerPath)
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub
    ''' <summary>
    ''' Depth-first, pre-order search for the first node whose Text equals SearchValue exactly and
    ''' case-sensitively. Returns Nothing when nothing matches. On error it shows a warning and also
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function FindNodeByVal(ByVal nodes As TreeNodeCollection, ByVal SearchValue As String) As TreeNode
        Dim node As TreeNode

        Try
            Dim FoundFlag As Boolean = False
            ' node is declared outside the loop so that it still holds the matched node after Exit
            ' For.
            For Each node In nodes

                If node.Text = SearchValue Then
                    FoundFlag = True
                    Exit For

                Else
                    ' Assigning to nodes does not change what this For Each walks, because the
                    ' collection was fixed when the loop began. The recursive call searches the
                    ' current node's children before the next sibling is checked.
                    nodes = node.Nodes
                    Dim subNode As TreeNode = FindNodeByVal(nodes, SearchValue)
                    If Not subNode Is Nothing Then
                        Return subNode
                    End If
                End If
            Next
            ' This is reached only for a match at this level. Matches deeper down have already
            ' returned through subNode.
            If FoundFlag Then
                FindNodeByVal = node
                Exit Function
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Function
    ''' <summary>
    ''' Walks up from CurrentNode, testing CurrentNode itself first, and returns the nearest node
    ''' whose Tag equals SearchValue. Returns Nothing once the root's Parent has been passed without
    ''' a match.
    ''' </summary>
    Public Shared Function FindParentNodeByTag(ByVal CurrentNode As TreeNode, ByVal SearchValue As String) As TreeNode
        Try
            Dim nde As TreeNode
            nde = CurrentNode
            Do Until nde Is Nothing
                If nde.Tag = SearchValue Then
                    Return nde
                End If
                nde = nde.Parent
            Loop
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)

        End Try

    End Function

    ''' <summary>
    ''' Returns True when every top-level node passed through ParseNode without an exception.
    ''' Returns False after showing a warning otherwise.
    ''' </summary>
    Public Shared Function Treeview2XML(ByVal pTreeview As TreeView) As Boolean

        Dim node As TreeNode
        Dim pTreeNodes As TreeNodeCollection

        Try
            pTreeNodes = pTreeview.Nodes
            For Each node In pTreeNodes
                Call ParseNode(node)
            Next node
            Treeview2XML = True

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
            Treeview2XML = False
        End Try

    End Function

    ''' <summary>
    ''' Recurses only into children that have descendants of their own. Leaf children are not
    ''' visited by a recursive call, and exceptions are swallowed silently.
    ''' </summary>
    Public Shared Function ParseNode(ByVal tn As System.Windows.Forms.TreeNode)
        Dim tnc As TreeNode
        Dim sName As String

        Try

            sName = tn.Text
            For Each tnc In tn.Nodes
                If tnc.GetNodeCount(True) > 0 Then
                    ParseNode(tnc)
                End If
            Next
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Case-insensitive regular-expression test of SearchString against SourceString. An invalid
    ''' pattern throws when ptest is built, which shows a warning and leaves the result at False.
    ''' </summary>
    Public Shared Function SearchPatternExists(ByVal SourceString As String, ByVal SearchString As String) As Boolean
        Try
            Dim ptest As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(SearchString)
            If System.Text.RegularExpressions.Regex.IsMatch(SourceString, SearchString, Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                SearchPatternExists = True
                Exit Function
            Else
                SearchPatternExists = False
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try


    End Function

    ''' <summary>
    ''' Fills the path, type and name column positions for the projects table. Each position comes
    ''' from two steps: the template maps the logical field to a real column name, then FindField
    ''' looks that name up. An absent column gives -1. An exception stops the sequence and leaves
    ''' the remaining ByRef arguments at whatever the caller passed in.
    ''' </summary>
    Public Shared Sub GetFieldIndexesInProjectsTable(ByRef xmlDoc As System.Xml.XmlDocument, ByRef pTable As ITable, ByRef iPath As Integer, ByRef iType As Integer, ByRef iName As Integer)
        Dim xmlProjNode As System.Xml.XmlNode
        Dim sXMLField As String
        Dim sTableField As String
        Dim pFld As IField
        Dim iFieldIndex As Integer
        Try
            ' Gets the template node that describes the projects table. All three field-name
            ' lookups below read from this one node.
            xmlProjNode = GetApLayerNodeInTemplate(xmlDoc, ApConfig.configNodeName, ProjectsTable)

            sXMLField = ProjectsPathField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iPath = iFieldIndex

            sXMLField = ProjectsTypeField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iType = iFieldIndex

            sXMLField = ProjectsNameField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iName = iFieldIndex

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Same lookup pattern as the projects table, for the node, child and parent ID columns of the
    ''' MDS XML table.
    ''' </summary>
    Public Shared Sub GetFieldIndexesInMDSXMLTable(ByRef xmlDoc As System.Xml.XmlDocument, ByRef pTable As ITable, ByRef iNodeID As Integer, ByRef iChildID As Integer, ByRef iParentID As Integer)
        Dim xmlProjNode As System.Xml.XmlNode
        Dim sXMLField As String
        Dim sTableField As String
        Dim pFld As IField
        Dim iFieldIndex As Integer
        Try
            xmlProjNode = GetApLayerNodeInTemplate(xmlDoc, ApConfig.configNodeName, MDSXMLTable)

            sXMLField = MDSXMLNodeIDField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iNodeID = iFieldIndex

            sXMLField = MDSXMLChildIDField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iChildID = iFieldIndex

            sXMLField = MDSXMLParentIDField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iParentID = iFieldIndex

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Resolves five MDS table columns the same way. Callers must not rely on later outputs after
    ''' an earlier step fails, because the exception is swallowed.
    ''' </summary>
    Public Shared Sub GetFieldIndexesInMDSTable(ByRef xmlDoc As System.Xml.XmlDocument, ByRef pTable As ITable, ByRef iLayerPath As Integer, ByRef iDS As Integer, ByRef iRequired As Integer, ByRef iDataLevel As Integer, ByRef iPriority As Integer)
        Dim xmlProjNode As System.Xml.XmlNode
        Dim sXMLField As String
        Dim sTableField As String
        Dim pFld As IField
        Dim iFieldIndex As Integer
        Try
            xmlProjNode = GetApLayerNodeInTemplate(xmlDoc, ApConfig.configNodeName, MDSTable)

            sXMLField = MDSLayerPathField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iLayerPath = iFieldIndex

            sXMLField = MDSDatasetField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iDS = iFieldIndex

            sXMLField = MDSRequiredField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iRequired = iFieldIndex

            sXMLField = MDSDataLevelField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iDataLevel = iFieldIndex

            sXMLField = MDSPriorityField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iPriority = iFieldIndex

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Superset of GetFieldIndexesInMDSTable: the same first five columns in the same order, plus
    ''' layer type, date and layer name. It reads the same MDSTable template node.
    ''' </summary>
    Public Shared Sub GetFieldIndexesInMDSTable1(ByRef xmlDoc As System.Xml.XmlDocument, ByRef pTable As ITable, ByRef iLayerPath As Integer, ByRef iDS As Integer, ByRef iRequired As Integer, ByRef iDataLevel As Integer, ByRef iPriority As Integer, ByRef iLayerType As Integer, ByRef iDate As Integer, ByRef iLayerName As Integer)
        Dim xmlProjNode As System.Xml.XmlNode
        Dim sXMLField As String
        Dim sTableField As String
        Dim pFld As IField
        Dim iFieldIndex As Integer
        Try
            xmlProjNode = GetApLayerNodeInTemplate(xmlDoc, ApConfig.configNodeName, MDSTable)

            sXMLField = MDSLayerPathField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iLayerPath = iFieldIndex

            sXMLField = MDSDatasetField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iDS = iFieldIndex

            sXMLField = MDSRequiredField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iRequired = iFieldIndex

            sXMLField = MDSDataLevelField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iDataLevel = iFieldIndex

            sXMLField = MDSPriorityField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iPriority = iFieldIndex

            sXMLField = MDSLayerTypeField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iLayerType = iFieldIndex

            sXMLField = MDSDateField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iDate = iFieldIndex

            sXMLField = MDSLayerNameField
            sTableField = GetFieldNameInTemplate(xmlProjNode, sXMLField)
            iFieldIndex = pTable.FindField(sTableField)
            iLayerName = iFieldIndex

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Moves the directory mapped to SourceNodePath so that it sits inside the directory mapped to
    ''' TargetNodepath, keeping its folder name. Example: a source of C:\P\A and a target of C:\P\B
    ''' give C:\P\B\A.
    ''' </summary>
    Public Shared Sub MoveProjectDirectory(ByVal ProjRoot As String, ByVal SourceNodePath As String, ByVal TargetNodepath As String, ByVal ProjDirHashtable As Hashtable)
        Try
            ' Tree paths missing from ProjDirHashtable resolve to an empty string. Building a
            ' DirectoryInfo from that throws, which is reported through the warning in the Catch.
            Dim sSourcePath As String = ApConfigBasic.HashtableGetString(ProjDirHashtable, SourceNodePath, "")
            Dim sTargetPath As String = ApConfigBasic.HashtableGetString(ProjDirHashtable, TargetNodepath, "")
            Dim DirInfo1 As New System.IO.DirectoryInfo(sSourcePath)
            Dim DirInfo2 As New System.IO.DirectoryInfo(sTargetPath)
            Dim sDir As String = DirInfo1.Name

            ' Both directories are checked before MoveTo, so a missing one produces a message box
            ' and no change on disk.
            If DirInfo1.Exists = False Then
                MsgBox("Directory does not exist at following location" + vbLf + sSourcePath, , "WAM")
                Exit Sub
            End If

            If DirInfo2.Exists = False Then
                MsgBox("Directory does not exist at following location" + vbLf + sTargetPath, , "WAM")
                Exit Sub
            End If

            DirInfo1.MoveTo(sTargetPath + "\" + sDir)

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Climbs from the parent of ProjectTreeNode, never the node itself, to the first ancestor
    ''' whose Text equals ProjectsNode case-insensitively. Passing the root makes pParentNode
    ''' Nothing, and the resulting exception makes the function return Nothing. NodeDir is not
    ''' changed.
    ''' </summary>
    Public Shared Function GetParentNode(ByVal ProjectTreeNode As TreeNode, ByRef NodeDir As String) As TreeNode
        Try
            Dim pParentNode As TreeNode
            pParentNode = ProjectTreeNode.Parent
            If UCase(pParentNode.Text) = UCase(ProjectsNode) Then
                Return pParentNode
            End If
            Return GetParentNode(pParentNode, NodeDir)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Removes the first map whose name matches sMap case-insensitively, deleting its page-layout
    ''' frame before removing the map itself. It returns True when no map matches. It returns False
    ''' when a match has no frame, leaving that map in place.
    ''' </summary>
    Public Shared Function RemoveMap(ByVal pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal sMap As String) As Boolean

        Dim pRecElem As IGraphicsContainer
        Dim pFrmElem As IFrameElement
        Dim pMap As IMap
        Dim i As Integer
        Dim bMapFound As Boolean
        Try
            bMapFound = False
            ' The page layout is used as a graphics container because each map's data frame is an
            ' element of it. FindFrame locates that element.
            pRecElem = pMxDoc.PageLayout
            With pMxDoc

                For i = 0 To .Maps.Count - 1
                    pMap = .Maps.Item(i)
                    If UCase(sMap) = UCase(pMap.Name) Then
                        bMapFound = True
                        pFrmElem = pRecElem.FindFrame(pMap)
                        If Not pFrmElem Is Nothing Then
                            pRecElem.DeleteElement(pFrmElem)
                        Else
                            ' Exit Function here leaves RemoveMap at its default False, and the
                            ' matched map is not removed.
                            Exit Function
                        End If
                        .Maps.Remove(pMap)
                        Exit For
                    End If
                Next i

            End With
            RemoveMap = True
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
            RemoveMap = False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Returns True when no node with Text equal to SearchName exists. With StartingNodeName given,
    ''' only the descendants of the first node named StartingNodeName are searched, not that node
    ''' itself. Any exception counts as unique.
    ''' </summary>
    Public Shared Function IsNodeNameUnique(ByVal ProjTreeView As System.Windows.Forms.TreeView, ByVal SearchName As String, Optional ByVal StartingNodeName As String = Nothing) As Boolean
        Dim ProjTreeNode As System.Windows.Forms.TreeNode

        Try

            ' An omitted or empty StartingNodeName searches the whole tree. If no node matches
            ' StartingNodeName, the function returns False.
            If String.IsNullOrEmpty(StartingNodeName) Then
                Return FindNodeByVal(ProjTreeView.Nodes, SearchName) Is Nothing
            End If
            If StartingNodeName.Length > 0 Then
                ProjTreeNode = FindNodeByVal(ProjTreeView.Nodes, StartingNodeName)
            End If

            If Not ProjTreeNode Is Nothing Then

                ' Passing ProjTreeNode.Nodes limits the search to the subtree below the starting
                ' node, so equal names in other branches do not count.
                ProjTreeNode = FindNodeByVal(ProjTreeNode.Nodes, SearchName)
                If Not ProjTreeNode Is Nothing Then
                    IsNodeNameUnique = False

                Else

                    IsNodeNameUnique = True
                End If
            End If

        Catch ex As Exception
            IsNodeNameUnique = True


        End Try
    End Function

    ''' <summary>
    ''' Builds a table keyed by every node's FullPath, with the node Text as the value. On failure
    ''' it returns whatever NavigateNode had added so far.
    ''' </summary>
    Public Shared Function GetTreeNodesCollection(ByVal pTreeview As System.Windows.Forms.TreeView) As Hashtable
        Dim pHashTable As Hashtable
        Dim pTreeNode As TreeNode
        Try
            pHashTable = New Hashtable
            pTreeNode = NavigateNode(pTreeview.Nodes, pHashTable)
            Return pHashTable
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Recursively adds each node in pre-order, then its subtree. Hashtable.Add throws on a
    ''' repeated key, which happens when two siblings have the same text. That exception is caught
    ''' at its own level: a warning is shown, the rest of that sibling list is skipped, and the
    ''' enclosing levels keep going.
    ''' </summary>
    Public Shared Function NavigateNode(ByVal nodes As System.Windows.Forms.TreeNodeCollection, ByRef pHashtable As Hashtable) As TreeNode

        Try
            Dim FoundFlag As Boolean = False
            For Each node As TreeNode In nodes
                Dim subNode As TreeNode
                pHashtable.Add(node.FullPath, node.Text)
                nodes = node.Nodes
                subNode = NavigateNode(nodes, pHashtable)

            Next
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Appends one target row per source row, copying values only between fields whose names match
    ''' case-insensitively. Target geometry and ObjectID fields are skipped. Any exception stops the
    ''' copy silently, and rows already appended stay in the target.
    ''' </summary>
    Public Shared Function CopyTable(ByVal pSourceTable As ITable, ByVal pTargetTable As ITable)
        Try
            Dim pCursor As ICursor
            Dim pRow As IRow
            Dim pNewRow As IRow
            Dim pSourceField As IField
            Dim pTargetField As IField
            Dim ii As Integer
            Dim kk As Integer
            Dim jj As Integer
            'Copy Data from pSourceTable to pTargetTable
            pCursor = pSourceTable.Search(Nothing, False)
            ' The cursor from Search(Nothing, False) is non-recycling, so each row from NextRow is
            ' a separate object.
            pRow = pCursor.NextRow()
            While Not pRow Is Nothing
                pNewRow = pTargetTable.CreateRow()
                For ii = 0 To pTargetTable.Fields.FieldCount - 1
                    pTargetField = pTargetTable.Fields.Field(ii)


                    ' ObjectIDs are assigned by the target table and shapes are not copied here,
                    ' so only attribute fields are matched.
                    If pTargetField.Type <> esriFieldType.esriFieldTypeGeometry And pTargetField.Type <> esriFieldType.esriFieldTypeOID Then
                        For jj = 0 To pSourceTable.Fields.FieldCount - 1
                            pSourceField = pSourceTable.Fields.Field(jj)
                            If UCase(pTargetField.Name) = UCase(pSourceField.Name) Then
                                ' The index is looked up on the new row's own field set instead of
                                ' reusing ii.
                                kk = pNewRow.Fields.FindField(pTargetField.Name)
                                pNewRow.Value(kk) = pRow.Value(jj)
                                ' Store runs after each matched field, so a row is stored once for
                                ' every value copied into it.
                                pNewRow.Store()
                                Exit For
                            End If
                        Next jj
                    End If

                Next ii
                pRow = pCursor.NextRow()

            End While

            ' Releases the COM cursor right away instead of waiting for garbage collection.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Turns a layer into its catalog path through its dataset name object. Returns an empty string
    ''' on any failure, for example when the layer cannot be cast to IDataset.
    ''' </summary>
    Public Shared Function GetCatalogPath(ByVal pLayer As ILayer) As String
        Try
            Dim pGPUtil As IGPUtilities = New GPUtilitiesClass
            Dim pLayerDE As IDataElement
            Dim pLayerDS As IDataset
            Dim pName As IName
            pLayerDS = pLayer
            pName = pLayerDS.FullName

            ' The geoprocessing utilities build a data element from the name object, and the data
            ' element exposes the full CatalogPath.
            pLayerDE = pGPUtil.MakeDataElementFromNameObject(pName)

            GetCatalogPath = pLayerDE.CatalogPath
            pGPUtil = Nothing
            pLayerDE = Nothing
        Catch ex As Exception
            GetCatalogPath = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the first layer named sLayer, matched case-insensitively. It searches top-level
    ''' non-group layers and the direct children of top-level group layers, in map order. A group
    ''' layer's own name is never matched, and groups nested deeper are not searched.
    ''' </summary>
    Public Shared Function GetLayerFromMap(ByVal pMap As IMap, ByVal sLayer As String) As ILayer
        Try

            Dim pGrouplayer As IGroupLayer
            Dim pCompLayer As ICompositeLayer
            Dim pLayer As ILayer
            Dim pSubLayer As ILayer
            Dim ii As Integer
            Dim jj As Integer


            For ii = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(ii)
                If TypeOf pLayer Is IGroupLayer Then
                    pGrouplayer = pLayer

                    pCompLayer = pLayer

                    ' Walks the group's children through ICompositeLayer, which gives indexed
                    ' access to its layers.
                    For jj = 0 To pCompLayer.Count - 1
                        pSubLayer = pCompLayer.Layer(jj)
                        If UCase(pSubLayer.Name) = UCase(sLayer) Then
                            GetLayerFromMap = pSubLayer
                            Exit Function

                        End If
                    Next
                Else
                    If UCase(pLayer.Name) = UCase(sLayer) Then
                        GetLayerFromMap = pLayer
                        Exit Function
                    End If
                End If

            Next
        Catch ex As Exception
            ' Also reached when nothing matches, because the function's default value is Nothing.
            GetLayerFromMap = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a new empty group layer with the given name. There is no check for an existing group of
    ''' that name, and errors are swallowed.
    ''' </summary>
    Public Shared Sub AddGroupLayer(ByVal pMap As IMap, ByVal sGLayerName As String)
        Try
            Dim pGLayer As IGroupLayer
            pGLayer = New GroupLayer
            pGLayer.Name = sGLayerName
            Dim pLayer As ILayer
            pLayer = pGLayer
            pMap.AddLayer(pLayer)
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Moves pLayer into the first top-level group layer whose name matches GroupName
    ''' case-insensitively. When no such group exists, the map is left unchanged.
    ''' </summary>
    Public Shared Sub MoveLayer2Group(ByVal pMap As IMap, ByVal pLayer As ILayer, ByVal GroupName As String)
        Try
            Dim ii As Integer
            Dim pGPLayer As IGroupLayer
            Dim pThisLayer As ILayer

            For ii = 0 To pMap.LayerCount - 1
                pThisLayer = pMap.Layer(ii)
                If TypeOf pThisLayer Is IGroupLayer Then
                    If UCase(pThisLayer.Name) = UCase(GroupName) Then
                        ' The layer is taken out of the map before it is added to the group, so it
                        ' ends up only inside the group.
                        pMap.DeleteLayer(pLayer)
                        pGPLayer = pThisLayer
                        pGPLayer.Add(pLayer)
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Returns the name of the first top-level group layer with a direct child named sLayer,
    ''' matched case-insensitively. Returns Nothing when there is no such group.
    ''' </summary>
    Public Shared Function GetGroupLayerName(ByVal pMap As IMap, ByVal sLayer As String) As String
        Try

            Dim pGrouplayer As IGroupLayer
            Dim pCompLayer As ICompositeLayer
            Dim pLayer As ILayer
            Dim pSubLayer As ILayer
            Dim ii As Integer
            Dim jj As Integer

            For ii = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(ii)
                If TypeOf pLayer Is IGroupLayer Then
                    pGrouplayer = pLayer

                    pCompLayer = pLayer

                    For jj = 0 To pCompLayer.Count - 1
                        pSubLayer = pCompLayer.Layer(jj)
                        If UCase(pSubLayer.Name) = UCase(sLayer) Then
                            GetGroupLayerName = pLayer.Name
                            Exit Function

                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            GetGroupLayerName = Nothing
        End Try


    End Function

    ''' <summary>
    ''' True when every character of sName is a letter, underscore, hyphen or space.
    ''' CompareMethod.Text makes the lowercase ALCHARS list match uppercase letters too. An empty
    ''' string returns True. Examples: "Zone A" gives True, and "Zone1" gives False at the '1'.
    ''' </summary>
    Public Shared Function IsAlpha(ByVal sName As String) As Boolean

        Dim iLenght, i As Object
        Dim iCheckIn, iPos As Object
        Dim CheckOut, sChar As Object
        Dim ALCHARS As Object = "abcdefghijklmnopqrstuvwxyz_- "
        Dim CHARS As Object = "ABCDEFGHIJKLMNOPQRSTUVWXYZ_- "
        IsAlpha = True

        iPos = Len(sName)
        If iPos > 0 Then
            For iLenght = 1 To iPos
                sChar = Mid(sName, iLenght, 1)
                iCheckIn = InStr(1, ALCHARS, sChar, CompareMethod.Text)
                If iCheckIn = 0 Then
                    IsAlpha = False
                    Exit For
                Else
                    IsAlpha = True
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Treats a path as local when its first character passes IsAlpha, as with a drive letter such
    ''' as C:\Data. Otherwise it treats the path as local only if the machine's own host name
    ''' appears after a backslash, matched case-insensitively. An empty path throws in Substring,
    ''' and the function returns False.
    ''' </summary>
    Public Shared Function IsDirPathLocal(ByVal sPath As String) As Boolean
        Try
            Dim DirInfo1 As New System.IO.DirectoryInfo(sPath)
            Dim NetName As String
            Dim bFlag As Boolean
            If IsAlpha(sPath.Substring(0, 1)) Then
                Return True
            Else
                NetName = System.Net.Dns.GetHostName()
                NetName = "\\" + NetName
                ' NetName is used as a regular expression. The two backslashes form one escaped
                ' backslash, so the pattern matches a backslash followed by the host name.
                bFlag = SearchPatternExists(sPath, NetName)
                If bFlag Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Reprojects every feature that GetInFCur returns from the input layer into a new output
    ''' feature class. GetOutFlds sets up the output fields for pOutSpatRef, and GetOutFC creates
    ''' the class. Attributes are copied with CopyFields, and each shape is simplified and then
    ''' projected. Both cursors are released in Finally, whether or not an error occurs.
    ''' </summary>
    Public Shared Function ProjectFeatureLayer(ByVal pInputFLayer As IFeatureLayer, ByVal OutGDBName As String, ByVal OutWorkspacePath As String, ByVal OutDatasetName As String, ByVal OutFlayerName As String, ByVal pOutSpatRef As ISpatialReference)

        Dim pFCursor As IFeatureCursor = Nothing
        Dim pOutFeatCur As IFeatureCursor = Nothing
        Try
            Dim pFields As IFields
            pFCursor = GetInFCur(pInputFLayer)
            pFields = GetOutFlds(pInputFLayer.FeatureClass, pOutSpatRef)
            Dim pOutFC As IFeatureClass = GetOutFC(OutGDBName, OutWorkspacePath, OutDatasetName, OutFlayerName, pFields, pInputFLayer.FeatureClass.ShapeType)
            Dim pOutFeat As IFeature
            ' An insert cursor with buffering off, filled through one new feature buffer per input
            ' feature.
            pOutFeatCur = pOutFC.Insert(False)
            Dim pInputFeature As IFeature
            Dim pFeatBuf As IFeatureBuffer
            Dim pOutGeo As IGeometry
            pInputFeature = pFCursor.NextFeature()
            While Not pInputFeature Is Nothing
                pFeatBuf = pOutFC.CreateFeatureBuffer()
                CopyFields(pInputFeature, pFeatBuf)

                ' ShapeCopy means that Simplify and Project change a copy, and the input feature's
                ' geometry stays as it was.
                pOutGeo = pInputFeature.ShapeCopy
                Simplify(pOutGeo)
                pOutGeo.Project(pOutSpatRef)
                pFeatBuf.Shape = pOutGeo
                pOutFeatCur.InsertFeature(pFeatBuf)
                pInputFeature = pFCursor.NextFeature()
            End While
            ' Flush writes any inserts still pending before the cursor is released.
            pOutFeatCur.Flush()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
            If Not pOutFeatCur Is Nothing Then Marshal.ReleaseComObject(pOutFeatCur)
            If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor)
        End Try
    End Function


End Class

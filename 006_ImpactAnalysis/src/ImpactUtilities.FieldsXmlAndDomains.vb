' Shared helpers for building geoprocessing output, reading an XML configuration file, reading
' geodatabase coded value domains and filling Windows Forms combo boxes. To create output,
' GetOutFlds clones an input class's fields with a new spatial reference, and GetOutFC replaces
' any feature class of the same name with a new one built from those fields. GetInFCur and
' CopyFields then move rows from a layer into feature buffers. LoadXML, the only instance method,
' fills the document field that the XMLDocument property exposes, and the XML lookups receive that
' document as an argument. Most helpers catch their own exceptions and show a warning, write to
' the console or just return Nothing, so callers must check results for Nothing.
Imports System.Xml
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI

Partial Public Class ImpactUtilities


    ''' <summary>
    ''' Works only on geometries that implement ITopologicalOperator2, such as polygons, polylines
    ''' and points; any other geometry is left untouched. The geometry is changed in place, so the
    ''' caller's reference sees the simplified shape.
    ''' </summary>
    Public Shared Sub Simplify(ByVal pGeom As IGeometry)
        Try
            If TypeOf pGeom Is ITopologicalOperator2 Then
                Dim pTopo As ITopologicalOperator2
                pTopo = pGeom
                ' Clearing IsKnownSimple makes Simplify actually re-examine the geometry instead
                ' of trusting a flag that earlier edits may have left set.
                pTopo.IsKnownSimple = False
                pTopo.Simplify()
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Copies attributes by matching field names, so the two field sets may differ in order and
    ''' membership. Source fields with no same-named target field are skipped.
    ''' </summary>
    Public Shared Sub CopyFields(ByVal pInFeat As IFeature, ByVal pOutFBuff As IFeatureBuffer)
        Try
            Dim i, ind As Long
            For i = 0 To pInFeat.Fields.FieldCount - 1
                ind = pOutFBuff.Fields.FindField(pInFeat.Fields.Field(i).Name)
                ' FindField returns -1 when the output buffer has no field of this name.
                If ind > -1 Then
                    ' Fields the buffer does not allow to be edited are skipped, so assigning to
                    ' them cannot raise an error that would abort the remaining fields.
                    If pOutFBuff.Fields.Field(ind).Editable Then
                        ' Null source values are not written, so the target field keeps whatever
                        ' value the buffer already holds.
                        If TypeOf pInFeat.Value(i) Is System.DBNull Then Continue For
                        ' The shape is left for the caller to set, for example after projecting or
                        ' simplifying it.
                        If pInFeat.Fields.Field(i).Type <> esriFieldType.esriFieldTypeGeometry Then
                            pOutFBuff.Value(ind) = pInFeat.Value(i)
                        End If
                    End If
                End If
            Next i
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub


    ''' <summary>
    ''' Honours the layer's current selection. With nothing selected, the cursor covers every
    ''' feature in the class; otherwise it covers only the selected features. Both searches use no
    ''' filter and a non-recycling cursor, so each returned feature is its own object and can be
    ''' kept past the next NextRow call.
    ''' </summary>
    Public Shared Function GetInFCur(ByVal pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer) As IFeatureCursor
        Try
            Dim pFeatSelect As IFeatureSelection


            ' The assignment relies on the feature layer also implementing IFeatureSelection. On
            ' failure, the warning is shown and the function returns Nothing.
            pFeatSelect = pFLayer
            If pFeatSelect.SelectionSet.Count = 0 Then
                GetInFCur = pFLayer.FeatureClass.Search(Nothing, False)
            Else
                Dim pFeatSel As ISelectionSet
                pFeatSel = pFeatSelect.SelectionSet
                ' ISelectionSet.Search returns the cursor through its third argument, which is the
                ' function's own return variable.
                pFeatSel.Search(Nothing, False, GetInFCur)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Cloning through IClone gives an independent copy of the fields, so changing the spatial
    ''' reference below does not alter the source class's schema.
    ''' </summary>
    Public Shared Function GetOutFlds(ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geodatabase.IFields
        Try
            Dim pClone As IClone
            Dim pGeomDefEdit As IGeometryDefEdit


            pClone = pFC.Fields
            GetOutFlds = pClone.Clone
            ' The shape field is found by the class's ShapeFieldName. Its GeometryDef is edited in
            ' place inside the clone, which is what gives the returned fields the new spatial
            ' reference.
            pGeomDefEdit = GetOutFlds.Field(GetOutFlds.FindField(pFC.ShapeFieldName)).GeometryDef
            pGeomDefEdit.SpatialReference = pSpatRef
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Builds a simple feature class named strOutName inside the feature dataset DatasetName, using
    ''' pFlds as its schema and the fixed names OBJECTID and Shape for the OID and shape fields. The
    ''' result is Nothing if any step throws.
    ''' </summary>
    Public Shared Function GetOutFC(ByVal sGDBName As String, ByVal strOutWorkPath As String, ByVal DatasetName As String, ByVal strOutName As String, ByVal pFlds As ESRI.ArcGIS.Geodatabase.IFields, ByVal pShapeType As ESRI.ArcGIS.Geodatabase.esriFeatureType) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Try

            Dim pWrkSpace As IWorkspace
            Dim pFeatWrkSpace As IFeatureWorkspace
            Dim pDataset As IDataset
            Dim pFDB As IFeatureDataset

            pWrkSpace = ApConfig.apProgMgr.pUtils.GetMDBWorkspace(sGDBName, False, strOutWorkPath)
            pFeatWrkSpace = pWrkSpace

            ' The feature dataset is looked up before the old class is deleted, so it becomes the
            ' container for the new class.
            pFDB = ApConfig.apProgMgr.pUtils.GetpDataset(pWrkSpace, DatasetName, esriDatasetType.esriDTAny)

            ' An existing feature class with the output name is deleted first. Without this,
            ' re-running an analysis with the same output name would collide with the earlier
            ' result.
            pDataset = ApConfig.apProgMgr.pUtils.GetpFeatureClassInWorkspace(pFeatWrkSpace, strOutName)
            If Not pDataset Is Nothing Then
                pDataset.Delete()
                pDataset = Nothing
            End If
            GetOutFC = ApConfig.apProgMgr.pUtils.CreateDatasetFeatureClass(pFDB, strOutName, esriFeatureType.esriFTSimple, pShapeType, pFlds, Nothing, Nothing, "", "OBJECTID", "Shape", Nothing, False, False, 0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function


    ''' <summary>
    ''' Copies the files of sourceDir, and with fRecursive its whole subtree, into destDir.
    ''' Subdirectories are created in destDir as they are met. The destination root itself is not
    ''' created here, so it must already exist.
    ''' </summary>
    Public Shared Sub CopyDirectory(ByVal sourceDir As String, ByVal destDir As String, ByVal fRecursive As Boolean, ByVal overWrite As Boolean)
        ' Add trailing separators to the supplied paths if they don't exist.
        If Not sourceDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then sourceDir += System.IO.Path.DirectorySeparatorChar
        ' With trailing separators on both paths, the plain concatenations below form valid child
        ' paths. For example, a destination folder of out becomes out\, and a child named a
        ' becomes out\a.
        If Not destDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then destDir += System.IO.Path.DirectorySeparatorChar

        ' Recursively call the function to copy all subdirectories.
        If fRecursive Then
            Dim dir As String
            For Each dir In System.IO.Directory.GetDirectories(sourceDir)
                ' The last path segment is taken after the final backslash. Paths returned by
                ' GetDirectories have no trailing separator, so this yields the child folder's
                ' name.
                Dim idx As Integer = dir.LastIndexOf("\")
                Dim dirPart As String = dir.Substring(idx + 1, dir.Length - (idx + 1))
                System.IO.Directory.CreateDirectory(destDir + dirPart)
                ' Each recursive call adds trailing separators again to its own arguments, so
                ' passing destDir + dirPart without a separator is fine.
                CopyDirectory(dir, destDir + dirPart, fRecursive, overWrite)
            Next
        End If

        ' Go ahead and copy the files...
        Dim file As String
        For Each file In System.IO.Directory.GetFiles(sourceDir)
            ' Like before, extract  the file name from the path.
            Dim idx As Integer = file.LastIndexOf("\")
            Dim filePart As String = file.Substring(idx + 1, file.Length - (idx + 1))
            Try
                ' See if the file exists, and overwrite it if necessary.
                System.IO.File.Copy(file, destDir + filePart, False)
            Catch ex As Exception
                If overWrite Then
                    ' The first copy refuses to overwrite. Only when it fails, and overWrite is
                    ' set, is the copy retried with overwriting. Any failure with overWrite off is
                    ' ignored and the loop moves to the next file.
                    System.IO.File.Copy(file, destDir + filePart, True)
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Loads the configuration file named by XMLConfig from the folder that holds the running
    ''' assembly, and stores the result in m_pXMLDoc for the XMLDocument property and the lookup
    ''' functions.
    ''' </summary>
    Public Sub LoadXML()
        Dim sPath As String
        Try
            ' Document to be loaded
            sPath = System.Reflection.Assembly.GetExecutingAssembly.Location
            ' Cutting after the last backslash keeps the folder with its trailing separator. For
            ' example, folder\tool.dll becomes folder\, so XMLConfig can be appended directly.
            sPath = Left(sPath, InStrRev(sPath, "\"))
            sPath &= XMLConfig

            ' Create and load the XML document
            m_pXMLDoc = New XmlDocument
            ' With no resolver, Load does not fetch external DTDs or entities that the file
            ' references.
            m_pXMLDoc.XmlResolver = Nothing
            m_pXMLDoc.Load(sPath)
        Catch ex As Exception
            ' On failure the document is cleared, so callers of XMLDocument get Nothing instead of
            ' a partly loaded document.
            m_pXMLDoc = Nothing
            MsgBox("XML document could not be loaded from location" & vbLf & sPath, MsgBoxStyle.OkOnly, Title)
        End Try
    End Sub


    Property XMLDocument()
        Get
            XMLDocument = m_pXMLDoc
        End Get

        Set(ByVal value)
            m_pXMLDoc = value
        End Set
    End Property

    'selects just one attribut given the Node path to it from XML config file
    Public Shared Function GetAttributeValue_DOESNOTWORK(ByVal XMLDoc As XmlDocument, ByVal NodePath As String, ByVal AttributeName As String) As String
        Dim MatchNode, node As XmlNode
        Dim ListOfSubNodes As XmlNodeList
        Dim MatchText As String
        Dim NodeOrAttributeResult As String
        Dim NodeOrAttributeName As String
        Dim retAttributeName As String

        Try
            'get the nodes to read data from
            Dim SelectedNodes As XmlNodeList = XMLDoc.SelectNodes(NodePath)
            For Each MatchNode In SelectedNodes
                MatchText = MatchNode.Attributes.GetNamedItem(AttributeName).Value
                If MatchText = NodeOrAttributeName Then
                    If MatchNode.HasChildNodes Then
                        ListOfSubNodes = MatchNode.ChildNodes
                        For Each node In ListOfSubNodes
                            If node.Name = retAttributeName Then
                                NodeOrAttributeResult = node.InnerText
                                Exit For
                            End If
                        Next
                    End If
                    Exit For
                End If
            Next
            Return NodeOrAttributeResult
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns the named attribute of the first node matched by the XPath in NodePath. If no node
    ''' matches or the attribute is missing, the resulting exception is swallowed and the function
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetAttributeValue(ByVal XMLDoc As XmlDocument, ByVal NodePath As String, ByVal AttributeName As String) As String
        Try
            Dim sAttributeValue As String

            Dim SelectedNode As XmlNode = XMLDoc.SelectSingleNode(NodePath)
            sAttributeValue = SelectedNode.Attributes.GetNamedItem(AttributeName).Value
            Return sAttributeValue
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Looks up ParamName under the configuration node whose Name attribute equals ApFunctionName,
    ''' and falls back to DefaultValue.
    ''' </summary>
    Public Shared Function getParam(ByVal XMLDoc As XmlDocument, ByVal Config As String, ByVal ApFunctionName As String, ByVal ParamName As String, Optional ByVal DefaultValue As String = "") As String
        Dim t0 As Long = DateTime.Now.Ticks()
        Try
            Dim param As String = GetNodeValue(XMLDoc, Config, ApFunctionName, ParamName)
            ' GetNodeValue returns Nothing when nothing matches, and VB's string = treats Nothing
            ' as equal to "". So both a missing entry and an empty element yield DefaultValue.
            If param = "" Then param = DefaultValue
            Return param
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    'Gets the inner text of the node given the node path to it from XML config file
    Public Shared Function GetNodeValue(ByVal XMLDoc As XmlDocument, ByVal NodePath As String, ByVal ApFunctionValue As String, ByVal ItemName As String) As String
        Dim t0 As Long = DateTime.Now.Ticks()
        Dim res, testApFunctionName As String
        Dim ListOfSubNodes As XmlNodeList


        Dim n, child As XmlNode
        Try
            Dim SelectedNodes As XmlNodeList = XMLDoc.SelectNodes(NodePath)

            ' loop all nodes
            For Each n In SelectedNodes
                ' A selected node without a Name attribute makes GetNamedItem return Nothing, so
                ' reading Value throws. The exception is written to the console and the function
                ' returns Nothing.
                testApFunctionName = n.Attributes.GetNamedItem("Name").Value
                ' find node whose attribute of ApFunctionName matches the parameter
                If testApFunctionName = ApFunctionValue Then
                    If n.HasChildNodes Then
                        ' loop to find sub-node to get its inner text
                        ListOfSubNodes = n.ChildNodes
                        For Each child In ListOfSubNodes
                            If child.Name = ItemName Then
                                res = child.InnerText
                                Exit For
                            End If
                        Next
                    End If
                    ' The search stops at the first node whose Name matches, even if it lacks the
                    ' child. A later node with the same Name is never examined. Both comparisons
                    ' are case-sensitive.
                    Exit For
                End If
            Next
            Return res
        Catch ex As Exception
            Console.Write(ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Despite the parameter name, DomainName is compared with each code's description, not with
    ''' the domain's name. The comparison ignores case, and the matching code value is returned as a
    ''' string. For example, descriptions Open and Closed with codes 1 and 2 make "closed" return
    ''' "2". The result is "" when nothing matches or reading the domain fails.
    ''' </summary>
    Public Shared Function ReturnCodedValueDomainCode2(ByVal codedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain, ByVal DomainName As String) As String
        Dim blnFind As Boolean
        Dim j As Integer

        Try
            With codedValueDomain
                Try
                    For j = 0 To .CodeCount - 1
                        If StrComp(DomainName, .Name(j), vbTextCompare) = 0 Then
                            blnFind = True
                            ' The first matching description wins if several differ only in case.
                            Return CStr(.Value(j))
                        End If
                    Next j
                    If Not blnFind Then
                        ReturnCodedValueDomainCode2 = ""
                        Exit Function
                    End If
                Catch ex As Exception
                    ReturnCodedValueDomainCode2 = ""
                    Exit Function
                End Try
            End With
        Finally
        End Try

    End Function


    ''' <summary>
    ''' Returns a Hashtable that maps each description of the named coded value domain to its code,
    ''' and appends each code to the combo box. An empty name or a missing combo box returns Nothing
    ''' and leaves the combo box unchanged.
    ''' </summary>
    Public Shared Function GetDomain(ByRef pComboBox As System.Windows.Forms.ComboBox, ByVal sDomainName As String, ByVal pWorkspace As IWorkspace) As System.Collections.Hashtable
        Try
            If sDomainName.Length = 0 Then
                GetDomain = Nothing
                Exit Function
            End If

            If pComboBox Is Nothing Then
                GetDomain = Nothing
                Exit Function
            End If

            'get codedvalues in gdb ty
            Dim pHash As New Collections.Hashtable
            Dim pWksDomains As IWorkspaceDomains
            Dim pCVDomain As ICodedValueDomain
            Dim pDomain As IDomain

            pWksDomains = pWorkspace
            pDomain = pWksDomains.DomainByName(sDomainName)
            ' If the domain is missing or is not a coded value domain, this cast or the loop below
            ' throws. The exception is swallowed and the function returns Nothing.
            pCVDomain = pDomain

            Dim j As Integer
            With pCVDomain
                For j = 0 To .CodeCount - 1
                    ' Hashtable.Add throws on a repeated description. In that case the combo box
                    ' keeps the codes added so far and the function returns Nothing.
                    pHash.Add(.Name(j), .Value(j))
                    pComboBox.Items.Add(.Value(j))
                Next j
            End With

            GetDomain = pHash
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the workspace of the first top-level feature layer in the map. Group layers are not
    ''' IFeatureLayer, so layers nested inside them are not considered. With no feature layer the
    ''' function returns Nothing and shows no message; the message appears only when an exception
    ''' occurs.
    ''' </summary>
    Public Shared Function GetWorkspace(ByRef pMap As ESRI.ArcGIS.Carto.IMap) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim i As Integer
        Dim pDataset As IDataset
        Dim pFeatClass As IFeatureClass
        Dim pFeatLayer As IFeatureLayer
        Dim pLayer As ILayer
        Try
            For i = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is IFeatureLayer Then
                    pFeatLayer = pLayer
                    pFeatClass = pFeatLayer.FeatureClass
                    pDataset = pFeatClass
                    Return pDataset.Workspace
                End If
            Next i
        Catch ex As Exception
            GetWorkspace = Nothing
            MsgBox("Failed to get workspace", MsgBoxStyle.OkOnly, Title)
        End Try
    End Function

    '''<summary>Add coded value domain entry to combobox</summary>
    Public Shared Sub AddDomain2ComboBox(ByRef pComboBox As System.Windows.Forms.ComboBox, ByVal sDomainName As String, ByVal pWorkspace As IWorkspace, Optional ByVal SelectFirstItem As Boolean = True, Optional ByVal IsSorted As Boolean = True)
        Try
            Dim i As Integer
            If sDomainName.Length = 0 Then Exit Sub
            If pComboBox Is Nothing Then Exit Sub

            Dim pHash As New Collections.Hashtable
            Dim pWksDomains As IWorkspaceDomains
            Dim pCVDomain As ICodedValueDomain
            Dim pDomain As IDomain

            pWksDomains = pWorkspace
            pDomain = pWksDomains.DomainByName(sDomainName)
            pCVDomain = pDomain

            With pCVDomain
                For i = 0 To .CodeCount - 1
                    ' Add throws on a repeated description, and the empty Catch then leaves the
                    ' combo box unchanged.
                    pHash.Add(.Name(i), .Value(i))
                Next i
            End With

            Dim arrList As ArrayList = ImpactUtilities.HashtableValues2ArrayList(pHash)
            ' An empty domain gives an upper bound of -1, which creates a zero-length array, so
            ' AddRange adds nothing.
            Dim objVals(arrList.Count - 1) As Object
            For i = 0 To arrList.Count - 1
                objVals(i) = arrList(i)
            Next i
            pComboBox.Items.AddRange(objVals)
            ' Hashtable order is not defined, so Sorted is the only thing that fixes display
            ' order. Setting it to True also sorts the items already added, so index 0 below is
            ' the first sorted item.
            pComboBox.Sorted = IsSorted
            If SelectFirstItem Then
                If pComboBox.Items.Count > 0 Then pComboBox.SelectedIndex = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the target's items with the source's items, adding the same object references in
    ''' the same order. Sorted is applied after the copy, so True re-sorts the target, while False
    ''' keeps source order only if the target was not already sorted.
    ''' </summary>
    Public Shared Sub CopyItemsFromCombo2Combo(ByVal SourceCombo As System.Windows.Forms.ComboBox, ByVal TargetCombo As System.Windows.Forms.ComboBox, Optional ByVal FirstItemSelected As Boolean = False, Optional ByVal IsSorted As Boolean = False)
        Try
            Dim i As Integer

            TargetCombo.Items.Clear()
            For i = 0 To SourceCombo.Items.Count - 1
                TargetCombo.Items.Add(SourceCombo.Items.Item(i))
            Next i
            TargetCombo.Sorted = IsSorted

            If FirstItemSelected Then
                If TargetCombo.Items.Count > 0 Then TargetCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same copy as CopyItemsFromCombo2Combo, but it leaves the target's Sorted setting as it is.
    ''' </summary>
    Public Shared Sub CopyItemsFromCombo2Combo1(ByVal SourceCombo As System.Windows.Forms.ComboBox, ByVal TargetCombo As System.Windows.Forms.ComboBox, ByVal SelectedFirstItem As Boolean)
        Try
            Dim i As Integer

            TargetCombo.Items.Clear()
            For i = 0 To SourceCombo.Items.Count - 1
                TargetCombo.Items.Add(SourceCombo.Items.Item(i))
            Next i

            If SelectedFirstItem Then
                If TargetCombo.Items.Count > 0 Then TargetCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Add the values of two fields to a combobox</summary>
    ''' <param name="SelectFirstItem">If true then sets selected index to first item in combo</param>
    Public Shared Sub AddTwoFields2ComboBox(ByVal SourceField1 As String, ByVal SourceField2 As String, ByVal SourceTable As ITable, ByRef pComboBox As System.Windows.Forms.ComboBox, Optional ByVal SelectFirstItem As Boolean = True)
        Try
            Dim i As Integer
            Dim found As Boolean = False
            Dim pCursor As ICursor

            pComboBox.Items.Clear()

            If SourceTable Is Nothing Then
                Exit Sub
            End If

            Dim iFld1 As Integer = SourceTable.FindField(SourceField1)
            Dim iFld2 As Integer = SourceTable.FindField(SourceField2)
            ' FindField returns -1 for a missing field.
            If Not (iFld1 > -1 And iFld2 > -1) Then Exit Sub

            Dim sVal As String
            ' The whole table is read with no filter, so the run time grows with the table's row
            ' count.
            pCursor = SourceTable.Search(Nothing, False)
            Dim pRow As IRow = pCursor.NextRow()

            Do While Not pRow Is Nothing
                    If Not (TypeOf pRow.Value(iFld1) Is System.DBNull) AndAlso Not (TypeOf pRow.Value(iFld2) Is System.DBNull) Then
                        sVal = pRow.Value(iFld1)
                        sVal = sVal & " " & CStr(pRow.Value(iFld2))
                        pComboBox.Items.Add(sVal)
                    End If

                    pRow = pCursor.NextRow()
            Loop


            If SelectFirstItem Then
                If pComboBox.Items.Count > 0 Then pComboBox.SelectedIndex = 0
            End If

            If Not pCursor Is Nothing Then
                ' Releasing the COM cursor explicitly frees its hold on the table now instead of
                ' waiting for garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            'Only use this for queries where the rowcount is small
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>Add unique values to a combobox</summary>
    Public Shared Sub AddUniqueFieldValues2ComboBox(ByVal SourceField As String, ByVal SourceTable As ITable, ByRef pComboBox As System.Windows.Forms.ComboBox, Optional ByVal IsSorted As Boolean = True)
        Try
            Dim i As Integer
            Dim found As Boolean = False
            Dim pCursor As ICursor
            Dim arrList As New ArrayList

            pComboBox.Items.Clear()

            If Not SourceTable Is Nothing Then
                Dim iFld As Integer = SourceTable.FindField(SourceField)
                If iFld > -1 Then
                    Dim sVal As String
                    pCursor = SourceTable.Search(Nothing, False)
                    Dim pRow As IRow = pCursor.NextRow()

                    Do While Not pRow Is Nothing
                        If Not (TypeOf pRow.Value(iFld) Is System.DBNull) Then
                            sVal = pRow.Value(iFld)
                            If Not arrList.Contains(sVal) Then
                                arrList.Add(sVal)
                                pComboBox.Items.Add(sVal)
                            End If
                        End If

                        pRow = pCursor.NextRow()
                    Loop
                End If
            End If
            pComboBox.Sorted = IsSorted

            ' The first item is always selected when there is one; this helper has no option to
            ' skip it.
            If pComboBox.Items.Count > 0 Then
                pComboBox.SelectedIndex = 0
            End If

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            'Only use this for queries where the rowcount is small
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Adds every non-null value of SourceField from the rows that QF selects, keeping duplicates.
    ''' A Nothing filter means all rows. The combo box is cleared first, then filled in a single
    ''' AddRange call.
    ''' </summary>
    Public Shared Sub AddField2ComboBox(ByVal SourceField As String, ByVal SourceTable As ITable, ByRef pComboBox As System.Windows.Forms.ComboBox, Optional ByVal SelectFirstItem As Boolean = True, Optional ByVal IsSorted As Boolean = True, Optional ByVal QF As IQueryFilter = Nothing)
        Try
            Dim i, RowCount As Integer
            Dim objVals() As Object
            Dim pCursor As ICursor

            RowCount = SourceTable.RowCount(QF)
            Dim arrList As New ArrayList

            pComboBox.Items.Clear()

            If Not SourceTable Is Nothing Then
                Dim iFld As Integer = SourceTable.FindField(SourceField)
                If iFld > -1 Then
                    Dim sVal As String
                    pCursor = SourceTable.Search(QF, False)
                    Dim pRow As IRow = pCursor.NextRow()

                    Do While Not pRow Is Nothing
                        If Not (TypeOf pRow.Value(iFld) Is System.DBNull) Then
                            sVal = pRow.Value(iFld)
                            arrList.Add(sVal)
                        End If

                        pRow = pCursor.NextRow()
                    Loop
                End If
            End If

            ' With no values the upper bound is -1, which creates a zero-length array, so AddRange
            ' adds nothing and no item is selected.
            ReDim objVals(arrList.Count - 1)

            For i = 0 To arrList.Count - 1
                objVals(i) = arrList(i)
            Next i
            pComboBox.Items.AddRange(objVals)

            pComboBox.Sorted = IsSorted

            If SelectFirstItem Then
                If pComboBox.Items.Count > 0 Then
                    pComboBox.SelectedIndex = 0
                End If
            End If

            ' pCursor stays Nothing when the table or field is missing, so only a cursor that was
            ' actually opened is released.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            'Only use this for queries where the rowcount is small
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

End Class

' Shows a two-column name/value grid of attributes and lets the user adjust them before the caller
' reads them back. The caller sets the shared fields first: the field list, layer, selected and
' neighbouring features, direction, elevation, HydroID and object class. The Load handler then
' builds one row per ApField, takes each value from the source named in that field's
' AdditionalParams, and marks the row read-only or editable. Rows bound to a coded-value domain
' are registered so that clicking one lays a dropdown over its value cell; PopulateComboBox fills
' it and the chosen text is written back on validation. OK only hides the form, leaving
' m_attributesTable readable, while Cancel clears the global form references and closes it.
Imports System.Collections.Hashtable
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ApFramework9
Imports ESRI.APWR.ApHydro

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Public Class frmEditAttributes

    ''' <summary>
    ''' Shared inputs from here down to m_objectClass are set by the caller before the form loads
    ''' and keep their values across instances of the form.
    ''' </summary>
    Public Shared m_apFields As ApFields
    Public Shared m_map As IMap
    Public Shared m_upstream As Boolean
    Public Shared m_hepApLayer As ApLayer
    Public Shared m_elevation As Double
    ''' <summary>
    ''' Held as Object so it can carry DBNull from the table as well as a number; in the "Max"
    ''' branch it is only recomputed for upstream rows, so a downstream row reuses whatever value is
    ''' already here.
    ''' </summary>
    Public Shared m_subelementIndexCount As Object
    Public Shared m_selectedFeature As IFeature
    Public Shared m_hydroID As Long
    Public Shared m_usFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Public Shared m_dsFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Public Shared m_hepLineFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Public Shared m_objectClass As IObjectClass
    ''' <summary>
    ''' A single dropdown placed over the value cell of whichever domain-backed row was clicked; it
    ''' is added to the grid's own Controls during Load.
    ''' </summary>
    Private WithEvents m_combobox As New ComboBox
    Private m_gpUtilities As GPUtilities = New GPUtilities
    ''' <summary>
    ''' Public so the caller can read the edited name/value rows after OK hides the form.
    ''' </summary>
    Public m_attributesTable As DataTable

    Private WithEvents m_dataSet As DataSet

    ''' <summary>
    ''' Keys are row indices whose value cell gets the dropdown; the value is unused.
    ''' </summary>
    Dim m_comboHash As New System.Collections.Hashtable
    ''' <summary>
    ''' Row of the last click, used by the Validating handler to know which cell receives the
    ''' dropdown text.
    ''' </summary>
    Dim m_currRowIndex As Long
    ''' <summary>
    ''' Row index of the "SubElementType" entry, whose value names the subtype used to look up the
    ''' PointType domain.
    ''' </summary>
    Dim m_subtypeRowNumber As Long
    Dim m_pointtypeRowNumber As Long
    Dim m_helptopic As String = "::/ARCHYDRO_rtf/Create_HEP"

    ''' <summary>
    ''' Row index to workspace domain name, for rows whose field has no domain of its own but whose
    ''' ApField names one.
    ''' </summary>
    Dim m_domainHash As New Hashtable

    ''' <summary>
    ''' Opens the dropdown only for registered rows. Visible is set after PopulateComboBox because
    ''' setting SelectedIndex there raises TextChanged, which hides the box; any exception, such as
    ''' having no current row, is ignored.
    ''' </summary>
    Private Sub dgrdFeatures_CellMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgrdFeatures.CellMouseClick

        Try
            Dim dataGridView As DataGridView = CType(sender, DataGridView)
            m_currRowIndex = dataGridView.CurrentRow.Index

            If (m_comboHash.Contains(dgrdFeatures.CurrentCell.RowIndex)) Then
                Dim success As Boolean
                success = PopulateComboBox(dataGridView.CurrentRow.Index)
                ' An empty list means no coded domain was found, so the plain cell stays in place.
                If (success = True) AndAlso m_combobox.Items.Count > 0 Then
                    m_combobox.Visible = True
                End If
            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the dropdown for one row from a coded-value domain, moves it over column 1 of that
    ''' row, and copies the first entry into the cell. It returns True even when no domain was
    ''' found, leaving the list empty, and returns False on any exception.
    ''' </summary>
    Private Function PopulateComboBox(ByVal rowIndex As Long) As Boolean
        Dim pDoms As IWorkspaceDomains = Nothing
        Try


            If m_combobox IsNot Nothing Then
                m_combobox.Items.Clear()
            End If
     
            Dim dataGridViewRow As DataGridViewRow = dgrdFeatures.Rows(rowIndex)
            Dim pCodedDomain As ICodedValueDomain
            ' The PointType row of a feature class takes its domain from the subtype, so its list
            ' changes with the value currently in the subtype row.
            If TypeOf m_objectClass Is IFeatureClass AndAlso rowIndex = m_pointtypeRowNumber Then
                'Use value of the PointType index to get coded domain coming from the subtype
                Dim pSubTypes As ISubtypes = CType(m_objectClass, ISubtypes)
                Dim subTypecode As Long
                Dim defaultSubtypename As String
                ' For the PointType row of a feature class, the list comes from its field under
                ' the currently entered subtype. Other rows use their field's own domain below.
                subTypecode = GDBHelper.ReturnSubTypeCode(pSubTypes, CType(m_attributesTable.Rows(m_subtypeRowNumber)("ATTRIBUTE VALUE"), String), defaultSubtypename)
                pCodedDomain = CType(pSubTypes.Domain(subTypecode, CType(m_attributesTable.Rows(m_pointtypeRowNumber)("ATTRIBUTE NAME"), String)), ICodedValueDomain)
               
            Else
                ' Column 0 holds the field name; FindField gives -1 for an unknown name, and the
                ' resulting failure lands in the Catch and returns False.
                Dim fieldIndex As Long = m_objectClass.Fields.FindField(CType(dataGridViewRow.Cells(0).Value, String))
                pCodedDomain = CType(m_objectClass.Fields.Field(fieldIndex).Domain, ICodedValueDomain)
            End If

            ' Falls back to the workspace domain that Load recorded for this row in m_domainHash.
            If pCodedDomain Is Nothing Then

                Dim repDomainName As String = ApConfigG.HashtableGetString(m_domainHash, rowIndex, "")
                If repDomainName <> "" Then
                    Dim pDsDomain As IDataset = CType(m_objectClass, IDataset)
                    pDoms = pDsDomain.Workspace
                    pCodedDomain = CType(pDoms.DomainByName(repDomainName), ICodedValueDomain)
                End If
            End If

            If Not pCodedDomain Is Nothing Then

                Dim index As Integer

                ' Lists the domain's descriptive names rather than its codes, so the grid stores
                ' descriptions.
                For index = 0 To pCodedDomain.CodeCount - 1
                    m_combobox.Items.Add(pCodedDomain.Name(index))
                Next index
                m_combobox.SelectedIndex = 0
    
                ' The box is a child of the grid, so the cell rectangle's grid-relative
                ' coordinates place it directly over the value cell.
                m_combobox.Left = dgrdFeatures.GetCellDisplayRectangle(1, rowIndex, False).Left
                m_combobox.Top = dgrdFeatures.GetCellDisplayRectangle(1, rowIndex, False).Top
                m_combobox.SelectedIndex = 0
                m_combobox.Width = dgrdFeatures.Columns(1).Width
                ' Overwrites the cell with the first entry as soon as the list opens, before the
                ' user picks anything.
                dataGridViewRow.Cells(1).Value = m_combobox.Text

            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            If pDoms IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDoms)
                pDoms = Nothing
            End If
        End Try



    End Function


    ''' <summary>
    ''' Builds the name/value table in m_apFields order. Each field's AdditionalParams must hold at
    ''' least three ';'-separated "key=value" parts: the first value picks the source, the second
    ''' names a source field, and the third, "True" or otherwise, decides read-only. A malformed
    ''' entry throws, and the Catch shows the error and stops the load.
    ''' </summary>
    Private Sub frmFeaturesToRaster_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim cursor As ICursor = Nothing
        Dim workspace As IWorkspace = Nothing
        Try
            ' The HEP layer's feature class is used both for the "Max" query and for the workspace
            ' whose domains serve the "Domain" fallback.
            Dim fBaseLayer As IFeatureLayer = CType(m_hepApLayer.pLayer, IFeatureLayer)
            Dim fc As IFeatureClass = fBaseLayer.FeatureClass()

            Dim ds As IDataset = CType(fc, IDataset)
            workspace = ds.Workspace
            Dim pDoms As IWorkspaceDomains2
            pDoms = CType(workspace, IWorkspaceDomains2)

            m_dataSet = New DataSet("FormDataSet")

            '*** use first table from data set, to display parameter/value pair
            m_attributesTable = New DataTable("HEPRows")
            m_attributesTable.Columns.Add("ATTRIBUTE NAME")
            m_attributesTable.Columns.Add("ATTRIBUTE VALUE")

            m_dataSet.Tables.Add(m_attributesTable)
            ' Row index to read-only flag, filled once per field so its keys run 0 to n-1.
            Dim m_fieldDefaultHash As New Hashtable

            Dim row As DataRow
            Dim apField As ApField
            Dim index As Integer

            ' index advances once per field, so it always equals the position of the row being
            ' built.
            For Each apField In m_apFields
                Dim paramValuePair As String()
                Dim param1_valuePair As String()
                Dim paramValue1 As String
                Dim paramValue2 As String
                Dim addparams As String()
                Dim addparamsValue As String

                row = m_attributesTable.NewRow()
                row("ATTRIBUTE NAME") = CType(apField, ApField).Name
                'Extract value for selection based on FIELD NAME
                'additional parameters can change this behavior

                addparamsValue = CType(apField, ApField).AdditionalParams
                addparams = addparamsValue.Split(";")
                paramValuePair = addparams(0).Split("=")
                paramValue1 = paramValuePair(1)

                param1_valuePair = addparams(1).Split("=")
                paramValue2 = param1_valuePair(1)

                ' "Selection" copies the named field from the selected feature, but the JUNCTIONID
                ' and HYDROEDGEID tags are forced to "Null" unless the feature is a point or a
                ' polyline respectively.
                If paramValue1 = "Selection" Then

                    If Not m_selectedFeature Is Nothing Then
                        Dim fieldIndex As Long
                        fieldIndex = m_selectedFeature.Fields.FindField(paramValue2)

                        If Not fieldIndex = -1 Then
                            row("ATTRIBUTE VALUE") = m_selectedFeature.Value(fieldIndex)

                        End If
                        'HACK to suppress default values under certain conditions
                        If CType(apField, ApField).TagName = "JUNCTIONID" Then
                            If CType(m_selectedFeature, IFeature).Shape.GeometryType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                                row("ATTRIBUTE VALUE") = "Null"
                            End If
                        End If
                        If CType(apField, ApField).TagName = "HYDROEDGEID" Then

                            If CType(m_selectedFeature, IFeature).Shape.GeometryType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                                row("ATTRIBUTE VALUE") = "Null"
                            End If
                        End If
                    End If
                ElseIf paramValue1 = "SubElementType" Then
                    ' The subtype name comes from the help-list form's combo box; this row must
                    ' come before the PointType row, which reads it back by m_subtypeRowNumber.
                    row("ATTRIBUTE VALUE") = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
                    m_subtypeRowNumber = index

                ElseIf paramValue1 = "PointType" Then
                    ' PIPE and BARREL get a fixed invert label chosen by direction, and WEIR gets
                    ' "Weir Crest"; any other type gets an editable dropdown defaulting to the
                    ' first name in the subtype's domain.
                    If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) = 0 _
                        Or StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) = 0 Then
                        If m_upstream Then
                            row("ATTRIBUTE VALUE") = "Upstream Invert of Culvert"
                        Else 'downstream
                            row("ATTRIBUTE VALUE") = "Downstream Invert of Culvert"
                        End If
                    ElseIf StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "WEIR", CompareMethod.Text) = 0 Then
                        row("ATTRIBUTE VALUE") = "Weir Crest"
                    Else
                        m_comboHash.Add(index, index) 'for combobox dropdown list
                        m_pointtypeRowNumber = index
                        If TypeOf m_objectClass Is IFeatureClass Then
                            Dim pSubTypes As ISubtypes = CType(m_objectClass, ISubtypes)
                            Dim subTypecode As Long
                            Dim defaultSubtypename As String
                            subTypecode = GDBHelper.ReturnSubTypeCode(pSubTypes, CType(m_attributesTable.Rows(m_subtypeRowNumber)("ATTRIBUTE VALUE"), String), defaultSubtypename)

                            Dim pCodedDomain As ICodedValueDomain
                            pCodedDomain = CType(pSubTypes.Domain(subTypecode, CType(apField.Name, String)), ICodedValueDomain)

                            If Not pCodedDomain Is Nothing Then
                                row("ATTRIBUTE VALUE") = pCodedDomain.Name(0)
                            End If
                        End If

                    End If

                ElseIf paramValue1 = "Max" Then
                    Dim hydrocode As ApField = m_hepApLayer.Fields.GetApFieldByTagName("HYDROCODE")
                    Dim subelementIndexCnt As ApField = m_hepApLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
                    Dim hydrocodeValue As Object = m_selectedFeature.Value(m_selectedFeature.Fields.FindField(hydrocode.Name))

                    Dim queryfilter As IQueryFilter
                    Dim tableSort As ITableSort
                    Dim feature As IFeature

                    If IsDBNull(hydrocodeValue) = False Then
                        If m_upstream = True Then 'Upstream will be the max

                            tableSort = New TableSort
                            With tableSort
                                .Fields = subelementIndexCnt.Name
                                .Ascending(subelementIndexCnt.Name) = False
                                queryfilter = New QueryFilterClass
                                ' Apostrophes in the hydrocode are doubled so the value stays a
                                ' single quoted SQL literal.
                                queryfilter.WhereClause = hydrocode.Name & " = '" & Replace(CStr(hydrocodeValue), "'", "''") & "'"
                                .QueryFilter = queryfilter
                                .Table = CType(fc, ITable)
                            End With
                            tableSort.Sort(Nothing)
                            cursor = tableSort.Rows
                            feature = cursor.NextRow

                            If Not feature Is Nothing Then
                                m_subelementIndexCount = feature.Value(feature.Fields.FindField(subelementIndexCnt.Name))
                                ' A null top count stays DBNull and is then left out of the row
                                ' below.
                                If Not IsDBNull(m_subelementIndexCount) Then m_subelementIndexCount = m_subelementIndexCount + 1
                            Else
                                m_subelementIndexCount = 1
                            End If
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                            cursor = Nothing

                        End If


                        If Not IsDBNull(m_subelementIndexCount) Then

                            row("ATTRIBUTE VALUE") = m_subelementIndexCount

                        End If

                    End If
                ElseIf paramValue1 = "RawDEM" Then
                    row("ATTRIBUTE VALUE") = m_elevation
                ElseIf paramValue1 = "HydroID" Then
                    row("ATTRIBUTE VALUE") = m_hydroID

                ElseIf paramValue1 = "Domain" Then
                    'for these fields there should be ONLY ONE domain option, or a domain already has been attached to the field

                    Dim fieldIndex As Long
                    fieldIndex = m_objectClass.Fields.FindField(paramValue2)

                    Dim pCodedDomain As ICodedValueDomain

                    pCodedDomain = CType(m_objectClass.Fields.Field(fieldIndex).Domain, ICodedValueDomain)
                    If Not pCodedDomain Is Nothing Then
                        row("ATTRIBUTE VALUE") = pCodedDomain.Name(0)
                        m_comboHash.Add(index, index) 'for combobox dropdown list

                    Else
                        Dim repDomainName As String = apField.DomainName
                        If (repDomainName <> "") Then
                            pCodedDomain = CType(pDoms.DomainByName(repDomainName), ICodedValueDomain)
                            If Not pCodedDomain Is Nothing Then
                                row("ATTRIBUTE VALUE") = pCodedDomain.Name(0)
                                m_comboHash.Add(index, index) 'for combobox dropdown list

                                ApConfigG.HashtableAddValue(m_domainHash, index, repDomainName, True)
                            End If
                        End If
                    End If


                ElseIf paramValue1 = "USHEP" Or paramValue1 = "HEP" Then
                    If Not m_usFeature Is Nothing Then
                        Dim fieldIndex As Long
                        fieldIndex = m_usFeature.Fields.FindField(paramValue2)
                        If Not fieldIndex = -1 Then
                            row("ATTRIBUTE VALUE") = m_usFeature.Value(fieldIndex)
                        End If
                    End If
                ElseIf paramValue1 = "DSHEP" Then
                    If Not m_dsFeature Is Nothing Then
                        Dim fieldIndex As Long
                        fieldIndex = m_dsFeature.Fields.FindField(paramValue2)
                        If Not fieldIndex = -1 Then
                            row("ATTRIBUTE VALUE") = m_dsFeature.Value(fieldIndex)
                        End If
                    End If
                ElseIf paramValue1 = "HEPLine" Then
                    'need to find the adjacent hydro line with the same HydroID, first check if the hydroID with an EDGEID is an MANUAL HEP, if not grab the edges
                    If Not m_hepLineFeature Is Nothing Then
                        Dim fieldIndex As Long
                        fieldIndex = m_hepLineFeature.Fields.FindField(paramValue2)

                        If Not fieldIndex = -1 Then

                            Dim edgeid As Object = m_hepLineFeature.Value(fieldIndex)
                            ' Non-integer numbers are rounded to the ApField's decimal count; for
                            ' example, 12.3456 with Decimals 2 becomes 12.35, while whole numbers
                            ' pass through unchanged.
                            If IsNumeric(edgeid) AndAlso Int(edgeid) <> CType(edgeid, Double) Then
                                edgeid = Math.Round(CType(edgeid, Double), apField.Decimals)

                            End If

                            row("ATTRIBUTE VALUE") = edgeid
                        End If



                    End If

                End If
                ' The third parameter is the read-only flag; paramValue1 still holds the source
                ' key for the checks below.
                paramValuePair = addparams(2).Split("=")
                paramValue2 = paramValuePair(1)

                m_attributesTable.Rows.Add(row)
                ' Each row is committed as it is added, so the table starts with no pending
                ' changes.
                m_attributesTable.AcceptChanges()
                dgrdFeatures.Refresh()
                ' Read-only rows are those flagged "True", except a PointType row for any type
                ' other than PIPE, BARREL or WEIR, which stays editable so its dropdown can be
                ' used.
                If paramValue2 = "True" Then
                    If paramValue1 = "PointType" Then 'pulldown editing
                        If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) = 0 _
          Or StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) = 0 _
          Or StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "WEIR", CompareMethod.Text) = 0 Then
                            m_fieldDefaultHash.Add(index, True)
                        Else
                            m_fieldDefaultHash.Add(index, False)

                        End If

                    Else

                        m_fieldDefaultHash.Add(index, True)
                    End If


                Else
                    m_fieldDefaultHash.Add(index, False)
                End If

                index += 1
            Next apField


            m_combobox.Name = "Field"
            m_combobox.Visible = False
            ' DropDownList restricts the choice to the domain names loaded into the list.
            m_combobox.DropDownStyle = ComboBoxStyle.DropDownList
            m_combobox.CausesValidation = True
            dgrdFeatures.Controls.Add(m_combobox)

            Dim dv As New DataView(m_dataSet.Tables("HEPRows"))
            ' The view blocks adding and deleting rows, so the row count always matches
            ' m_apFields.
            dv.AllowDelete = False
            dv.AllowNew = False
            'Add datasource to the datagrid view
            dgrdFeatures.DataSource = dv
            dgrdFeatures.Columns("ATTRIBUTE NAME").Width = 250
            dgrdFeatures.Columns("ATTRIBUTE VALUE").Width = 250
            'rows must stay in m_apFields order, so the columns can't be sorted
            dgrdFeatures.Columns("ATTRIBUTE NAME").SortMode = DataGridViewColumnSortMode.NotSortable
            dgrdFeatures.Columns("ATTRIBUTE VALUE").SortMode = DataGridViewColumnSortMode.NotSortable
            'Set flags on rows that are set ReadOnly for editing
            Dim i As Integer
            For i = 0 To m_fieldDefaultHash.Count - 1
                Dim readOnlyflag As String
                ' The Boolean flag passes through a String ("True"/"False") before being applied
                ' to the row.
                readOnlyflag = m_fieldDefaultHash(i)
                dgrdFeatures.Rows(i).ReadOnly() = readOnlyflag
                If CType(readOnlyflag, Boolean) = True Then

                    dgrdFeatures.Rows(i).Cells(1).Style.BackColor = Color.LightGray

                End If

            Next

            ' Starts on the last row's value cell; with no fields, index is 0 and Rows(-1) throws
            ' into the Catch.
            dgrdFeatures.CurrentCell = dgrdFeatures.Rows(index - 1).Cells(1)
            'Set size of form
            dgrdFeatures.Height() = index * 30
            Me.Height = dgrdFeatures.Height + 125


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' The cursor is released here too, in case an exception skipped its release in the
            ' "Max" branch.
            If cursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            If workspace IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(workspace)
                workspace = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Drops the global references to both edit-attribute forms before closing, so the caller no
    ''' longer finds a form to read from.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES = Nothing
        ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES = Nothing
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only hides the form, so it and its attribute table stay alive for the caller to read.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Any change of text, including the SelectedIndex set while filling the list, hides the
    ''' dropdown.
    ''' </summary>
    Private Sub m_combobox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_combobox.TextChanged
        m_combobox.Visible = False
    End Sub

    ''' <summary>
    ''' Copies the dropdown text into the value cell of the row last clicked, since the box itself
    ''' is not bound to the grid.
    ''' </summary>
    Private Sub m_combobox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_combobox.Validating

        Dim row As DataGridViewRow = dgrdFeatures.Rows(m_currRowIndex)
        row.Cells(1).Value = m_combobox.Text
        m_combobox.Visible = False

    End Sub

    ''' <summary>
    ''' The dropdown sits at fixed coordinates and would not follow its cell, so scrolling hides it.
    ''' </summary>
    Private Sub dgrdFeatures_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles dgrdFeatures.Scroll

        m_combobox.Visible = False

    End Sub

    ''' <summary>
    ''' Opens the application's help file, found beside the application path, at this form's topic.
    ''' </summary>
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim apUtils As ApUtilsGen = ApConfig.apProgMgr.pUtils
        apUtils.OpenHelpFile(0, ApConfigG.getAppPath() & ApConfig.helpFileName, m_helptopic)
    End Sub

End Class

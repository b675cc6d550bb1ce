Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ApFramework9

''' <summary>
''' The work half of Batch Deposition, which is in no file: written from its caller (PlotDepositionWp), the
''' layers it hands on (StudyArea, ModelGrid, ExtentLayer, BatchGraphValues), frmBatchDeposition, the keys
''' ApConfigIXDEZO names for the form's settings, the source, boundary and group lists and GetBoundaryRange of
''' this class, and the stored queries Display Deposition runs. For every study-area feature the deposition of
''' each source within it (its cells' deposition times their area fractions; the sources of a group as one
''' row) and the two ends of the boundary (background) range are written to BatchGraphValues under the
''' feature's value of the chosen ID field; unless Create Result Table Only is checked, its pie chart picture
''' and its map are exported into the output folder as ID_PieChart and ID_Map in the chosen format.
''' </summary>
Partial Public Class BatchDeposition
    ''' <summary>
    ''' Maps each export format the form offers to the extension of the map file. Export refuses any
    ''' format that is not a key here. The pie chart file uses .png for SVG and TIFF.
    ''' </summary>
    Private Shared ReadOnly FileExtensions As New Hashtable From {{"Bitmap", ".bmp"}, {"GIF", ".gif"}, {"JPEG", ".jpg"}, {"PDF", ".pdf"}, {"PNG", ".png"}, {"SVG", ".svg"}, {"TIFF", ".tif"}}

    ''' <summary>
    ''' Returns the number of result rows written. It returns 0 when the dialog is cancelled and -1
    ''' on failure, with msgReturn holding the error. Settings are saved right after the dialog, so
    ''' they persist even when a later step fails.
    ''' </summary>
    Public Function PlotDepositionWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim studyArea As IFeatureLayer = apLayers.GetApLayerByTagName("StudyArea").pLayer
        Dim extentLayer As IFeatureLayer = apLayers.GetApLayerByTagName("ExtentLayer").pLayer
        Dim frm As New frmBatchDeposition
        LoadSettings(frm, studyArea, extentLayer)
        frm.ShowDialog()
        If frm.m_cancel Then Return 0
        SaveSettings(frm)

        Dim apResult As ApLayer = apLayers.GetApLayerByTagName("BatchGraphValues")
        Dim resultTable As ITable = apResult.pTable
        ' The field indexes read next come from apResult.Fields after this call against the result
        ' table.
        apResult.Fields.UpdateFieldsIndex2(resultTable)
        Dim iArea As Integer = apResult.Fields.GetApFieldByTagName("AREA_ID").index
        Dim iName As Integer = apResult.Fields.GetApFieldByTagName("SOURCE_NAME").index
        Dim iValue As Integer = apResult.Fields.GetApFieldByTagName("CELL_VALUE").index
        ' The stored queries have "TableName" replaced by this name. A study area class named
        ' Counties gives Counties_INT.
        Dim intersectTable As String = CType(studyArea.FeatureClass, IDataset).Name & "_INT"
        ' The ID field is checked before anything is deleted or computed; FindField gives -1 for a
        ' name the class does not have.
        Dim iID As Integer = studyArea.FeatureClass.FindField(frm.cboIDField.Text)
        If iID < 0 Then
            msgReturn = "The Study Area ID Field " & frm.cboIDField.Text & " is not a field of " & studyArea.Name & "."
            Return -1
        End If
        Try
            ' LoadLists throws when a stored query is not defined or a database call fails. Either
            ' way the run ends here with -1, before the result table is touched.
            LoadLists()
        Catch ex As Exception
            msgReturn = ex.Message
            Return -1
        End Try
        ' The cell area stays a string because it is spliced into SQL text by Replace. A missing
        ' or non-numeric setting falls back to "144".
        Dim cellAreaKm2 As String = Param(ApConfigIXDEZO.K_EPAXMLCELLAREAKM2, "144")
        If Not IsNumeric(cellAreaKm2) Then cellAreaKm2 = "144"
        ' Source IDs 1, 4 and 7 give "(1,4,7)"; an empty source list gives "()".
        Dim allSourceIDString As String = "(" & String.Join(",", m_sourceDescList.Keys.Cast(Of Object)()) & ")"
        ' SortedList keeps its keys in order, so this is the lowest boundary ID, or -999 when
        ' there are no boundaries.
        Dim firstBoundary As Long = If(m_bndDescList.Count > 0, CLng(m_bndDescList.GetKey(0)), -999)

        ' Each batch run replaces the rows of the previous one.
        resultTable.DeleteSearchedRows(Nothing)
        ' The view captures the current extent, layer definition and selection now, before any
        ' feature changes them. The Finally block puts them back.
        Dim view As New BatchView(Me, frm, studyArea, extentLayer)
        Dim areas As Integer = 0, rows As Integer = 0, files As Integer = 0, outside As String = ""
        Dim cursor As IFeatureCursor = studyArea.FeatureClass.Search(Nothing, False)
        Dim feature As IFeature = cursor.NextFeature
        Try
            Do While feature IsNot Nothing
                ' The value of the chosen ID field keys the result rows and names the exported
                ' files.
                Dim areaID As Object = feature.Value(iID)
                m_app.StatusBar.Message(0) = "Batch Deposition: study area " & areaID
                Dim cellIDString As String = ""
                ' The stored text, with TableName replaced, is followed by the feature's OID in
                ' parentheses. The IDs in the first column are built up as "(12,13,20" and closed
                ' below.
                Using reader As DbDataReader = Query(Stored("SelectCellIDs").Replace("TableName", intersectTable) & " (" & feature.OID & ")").ExecuteReader()
                    Do While reader.Read
                        cellIDString &= If(cellIDString = "", "(", ",") & reader.GetValue(0)
                    Loop
                End Using
                ' An area without cells is still counted in areas but gets no rows and no files;
                ' its note is appended to the final message.
                If cellIDString = "" Then
                    outside &= vbCrLf & "Study area " & areaID & " has no cells of the model grid (or needs Intersect Study Area): nothing written for it."
                Else
                    cellIDString &= ")"
                    Dim names As New ArrayList, values As New ArrayList, domainArea As Double
                    ' SetDeposition rebuilds the working tables for this one area. The sum and
                    ' background queries that follow read those tables, so it must run first.
                    SetDeposition(intersectTable, feature.OID, cellIDString, cellAreaKm2, domainArea)
                    ' Each row holds a source ID and its deposition. AddSlice merges sources of
                    ' the same group: sources 4 and 7 in group Power, with 2.5 and 1.0, give one
                    ' slice Power = 3.5.
                    Using reader As DbDataReader = Query(Stored("DepositionSum1") & " " & allSourceIDString & " " & Stored("DepositionSum2")).ExecuteReader()
                        Do While reader.Read
                            AddSlice(names, values, SliceName(CLng(reader.GetValue(0))), CDbl(reader.GetValue(1)))
                        Loop
                    End Using
                    ' The total covers only the source slices; the boundary rows added below are
                    ' not part of it.
                    Dim total As Double = values.Cast(Of Double)().Sum()
                    Dim minValue, maxValue As Double, minID As Long = -1, maxID As Long = -1
                    ' The three placeholders are filled with, for example, "144", "(12,13,20)" and
                    ' the lowest boundary ID.
                    Dim backgroundSQL As String = Stored("ComputeDepositionBackGround").Replace("CellArea", cellAreaKm2).Replace("CellIDString", cellIDString).Replace("BoundaryID", CStr(firstBoundary))
                    GetBoundaryRange(m_connection, Stored("SelectModelBoundaries"), backgroundSQL, firstBoundary, minValue, maxValue, minID, maxID)
                    Dim rowNames As New ArrayList(names), rowValues As New ArrayList(values)
                    ' When both IDs come back equal, only one row is added. Otherwise the min ID
                    ' gets minValue and the max ID gets maxValue. An ID that is not a boundary
                    ' key, such as -1 left unset, adds nothing.
                    For Each id As Long In If(minID = maxID, {minID}, {minID, maxID})
                        If m_bndDescList.ContainsKey(id) Then
                            rowNames.Add(m_bndDescList.Item(id))
                            rowValues.Add(If(id = minID, minValue, maxValue))
                        End If
                    Next
                    ' rowNames and rowValues run in parallel: the source or group slices first,
                    ' then the boundary rows.
                    For i As Integer = 0 To rowNames.Count - 1
                        Dim row As IRow = resultTable.CreateRow
                        row.Value(iArea) = areaID
                        row.Value(iName) = rowNames(i)
                        row.Value(iValue) = rowValues(i)
                        row.Store()
                        rows += 1
                    Next
                    ' With Create Result Table Only checked, nothing is exported and files stays
                    ' 0.
                    If Not frm.checkResultTableOnly.Checked Then
                        ' The total is shown with one decimal and the area with two. The range
                        ' line is added only when a boundary ID was found (minID >= 0).
                        Dim subHeader As String = "Total mercury = " & FormatNumber(total, 1) & " g. Total Area  = " & FormatNumber(domainArea, 2) & " Sq km."
                        If minID >= 0 Then subHeader &= vbCrLf & "Boundary Range  = " & FormatNumber(minValue, 2) & " g - " & FormatNumber(maxValue, 2) & " g"
                        files += view.Export(feature, areaID, names, values, subHeader)
                    End If
                End If
                ' areas counts every feature the cursor returns, including those with no cells.
                areas += 1
                feature = cursor.NextFeature
            Loop
        Catch ex As Exception
            ' A database error adds the hint to run Intersect Study Area first. Rows already
            ' stored for earlier areas stay in the table.
            msgReturn = If(TypeOf ex Is DbException, "You need to run the function Intersect Study Area first." & vbCrLf, "") & ex.Message
            Return -1
        Finally
            ' This runs on success and also on the Return inside the Catch, so the map is always
            ' restored after the loop.
            view.Restore()
        End Try
        ' For example: "Batch Deposition wrote 12 rows for 3 study area features into
        ' BatchGraphValues and 6 files into Maps." Any notes about areas without cells follow.
        msgReturn = "Batch Deposition wrote " & rows & " rows for " & areas & " study area features into " & apResult.Name & If(frm.checkResultTableOnly.Checked, ".", " and " & files & " files into " & frm.txtOutputPath.Text & ".") & outside
        Return rows
    End Function

    ''' <summary>Fills the source, boundary and group lists from the database (the queries Display Deposition runs).</summary>
    Private Sub LoadLists()
        ' All seven lists are cleared first, because SortedList.Add throws on a key that is
        ' already there, as it would on a second run.
        For Each l As SortedList In {m_sourceValueList, m_sourceDescList, m_bndValueList, m_bndDescList, m_groupValueList, m_groupDescList, m_groupSourceIDRef}
            l.Clear()
        Next
        ' Each pair is a stored query tag and a letter that picks the list pair. Value lists are
        ' keyed by description and description lists by ID. A repeated ID or description in one
        ' query makes Add throw.
        For Each q As String() In {New String() {"SelectSources", "S"}, New String() {"SelectBoundaries", "B"}, New String() {"SelectGroups", "G"}}
            Using reader As DbDataReader = Query(Stored(q(0))).ExecuteReader()
                Do While reader.Read
                    Dim id As Long = CLng(reader.GetValue(0)), desc As String = Trim(reader.GetValue(1))
                    Select Case q(1)
                        Case "S" : m_sourceValueList.Add(desc, id) : m_sourceDescList.Add(id, desc)
                        Case "B" : m_bndValueList.Add(desc, id) : m_bndDescList.Add(id, desc)
                        Case Else : m_groupValueList.Add(desc, id) : m_groupDescList.Add(id, desc)
                    End Select
                Loop
            End Using
        Next
        For Each groupID As Long In m_groupDescList.Keys
            ' A new parameterised command is created for each group, with the group ID passed as
            ' @GroupID.
            Dim cmd As DbCommand = Query("SELECT SOURCE_ID FROM GroupIDRef WHERE GROUP_ID = @GroupID")
            Dim p As DbParameter = cmd.CreateParameter()
            p.ParameterName = "GroupID" : p.Value = CInt(groupID)
            cmd.Parameters.Add(p)
            Dim sources As New SortedList
            Using reader As DbDataReader = cmd.ExecuteReader()
                Do While reader.Read
                    ' Assigning by key, unlike Add, collapses a source ID that is listed twice for
                    ' a group instead of throwing.
                    sources(CLng(reader.GetValue(0))) = CLng(reader.GetValue(0))
                Loop
            End Using
            m_groupSourceIDRef.Add(groupID, sources)
        Next
    End Sub

    ''' <summary>The name a source's deposition goes under: its group's, when a group holds it.</summary>
    Private Function SliceName(ByVal sourceID As Long) As String
        ' Groups are tried in ascending ID order, so a source in two groups goes to the lower
        ' group ID. A source in no group keeps its own description.
        For Each groupID As Long In m_groupSourceIDRef.Keys
            If CType(m_groupSourceIDRef.Item(groupID), SortedList).ContainsKey(sourceID) Then Return m_groupDescList.Item(groupID)
        Next
        Return m_sourceDescList.Item(sourceID)
    End Function

    ''' <summary>
    ''' The names are searched in order. A name already present adds its value to that slice; a new
    ''' name appends a slice at the end.
    ''' </summary>
    Private Shared Sub AddSlice(ByVal names As ArrayList, ByVal values As ArrayList, ByVal name As String, ByVal value As Double)
        Dim i As Integer = names.IndexOf(name)
        If i < 0 Then
            names.Add(name)
            values.Add(value)
        Else
            values(i) = CDbl(values(i)) + value
        End If
    End Sub

    ''' <summary>AreaFraction, DepositionSet and DepositionChart of one study area, as Display Deposition makes
    ''' them for its selection; domainArea is the area's size in km2.</summary>
    Private Sub SetDeposition(ByVal intersectTable As String, ByVal oid As Integer, ByVal cellIDString As String, ByVal cellAreaKm2 As String, ByRef domainArea As Double)
        ' Each working table is dropped and then made again for this area, in this order: area
        ' fractions first, then the deposition set, then the chart.
        Query(Stored("DropAreaFraction")).ExecuteNonQuery()
        Query(Stored("ComputeAreaFraction").Replace("TableName", intersectTable).Replace("AreaIDString", "(" & oid & ")")).ExecuteNonQuery()
        ' The scalar from ComputeDomainArea is multiplied by the cell area: 3.5 × 144 gives 504
        ' km2.
        domainArea = CDbl(Query(Stored("ComputeDomainArea")).ExecuteScalar) * CDbl(cellAreaKm2)
        Query(Stored("DropDepositionSet")).ExecuteNonQuery()
        ' The two stored parts are joined with the area's cell ID list, such as "(12,13,20)",
        ' appended at the end.
        Query(Stored("DepositionSet1") & " " & Stored("DepositionSet2") & " " & cellIDString).ExecuteNonQuery()
        Query(Stored("DropDepositionChart")).ExecuteNonQuery()
        Query(Stored("ComputeDepositionChart")).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' An undefined tag throws an ApplicationException naming it; PlotDepositionWk turns that into
    ''' its -1 result.
    ''' </summary>
    Private Function Stored(ByVal tag As String) As String
        Dim sql As String = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, tag)
        If sql = "" Then Throw New ApplicationException("SQL query string " & tag & " is not defined in EPASQLString table in ArcHydro Schema Database!")
        Return sql
    End Function

    Private Function Query(ByVal sql As String) As DbCommand
        Dim cmd As DbCommand = ApConfigIXDEZO.NewCommand(sql, m_connection)
        ' A timeout of 0 lets a long deposition query run without an ADO.NET time limit.
        cmd.CommandTimeout = 0
        Return cmd
    End Function

    ''' <summary>
    ''' Reads a setting stored under the EPA function name in the configuration node, or sDefault
    ''' when it is not set.
    ''' </summary>
    Private Shared Function Param(ByVal key As String, ByVal sDefault As String) As String
        Return ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), ApConfigIXDEZO.K_EPAXMLFUNCTIONNAME, key, sDefault)
    End Function

    ''' <summary>
    ''' Booleans are written as "1" or "0", which is what LoadSettings compares against when it
    ''' reads check boxes back.
    ''' </summary>
    Private Shared Sub SetParam(ByVal key As String, ByVal value As Object)
        ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), ApConfigIXDEZO.K_EPAXMLFUNCTIONNAME, key, If(TypeOf value Is Boolean, If(value, "1", "0"), CStr(value)))
    End Sub

    ''' <summary>The form's fields from the configuration keys, the ID combos from the layers' fields.</summary>
    Private Shared Sub LoadSettings(ByVal frm As frmBatchDeposition, ByVal studyArea As IFeatureLayer, ByVal extentLayer As IFeatureLayer)
        ' Each entry holds a combo, its layer and its settings key. A layer that is Nothing leaves
        ' its combo empty. The stored field name is used if there is one, otherwise the layer's
        ' OID field.
        For Each combo As Object() In {New Object() {frm.cboIDField, studyArea, ApConfigIXDEZO.K_EPAIDFIELDNAME}, New Object() {frm.cboExtentIDField, extentLayer, ApConfigIXDEZO.K_EPAEXTENTIDFIELDNAME}}
            Dim cbo As ComboBox = combo(0), layer As IFeatureLayer = combo(1)
            If layer Is Nothing Then Continue For
            For i As Integer = 0 To layer.FeatureClass.Fields.FieldCount - 1
                cbo.Items.Add(layer.FeatureClass.Fields.Field(i).Name)
            Next
            cbo.Text = Param(combo(2), "")
            If cbo.Text = "" Then cbo.Text = layer.FeatureClass.OIDFieldName
        Next
        With frm
            .txtOutputPath.Text = Param(ApConfigIXDEZO.K_EPAEXPORTLOCATION, "")
            .cboFileType.Text = Param(ApConfigIXDEZO.K_EPAEXPORTFORMAT, "PNG")
            .txtResolution.Text = Param(ApConfigIXDEZO.K_EPAMAPRESOLUTION, "96")
            .txtPieChartHeight.Text = Param(ApConfigIXDEZO.K_EPAPIECHARTHEIGHT, "300")
            .txtPieChartWidth.Text = Param(ApConfigIXDEZO.K_EPAPIECHARTWIDTH, "400")
            .checkZoomToFeature.Checked = Param(ApConfigIXDEZO.K_EPAZOOMTOFEATURE, "1") = "1"
            .checkAddPieChart.Checked = Param(ApConfigIXDEZO.K_EPAINSERTPIECHART, "1") = "1"
            .checkResultTableOnly.Checked = Param(ApConfigIXDEZO.K_EPACREATERESULTTABLEONLY, "0") = "1"
            .CheckUsePieChartHeaders.Checked = Param(ApConfigIXDEZO.K_EPASHOWPIECHARTHEADERS, "1") = "1"
            .txtPieChartXMin.Text = Param(ApConfigIXDEZO.K_EPAPIECHARTXMIN, "0.5")
            .txtPieChartYMin.Text = Param(ApConfigIXDEZO.K_EPAPIECHARTYMIN, "0.5")
            .txtPieChartXMax.Text = Param(ApConfigIXDEZO.K_EPAPIECHARTXMAX, "3.5")
            .txtPieChartYMax.Text = Param(ApConfigIXDEZO.K_EPAPIECHARTYMAX, "3")
            .txtExpansionFactor.Text = Param(ApConfigIXDEZO.K_EPAEXTENTEXPANSIONFACTOR, "1.2")
            .chkShowSelected.Checked = Param(ApConfigIXDEZO.K_EPASHOWSELECTED, "0") = "1"
            .chkFilter.Checked = Param(ApConfigIXDEZO.K_EPAFILTERFEATURE, "1") = "1"
            .radZoomtoExtentFeature.Checked = Param(ApConfigIXDEZO.K_EPAZOOMTORELATEDFEATURE, "0") = "1"
            ' The two zoom radio buttons are exclusive, so only the extent-feature choice is
            ' stored and the other is its inverse.
            .radZoomToFeature.Checked = Not .radZoomtoExtentFeature.Checked
            .txtLegendMinWidth.Text = Param(ApConfigIXDEZO.K_EPAPIECHARTLEGENDMINWIDTH, "100")
            .txtLegendMaxWidth.Text = Param(ApConfigIXDEZO.K_EPAPIECHARTLEGENDMAXWIDTH, "200")
        End With
    End Sub

    ''' <summary>
    ''' This writes the same keys LoadSettings reads, so the next run opens with this run's choices.
    ''' </summary>
    Private Shared Sub SaveSettings(ByVal frm As frmBatchDeposition)
        With frm
            SetParam(ApConfigIXDEZO.K_EPAEXPORTLOCATION, .txtOutputPath.Text)
            SetParam(ApConfigIXDEZO.K_EPAEXPORTFORMAT, .cboFileType.Text)
            SetParam(ApConfigIXDEZO.K_EPAMAPRESOLUTION, .txtResolution.Text)
            SetParam(ApConfigIXDEZO.K_EPAPIECHARTHEIGHT, .txtPieChartHeight.Text)
            SetParam(ApConfigIXDEZO.K_EPAPIECHARTWIDTH, .txtPieChartWidth.Text)
            SetParam(ApConfigIXDEZO.K_EPAZOOMTOFEATURE, .checkZoomToFeature.Checked)
            SetParam(ApConfigIXDEZO.K_EPAINSERTPIECHART, .checkAddPieChart.Checked)
            SetParam(ApConfigIXDEZO.K_EPACREATERESULTTABLEONLY, .checkResultTableOnly.Checked)
            SetParam(ApConfigIXDEZO.K_EPASHOWPIECHARTHEADERS, .CheckUsePieChartHeaders.Checked)
            SetParam(ApConfigIXDEZO.K_EPAPIECHARTXMIN, .txtPieChartXMin.Text)
            SetParam(ApConfigIXDEZO.K_EPAPIECHARTYMIN, .txtPieChartYMin.Text)
            SetParam(ApConfigIXDEZO.K_EPAPIECHARTXMAX, .txtPieChartXMax.Text)
            SetParam(ApConfigIXDEZO.K_EPAPIECHARTYMAX, .txtPieChartYMax.Text)
            SetParam(ApConfigIXDEZO.K_EPAEXTENTEXPANSIONFACTOR, .txtExpansionFactor.Text)
            SetParam(ApConfigIXDEZO.K_EPAIDFIELDNAME, .cboIDField.Text)
            SetParam(ApConfigIXDEZO.K_EPAEXTENTIDFIELDNAME, .cboExtentIDField.Text)
            SetParam(ApConfigIXDEZO.K_EPASHOWSELECTED, .chkShowSelected.Checked)
            SetParam(ApConfigIXDEZO.K_EPAFILTERFEATURE, .chkFilter.Checked)
            SetParam(ApConfigIXDEZO.K_EPAZOOMTORELATEDFEATURE, .radZoomtoExtentFeature.Checked)
            SetParam(ApConfigIXDEZO.K_EPAPIECHARTLEGENDMINWIDTH, .txtLegendMinWidth.Text)
            SetParam(ApConfigIXDEZO.K_EPAPIECHARTLEGENDMAXWIDTH, .txtLegendMaxWidth.Text)
        End With
    End Sub

    ''' <summary>The map of each study area as the form asks (zoomed to the feature or to its related ExtentLayer
    ''' feature, filtered, selected), its pie chart picture and, with Insert Map in Pie Chart, that picture on the
    ''' page within the envelope; both exported. Restore puts the extent, filter and selection back.</summary>
    Private Class BatchView
        Private ReadOnly m_cmd As BatchDeposition, m_frm As frmBatchDeposition, m_area As IFeatureLayer, m_extentLayer As IFeatureLayer
        ''' <summary>
        ''' These are the extent, definition expression and selected OIDs found at construction,
        ''' which Restore puts back.
        ''' </summary>
        Private ReadOnly m_oldExtent As ESRI.ArcGIS.Geometry.IEnvelope, m_oldDefinition As String, m_oldIDs As New List(Of Integer)

        Public Sub New(ByVal cmd As BatchDeposition, ByVal frm As frmBatchDeposition, ByVal area As IFeatureLayer, ByVal extentLayer As IFeatureLayer)
            m_cmd = cmd : m_frm = frm : m_area = area : m_extentLayer = extentLayer
            m_oldExtent = cmd.m_activeView.Extent
            m_oldDefinition = CType(area, IFeatureLayerDefinition).DefinitionExpression
            ' IEnumIDs.Next gives -1 past the last ID, which ends the copy.
            Dim ids As IEnumIDs = CType(area, IFeatureSelection).SelectionSet.IDs
            ids.Reset()
            Dim id As Integer = ids.Next
            Do While id >= 0
                m_oldIDs.Add(id)
                id = ids.Next
            Loop
        End Sub

        ''' <summary>Writes ID_PieChart and ID_Map into the output folder; returns the number of files.</summary>
        Public Function Export(ByVal feature As IFeature, ByVal areaID As Object, ByVal names As ArrayList, ByVal values As ArrayList, ByVal subHeader As String) As Integer
            Dim format As String = m_frm.cboFileType.Text
            ' An unknown format throws here, before any file is written, and the exception ends
            ' the whole batch.
            If Not FileExtensions.ContainsKey(format) Then Throw New ApplicationException("Unknown export format " & format & ".")
            ' Output folder Maps and area ID 17 give Maps\17, and from it Maps\17_PieChart.png and
            ' Maps\17_Map.png for PNG.
            Dim baseName As String = IO.Path.Combine(m_frm.txtOutputPath.Text, CStr(areaID))

            ' The pie chart as Display Deposition draws it. The chart exports no SVG or TIFF: those give a PNG.
            Dim chart As New frmTeeChartVB6
            ' CInt of a width or height that is not a number throws, and the exception ends the
            ' batch.
            chart.tChartDeposition.Size = New Size(CInt(m_frm.txtPieChartWidth.Text), CInt(m_frm.txtPieChartHeight.Text))
            Dim header As String = Param(ApConfigIXDEZO.K_EPAXMLHEADER, "")
            ' A header "H" with unit "g" becomes "H (g)".
            If Param(ApConfigIXDEZO.K_EPAXMLUNIT, "") <> "" Then header &= " (" & Param(ApConfigIXDEZO.K_EPAXMLUNIT, "") & ")"
            Dim headers As Boolean = m_frm.CheckUsePieChartHeaders.Checked
            chart.SetValues(values, names, If(headers, header, ""), If(headers, subHeader, ""))
            ' The pie chart file is always written before the map, because Insert Map in Pie Chart
            ' loads it again below.
            Dim pieFile As String = baseName & "_PieChart" & If(format = "SVG" Or format = "TIFF", ".png", FileExtensions(format))
            With chart.tChartDeposition.Export
                Select Case format
                    Case "Bitmap" : .asBMP.SaveToFile(pieFile)
                    Case "GIF" : .asGIF.SaveToFile(pieFile)
                    Case "JPEG" : .asJPEG.SaveToFile(pieFile)
                    Case "PDF" : .asPDF.SaveToFile(pieFile)
                    Case Else : .asPNG.SaveToFile(pieFile)
                End Select
            End With
            chart.Dispose()

            ' The zoom target is the area's own shape unless a related ExtentLayer feature is
            ' found below.
            Dim shape As ESRI.ArcGIS.Geometry.IGeometry = feature.ShapeCopy
            If m_frm.radZoomtoExtentFeature.Checked AndAlso m_extentLayer IsNot Nothing Then
                Dim fc As IFeatureClass = m_extentLayer.FeatureClass
                Dim idField As String = m_frm.cboExtentIDField.Text
                Dim value As String = CStr(areaID)
                ' A string ID field needs a quoted value, with inner quotes doubled: St. Mary's
                ' becomes 'St. Mary''s'. Numeric IDs are used as they are.
                If fc.Fields.Field(fc.FindField(idField)).Type = esriFieldType.esriFieldTypeString Then value = "'" & value.Replace("'", "''") & "'"
                Dim related As IFeature = fc.Search(New QueryFilter With {.WhereClause = idField & " = " & value}, False).NextFeature
                If related IsNot Nothing Then shape = related.ShapeCopy
            End If
            If m_frm.checkZoomToFeature.Checked Then
                Dim env As ESRI.ArcGIS.Geometry.IEnvelope = shape.Envelope
                ' With asRatio True, a factor of 1.2 grows the envelope's width and height by 20%
                ' around its centre.
                env.Expand(CDbl(m_frm.txtExpansionFactor.Text), CDbl(m_frm.txtExpansionFactor.Text), True)
                m_cmd.m_activeView.Extent = env
            End If
            ' The filter and the selection both narrow the layer to this one feature by OID. They
            ' are left in place for the next feature and undone only by Restore.
            Dim oidWhere As String = m_area.FeatureClass.OIDFieldName & " = " & feature.OID
            If m_frm.chkFilter.Checked Then CType(m_area, IFeatureLayerDefinition).DefinitionExpression = oidWhere
            If m_frm.chkShowSelected.Checked Then CType(m_area, IFeatureSelection).SelectFeatures(New QueryFilter With {.WhereClause = oidWhere}, esriSelectionResultEnum.esriSelectionResultNew, False)

            Dim view As IActiveView = m_cmd.m_activeView
            Dim element As BmpPictureElement = Nothing
            ' The picture goes onto the page layout within the envelope given in page units. The
            ' export then draws the page layout; without the picture it draws the view held in
            ' m_activeView.
            If m_frm.checkAddPieChart.Checked Then
                Dim env As New ESRI.ArcGIS.Geometry.Envelope
                env.PutCoords(CDbl(m_frm.txtPieChartXMin.Text), CDbl(m_frm.txtPieChartYMin.Text), CDbl(m_frm.txtPieChartXMax.Text), CDbl(m_frm.txtPieChartYMax.Text))
                element = New BmpPictureElement With {.Geometry = env}
                element.ImportPicture(New BasicRasterPicture().LoadPicture(pieFile))
                view = CType(m_cmd.m_doc.PageLayout, IActiveView)
                ' The element is deleted after the export, so the next area's page does not carry
                ' this chart.
                view.GraphicsContainer.AddElement(element, 0)
            End If
            Dim exporter As ESRI.ArcGIS.Output.IExport
            Select Case format
                Case "Bitmap" : exporter = New ESRI.ArcGIS.Output.ExportBMP
                Case "GIF" : exporter = New ESRI.ArcGIS.Output.ExportGIF
                Case "JPEG" : exporter = New ESRI.ArcGIS.Output.ExportJPEG
                Case "PDF" : exporter = New ESRI.ArcGIS.Output.ExportPDF
                Case "PNG" : exporter = New ESRI.ArcGIS.Output.ExportPNG
                Case "SVG" : exporter = New ESRI.ArcGIS.Output.ExportSVG
                Case Else : exporter = New ESRI.ArcGIS.Output.ExportTIFF
            End Select
            Dim resolution As Integer = CInt(m_frm.txtResolution.Text)
            exporter.ExportFileName = baseName & "_Map" & FileExtensions(format)
            exporter.Resolution = resolution
            Dim frame As ESRI.ArcGIS.esriSystem.tagRECT = view.ExportFrame
            ' ExportFrame is scaled from 96 to the chosen resolution with integer division: an 800
            ' × 600 frame at 300 dpi gives 2500 × 1875 pixels.
            frame.right = frame.right * resolution \ 96
            frame.bottom = frame.bottom * resolution \ 96
            Dim bounds As New ESRI.ArcGIS.Geometry.Envelope
            bounds.PutCoords(0, 0, frame.right, frame.bottom)
            exporter.PixelBounds = bounds
            ' Output draws the view into the device context the exporter hands back from
            ' StartExporting.
            view.Output(exporter.StartExporting(), resolution, frame, Nothing, Nothing)
            exporter.FinishExporting()
            exporter.Cleanup()
            If element IsNot Nothing Then view.GraphicsContainer.DeleteElement(element)
            ' Always 2: one pie chart file and one map file.
            Return 2
        End Function

        Public Sub Restore()
            m_cmd.m_activeView.Extent = m_oldExtent
            CType(m_area, IFeatureLayerDefinition).DefinitionExpression = m_oldDefinition
            ' The selection is put back only when Show Selected changed it. The -1 keeps the IN
            ' list from being empty, so no earlier selection gives "IN (-1)", which selects
            ' nothing.
            If m_frm.chkShowSelected.Checked Then CType(m_area, IFeatureSelection).SelectFeatures(New QueryFilter With {.WhereClause = m_area.FeatureClass.OIDFieldName & " IN (" & String.Join(",", m_oldIDs.Concat({-1})) & ")"}, esriSelectionResultEnum.esriSelectionResultNew, False)
        End Sub
    End Class
End Class

' The missing halves of the parameter and report commands, written from their callers and the
' pattern of the part's other Wp functions: build the ApLayers, bind them through the layer dialog
' (GetApLayersByCollection), hand them to the Wk function and show its result.
Imports ApFramework9
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Each Wp routine in this module follows the same order: build the layer node path, bind the
''' layers with BindLayers, and stop quietly if the user cancels. Otherwise it passes the bound
''' layers to the matching Wk function and hands that function's text to ShowResult.
''' </summary>
Friend Module ImpactWp
    ''' <summary>The configured layers (and the layers their fields read) bound to the map's layers
    ''' by the layer dialog; Nothing when the user cancels.</summary>
    Function BindLayers(ByVal pLayersNode As MSXML2.IXMLDOMNode, ByVal cApFields As ApFields, ByVal sCaption As String,
                        ByVal sHelpTopic As String, ByVal pMap As IMap) As ApLayers
        ' Layers named directly in the config node are added first, keyed by TagName, so they win
        ' over any layer of the same tag found later through the fields.
        Dim pApLayers As New ApLayers
        If pLayersNode IsNot Nothing Then
            For Each l As ApLayer In ApConfig.apProgMgr.GetApLayers(pLayersNode, "TagName")
                l.ForInput = True
                pApLayers.Add(l, l.TagName)
            Next
        End If
        ' A layer read by a field is added only when its TagName is not already present, so a
        ' layer named both in the config and by a field is bound once.
        If cApFields IsNot Nothing Then
            For Each f As ApField In cApFields
                If f.ApLayers Is Nothing Then Continue For
                For Each l As ApLayer In f.ApLayers
                    If pApLayers.GetApLayerByTagName(l.TagName) Is Nothing Then
                        l.ForInput = True
                        pApLayers.Add(l, l.TagName)
                    End If
                Next
            Next
        End If
        ' The dialog's settings are keyed by resource strings: title, help file, help topic, a
        ' verify flag of 1, the map name and the ArcHydroTools config node.
        Dim col As New dCollection
        col.Add(sCaption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
        col.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
        col.Add(sHelpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
        col.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
        col.Add(pMap.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
        col.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))
        ' The returned collection holds the bound layers at index 0 and an ApError at index 1.
        col = ApConfig.apProgMgr.GetApLayersByCollection(pApLayers, col)
        If col Is Nothing Then Throw New ApplicationException("Problem with input themes.  Operation cancelled!")
        pApLayers = col(0)
        ' A user cancel, or no error object at all, returns Nothing so callers just exit. Any
        ' other error is raised with its text.
        If pApLayers Is Nothing Then
            Dim pErr As ApError = col(1)
            If pErr IsNot Nothing AndAlso pErr.Number <> ApErrorCode.ApCancel Then Throw New ApplicationException(pErr.toString & " Problem with input themes.  Operation cancelled!")
            Return Nothing
        End If
        ' A dialog that binds zero layers is treated as a failure, not a cancel.
        If pApLayers.Count = 0 Then Throw New ApplicationException("Problem with input layers,Operation cancelled!")
        Return pApLayers
    End Function

    ''' <summary>The path of the active ApFunction of ImpactAnalysis named sFunction.</summary>
    Function FunctionPath(ByVal sActiveNode As String, ByVal sFunction As String) As String
        ' For example, sActiveNode "A" and sFunction "PointParams" end the path with
        ' ApFunctionDataset[@TagName='A']/ApFunction[@TagName='PointParams']. Both values are
        ' placed inside single quotes as given.
        Return "FrameworkConfig/" & ApConfig.configNodeName("") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" &
            sActiveNode & "']/ApFunction[@TagName='" & sFunction & "']"
    End Function

    ''' <summary>
    ''' Output appears only when there is text and silent is exactly 0. Any other silent value
    ''' suppresses the message box.
    ''' </summary>
    Sub ShowResult(ByVal output As String, ByVal silent As Integer, ByVal sCaption As String)
        If output <> "" AndAlso silent = 0 Then MsgBox(output, MsgBoxStyle.Information, sCaption)
    End Sub

    ''' <summary>
    ''' Writes the report of one feature: the title and date, a table of the report fields (the
    ''' ApFields under sReportNodePath, else all attribute fields) with the feature's values, and
    ''' a map picture of the report layer around the feature, and for every other feature layer of
    ''' apLayers a table of its features that touch the feature.
    ''' The document is saved as a text file in ReportDir (else the temp folder), named by the
    ''' feature's NAME and the time; True when it is written.
    ''' </summary>
    Function WriteReportWithWord(ByVal pFeature As IFeature, ByVal apLayers As ApLayers, ByVal sTitle As String, ByVal sReportNodePath As String) As Boolean
        Dim cFields As ApFields = Nothing
        Dim sDir As String = ""
        ' With no report node path, no field list or directory is read. The report then lists all
        ' attribute fields and goes to the temp folder.
        If sReportNodePath <> "" Then
            Dim n As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sReportNodePath & "/ApFields", Nothing)
            If n IsNot Nothing Then cFields = ApConfig.apProgMgr.GetApFields(n)
            n = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(sReportNodePath & "/ReportDir", Nothing)
            If n IsNot Nothing Then sDir = n.text
        End If
        ' A configured ReportDir that does not exist falls back to the temp folder just like an
        ' empty one.
        If sDir = "" OrElse Not IO.Directory.Exists(sDir) Then sDir = IO.Path.GetTempPath()

        Dim objWord As New Microsoft.Office.Interop.Word.Application
        Dim doc As Microsoft.Office.Interop.Word.Document = objWord.Documents.Add()
        ' The title and the report date form the first two paragraphs, ahead of every table and
        ' picture.
        doc.Range().InsertAfter(sTitle & vbCr & ApConfigImpact.getReportDateTimeAsString(Now) & vbCr)

        Dim sText As String = ""
        Dim pFields As IFields = pFeature.Fields
        ' Configured fields keep their config order and use their alias as the label. A configured
        ' name missing from the feature is skipped without notice.
        If cFields IsNot Nothing AndAlso cFields.Count > 0 Then
            For Each f As ApField In cFields
                Dim i As Integer = pFields.FindField(f.Name)
                If i >= 0 Then sText &= f.Alias & vbTab & ImpactUtilities.Object2String(pFeature.Value(i)) & vbCr
            Next
        Else
            For i As Integer = 0 To pFields.FieldCount - 1
                If pFields.Field(i).Type <> esriFieldType.esriFieldTypeGeometry Then sText &= pFields.Field(i).AliasName & vbTab & ImpactUtilities.Object2String(pFeature.Value(i)) & vbCr
            Next
        End If
        ' Each line of sText is a label, a tab and a value, ended by vbCr, so the table has two
        ' columns.
        ImpactUtilities.CreateTableFromRecordset(objWord, doc.Range(), Nothing, sText)

        ' The map of the report layer around the feature, as a 96 dpi bitmap.
        Dim pReportLayer As IFeatureLayer = TryCast(apLayers.GetApLayerByTagName("REPORTLAYER").pLayer, IFeatureLayer)
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(ApConfig.pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Dim sImage As String = ImpactUtilities.ExportView2Image(pMxDoc, pMxDoc.FocusMap, pReportLayer, 96, pFeature.Shape.Envelope, ".bmp", 6)
        ' An empty image path means the export produced nothing, and the document is left without
        ' a picture.
        If sImage <> "" Then doc.Range().InlineShapes.AddPicture(sImage)

        ' Only feature layers are tabulated here. REPORTLAYER is skipped because it is already
        ' shown as the map picture.
        For Each l As ApLayer In apLayers
            Dim fl As IFeatureLayer = TryCast(l.pLayer, IFeatureLayer)
            If fl Is Nothing OrElse l.TagName = "REPORTLAYER" Then Continue For
            Dim sf As New SpatialFilter
            sf.Geometry = pFeature.ShapeCopy
            sf.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            ' The search goes through ITable so the plain ICursor can feed
            ' Cursor2CommaDelimitedText. The header joins the non-geometry field aliases with
            ' tabs.
            Dim cur As ICursor = CType(fl.FeatureClass, ITable).Search(sf, False)
            Dim sHead As String = ""
            For i As Integer = 0 To cur.Fields.FieldCount - 1
                If cur.Fields.Field(i).Type <> esriFieldType.esriFieldTypeGeometry Then sHead &= If(sHead = "", "", vbTab) & cur.Fields.Field(i).AliasName
            Next
            Dim sRows As String = ImpactUtilities.Cursor2CommaDelimitedText(cur)
            ' The layer name heading is written even when no features touch the report feature;
            ' the table is added only when rows exist.
            doc.Range().InsertAfter(vbCr & l.Name & vbCr)
            If sRows <> "" Then ImpactUtilities.CreateTableFromRecordset(objWord, doc.Range(), Nothing, sHead & vbCr & sRows)
        Next

        Dim iName As Integer = pFields.FindField("NAME")
        ' The file name uses NAME, or "Report" when that field is absent or null. For example,
        ' NAME "Creek A" gives "Creek A_" followed by the timestamp and ".txt".
        Dim sName As String = If(iName >= 0 AndAlso Not IsDBNull(pFeature.Value(iName)), CStr(pFeature.Value(iName)), "Report")
        Dim sFile As String = IO.Path.Combine(sDir, sName & "_" & ApConfigImpact.getReportDateTimeAsString(Now, True) & ".txt")
        doc.SaveAs(sFile)
        ' The document is closed and Word is quit after saving, so no Word instance is left open
        ' once the function returns.
        doc.Close()
        objWord.Quit()
        Return True
    End Function
End Module

Partial Public Class ComputePointParameter
    Private Sub ComputePointParamsWp(ByVal silent As Integer)
        ' The layers come from the PointParams function of the active dataset node. The parameter
        ' fields supply any further layers they read.
        Dim n As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(FunctionPath(m_activenode, "PointParams") & "/ApLayers", Nothing)
        Dim pApLayers As ApLayers = BindLayers(n, m_paramApFields, Caption, m_helpTopic, m_map)
        If pApLayers Is Nothing Then Exit Sub
        ShowResult(ComputePointParamsWk(pApLayers, Caption, m_paramApFields), silent, Caption)
    End Sub
End Class

Partial Public Class AHComputePointParameter
    Private Sub ComputePointParamsWp(ByVal silent As Integer)
        ' This variant reads the node through GetFunctionParamNode for the current config node
        ' instead of building the path from the active dataset.
        Dim n As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "PointParams", "ApLayers", "")
        Dim pApLayers As ApLayers = BindLayers(n, m_paramApFields, Caption, m_helpTopic, m_map)
        If pApLayers Is Nothing Then Exit Sub
        ShowResult(ComputePointParamsWk(pApLayers, Caption, m_paramApFields), silent, Caption)
    End Sub
End Class

Partial Public Class ComputeWshdParameter
    Private Sub ComputeWshdParamsWp(ByVal silent As Integer)
        ' This uses the same binding as the point command, but reads the WshParams function's
        ' layers.
        Dim n As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(FunctionPath(m_activenode, "WshParams") & "/ApLayers", Nothing)
        Dim pApLayers As ApLayers = BindLayers(n, m_paramApFields, Caption, m_helpTopic, m_map)
        If pApLayers Is Nothing Then Exit Sub
        ShowResult(ComputeWshdParamsWk(pApLayers, Caption, m_paramApFields), silent, Caption)
    End Sub
End Class

Partial Public Class GenerateReport
    Private Sub GenerateReportWp(ByVal silent As Integer)
        Dim n As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(m_ReportNodePath & "/ApLayers", Nothing)
        ' No fields are passed, so only the report node's own layers are bound, though
        ' m_paramApFields still reaches GenerateReportWk.
        Dim pApLayers As ApLayers = BindLayers(n, Nothing, Caption, m_helpTopic, m_map)
        If pApLayers Is Nothing Then Exit Sub
        ShowResult(GenerateReportWk(pApLayers, Caption, m_paramApFields), silent, Caption)
    End Sub
End Class

Partial Public Class AHGenerateReport
    Private Sub GenerateReportWp(ByVal silent As Integer)
        ' The layers are those of the ApReport whose TagName matches the active report node.
        Dim n As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "GenerateReport", "ApReports/ApReport[@TagName='" & m_activereportnode & "']/ApLayers")
        Dim pApLayers As ApLayers = BindLayers(n, Nothing, Caption, m_helpTopic, m_map)
        If pApLayers Is Nothing Then Exit Sub
        ShowResult(GenerateReportWk(pApLayers, Caption, m_paramApFields), silent, Caption)
    End Sub
End Class

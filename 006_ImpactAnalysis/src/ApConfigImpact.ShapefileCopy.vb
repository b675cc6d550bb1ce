' Resolves configured layer entries to layers in a map or on disk, and copies feature-class
' schemas and rows into shapefile workspaces, shortening field names to fit the 10-character dBASE
' limit. SetpLayer4ApLayers fills each entry's pLayer by searching the map first, then local and
' then global workspaces. CopyFeatureClass2ShapeFile builds the output schema and records each
' source field name against its shortened name in htFieldNames. CopyRow2Table can take that same
' hashtable and read it in reverse, so each truncated output field finds the source field its
' value comes from. CreateShapeWorkspace opens a folder as a shapefile workspace, and
' getReportDateTimeAsString formats a timestamp into a compact string.
Imports ApFramework9
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class ApConfigImpact
    Inherits ApConfig

    ''' <summary>
    ''' Key read from htParams. Bit 1 of its integer value turns on the elapsed-time log written in
    ''' the Finally block of SetpLayer4ApLayers.
    ''' </summary>
    Public Shadows Const AK_DEBUG As String = "ApDebug"

    ''' <summary>
    ''' Returns 0 when every entry has been visited and -1 if any exception stops the loop. Entries
    ''' not yet reached at that point keep their previous pLayer. An entry whose layer is found
    ''' nowhere stays Nothing and is only logged.
    ''' </summary>
    Public Shared Shadows Function SetpLayer4ApLayers(ByVal cApLayers As ApLayers, ByVal pMap As IMap, ByVal sRasterPathLocal As String, ByVal sRasterPathGlobal As String, ByVal sFeaturePathLocal As String, ByVal sFeaturePathGlobal As String, Optional ByVal pRasterWKSLocal As IRasterWorkspace = Nothing, Optional ByVal pRasterWKSGlobal As IRasterWorkspace = Nothing, Optional ByVal pFeatureWKSLocal As IFeatureWorkspace = Nothing, Optional ByVal pFeatureWKSGlobal As IFeatureWorkspace = Nothing, Optional ByVal htParams As Hashtable = Nothing) As Integer

        Dim i As Integer
        Dim iDebug As Integer
        ' Start time in ticks, kept so the Finally block can log how long the call took.
        Dim tIn As Long = DateTime.Now.Ticks
        Dim pUtils As ApUtilsGen

        Dim pApLayer As ApLayer

        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim pLayer As ILayer
        Dim pRaster As IRaster
        Dim pRasterDS As IRasterDataset
        Dim pRasterLayer As IRasterLayer

        Try
            ' Any failure while reading the debug flag leaves debugging off instead of aborting
            ' layer resolution.
            Try
                iDebug = HashtableGetInteger(htParams, AK_DEBUG, 0)
            Catch ex As Exception
                iDebug = 0

            End Try

            pUtils = DirectCast(apProgMgr, ApProgWorkMgr).pUtils

            ' Each workspace is opened only when the caller passed none, so a caller resolving
            ' several collections can open them once and pass them in.
            If pRasterWKSLocal Is Nothing Then
                pRasterWKSLocal = pUtils.OpenRasterWorkspace(sRasterPathLocal)

            End If
            If pRasterWKSGlobal Is Nothing Then
                pRasterWKSGlobal = pUtils.OpenRasterWorkspace(sRasterPathGlobal)

            End If

            If pFeatureWKSLocal Is Nothing Then
                pFeatureWKSLocal = pUtils.OpenFeatureWorkspace(sFeaturePathLocal)

            End If
            If pFeatureWKSGlobal Is Nothing Then
                pFeatureWKSGlobal = pUtils.OpenFeatureWorkspace(sFeaturePathGlobal)

            End If

            ' Entries that already hold a layer are skipped, so repeated calls only fill the gaps.
            For Each pApLayer In cApLayers
                If pApLayer.pLayer Is Nothing Then
                    ' The first two lookups go by dataset name, using Name and then Alias.
                    pLayer = pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                    If pLayer Is Nothing Then
                        pLayer = pUtils.GetpLayerByDatasetName(pMap, pApLayer.Alias, "")

                    End If
                    If pLayer Is Nothing Then
                        ' As a fallback, the display name of each map layer is compared to Name or
                        ' Alias, trimmed and case-insensitive. IMap.Layer returns only top-level
                        ' layers, so layers nested in group layers are not reached here.
                        For i = 0 To pMap.LayerCount - 1
                            s = "" & pMap.Layer(i).Name
                            If Trim(UCase(s)) = Trim(UCase(pApLayer.Name)) _
                                Or Trim(UCase(s)) = Trim(UCase(pApLayer.Alias)) Then
                                pLayer = pMap.Layer(i)
                                Exit For

                            End If
                        Next i
                    End If

                    ' Only layers absent from the map are loaded from disk. The search order is
                    ' the local workspace before the global one, and Name before Alias; the first
                    ' dataset found wins. Layers built here are attached to the entry only and are
                    ' not added to pMap.
                    If pLayer Is Nothing Then
                        '*** try load layer from file
                        If pApLayer.LayerType = ApLayerType.apRasterLayer Then
                            pRasterDS = pUtils.OpenRasterDataset(Trim(pApLayer.Name), sRasterPathLocal, pRasterWKSLocal)
                            If pRasterDS Is Nothing Then
                                pRasterDS = pUtils.OpenRasterDataset(Trim(pApLayer.Alias), sRasterPathLocal, pRasterWKSLocal)

                            End If

                            If pRasterDS Is Nothing Then
                                pRasterDS = pUtils.OpenRasterDataset(Trim(pApLayer.Name), sRasterPathGlobal, pRasterWKSGlobal)
                            End If
                            If pRasterDS Is Nothing Then
                                pRasterDS = pUtils.OpenRasterDataset(Trim(pApLayer.Alias), sRasterPathGlobal, pRasterWKSGlobal)

                            End If

                            If Not pRasterDS Is Nothing Then
                                pRasterLayer = New RasterLayer()
                                ' The raster layer is named after the entry's Name, so later
                                ' lookups by configured name match it. Feature layers below take
                                ' the feature class alias instead.
                                pRaster = pRasterDS.CreateDefaultRaster()
                                pRasterLayer.CreateFromRaster(pRaster)
                                pLayer = pRasterLayer
                                pLayer.Name = pApLayer.Name
                            Else
                                write2Log("SetpLayer4ApLayers Raster: " & pApLayer.Name & " - pLayer not found.", False, -1, True)

                            End If

                        ElseIf pApLayer.LayerType = ApLayerType.apFeatureLayer Then
                            pFeatureClass = pUtils.OpenFeatureClass(pFeatureWKSLocal, Trim(pApLayer.Name))
                            If pFeatureClass Is Nothing Then
                                pFeatureClass = pUtils.OpenFeatureClass(pFeatureWKSLocal, Trim(pApLayer.Alias))
                            End If

                            If pFeatureClass Is Nothing Then
                                pFeatureClass = pUtils.OpenFeatureClass(pFeatureWKSGlobal, Trim(pApLayer.Name))

                            End If

                            If pFeatureClass Is Nothing Then
                                pFeatureClass = pUtils.OpenFeatureClass(pFeatureWKSGlobal, Trim(pApLayer.Alias))
                            End If

                            If Not pFeatureClass Is Nothing Then
                                pFeatureLayer = New FeatureLayer()
                                pFeatureLayer.FeatureClass = pFeatureClass
                                pLayer = pFeatureLayer
                                pLayer.Name = pFeatureClass.AliasName

                            Else
                                write2Log("SetpLayer4ApLayers Vector: " & pApLayer.Name & " - pLayer not found.", False, -1, True)

                            End If
                        End If


                    End If
                    If Not pLayer Is Nothing Then
                        pApLayer.pLayer = pLayer

                    End If
                End If
            Next pApLayer

            Return 0

        Catch ex As Exception
            write2Log("SetpLayer4ApLayers:" & ex.ToString(), True, -1, True)
            Return -1

        Finally
            ' Logs the duration measured from tIn. The Finally block runs on both the success and
            ' the failure path.
            If (iDebug And 1) = 1 Then
                write2Log("SetpLayer4ApLayers:", True, tIn, True)

            End If
        End Try

    End Function

    ''' <summary>
    ''' Finds or creates the output class named by TONAME in dParams, or by the source alias, with
    ''' the prefix and suffix added. For example, alias Roads with prefix "x_" and suffix "_1" gives
    ''' x_Roads_1. If that class already exists, bExist is True and it is returned without comparing
    ''' schemas. On an exception, a message box is shown and Nothing is returned.
    ''' </summary>
    Public Shared Shadows Function CopyFeatureClass2ShapeFile( _
        ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, _
        ByRef htFieldNames As Hashtable, _
        ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, _
        Optional ByVal ShapeFieldName As String = "Shape", _
        Optional ByVal nameprefix As String = "", Optional ByVal namesuffix As String = "", _
        Optional ByVal OutputSpatialRef As ISpatialReference = Nothing _
    ) As IFeatureClass
        Dim pTrnFields As TrnFields
        Dim pTrnField As TrnField
        Dim pFields As IFields
        Dim sFieldsMap, sFieldsGrid As String
        Dim sToField, sFDName, sConfigKeyword As String
        Dim sAlias, sName As String
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        Dim pGeometryDef As IGeometryDef
        Dim pGeometryDefEdit As IGeometryDefEdit
        Dim esriFieldType As esriFieldType
        Dim pFieldsClone As IFields
        Dim pFieldsEdit As IFieldsEdit
        Dim pFieldWKSpc As IFeatureWorkspace
        Dim pFeatureClassNew As IFeatureClass
        Dim pClone As ESRI.ArcGIS.Geometry.IClone
        Dim pExcludedFields As IFields
        Dim pExcludedFieldsEdit As IFieldsEdit

        Dim pApField As ApField
        Dim iField As Long
        Dim pUtils As ApUtilsGen
        Dim sNameLong As String
        Try
            If ShapeFieldName = "" Then ShapeFieldName = "Shape"
            ' htFieldNames is ByRef, so a hashtable created here reaches the caller, which can
            ' then hand it to CopyRow2Table.
            If htFieldNames Is Nothing Then htFieldNames = New Hashtable

            pUtils = DirectCast(apProgMgr, ApProgWorkMgr).pUtils

            If Not dParams Is Nothing Then
                pTrnFields = dParams.GetValue("TRNFIELDS")
                sToField = dParams.GetValueString("TONAME")
                sFDName = dParams.GetValueString("FDNAME")
                sConfigKeyword = dParams.GetValueString("CONFIGKEYWORD")

            End If
            If sToField = "" Then
                sToField = pFeatureClass.AliasName
            End If
            If Not namesuffix = "" Then sToField &= namesuffix
            If Not nameprefix = "" Then sToField = nameprefix & sToField

            ' This is an implicit conversion. A workspace that does not support IFeatureWorkspace
            ' throws here, and control goes to the Catch block.
            Dim pFeatureWorkspace As IFeatureWorkspace = pWorkspace

            pFeatureClassNew = pUtils.OpenFeatureClass(pWorkspace, sToField)
            If pFeatureClassNew Is Nothing Then
                bExist = False

                pFields = pFeatureClass.Fields

                ' Editing a clone leaves the Fields of the source class untouched while names are
                ' changed.
                pClone = pFields
                pFieldsClone = pClone.Clone()
                If Not pTrnFields Is Nothing Then

                    ' Each rename pair changes both name and alias, and a FromField not present is
                    ' ignored. Renames run before exclusions, so the names in cExcludedFields must
                    ' be the renamed ones.
                    For Each pTrnField In pTrnFields
                        iField = pFieldsClone.FindField(pTrnField.FromField)
                        If iField >= 0 Then
                            pField = pFieldsClone.Field(iField)
                            If Not pTrnField.FromField = pTrnField.ToField Then
                                pFieldEdit = pField
                                pFieldEdit.AliasName = pTrnField.ToField
                                pFieldEdit.Name = pTrnField.ToField

                            End If
                        End If
                    Next pTrnField

                End If

                '*** we can not directly delete a field from fields
                '*** so now we clone the fields again and obtain fieldsEdit for this fields clone
                '*** then we will be able to delete field from fields list
                pClone = pFieldsClone

                If Not cExcludedFields Is Nothing Then
                    If cExcludedFields.Count > 0 Then

                        ' Each pApField.index is overwritten with the field's position in this
                        ' clone, or -1 when absent. Deleting a field shifts the positions after
                        ' it, so a stored index holds only at the moment it was looked up.
                        pExcludedFields = pClone.Clone()
                        pExcludedFieldsEdit = pExcludedFields
                        Debug.Assert(Not pExcludedFieldsEdit Is Nothing)

                        For Each pApField In cExcludedFields
                            pApField.index = pExcludedFields.FindField(pApField.Name)
                            If pApField.index >= 0 Then
                                pField = pExcludedFields.Field(pApField.index)
                                pExcludedFieldsEdit.DeleteField(pField)
                            End If
                        Next pApField

                    End If


                End If
                ' With nothing excluded, a clone is still made so the loop below edits its own
                ' copy.
                If pExcludedFields Is Nothing Then
                    pExcludedFields = pClone.Clone()
                    pExcludedFieldsEdit = pExcludedFields
                End If

                Dim i As Integer
                For i = 0 To pExcludedFields.FieldCount - 1

                    pField = pExcludedFields.Field(i)
                    esriFieldType = pField.Type
                    ' The geometry field takes ShapeFieldName, the same name passed to
                    ' CreateFeatureClass. Its spatial reference is replaced only when
                    ' OutputSpatialRef is given; otherwise the source's reference is kept.
                    If esriFieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry Then
                        pFieldEdit = pField
                        pFieldEdit.Name = ShapeFieldName

                        If Not OutputSpatialRef Is Nothing Then
                            pGeometryDef = pField.GeometryDef
                            pGeometryDefEdit = pGeometryDef
                            pGeometryDefEdit.SpatialReference = OutputSpatialRef

                        End If

                    ElseIf Not esriFieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID Then
                        ' OID fields keep their name. Every other non-geometry field goes through
                        ' shortening and the dot replacement.
                        sNameLong = pField.Name
                        sName = sNameLong
                        ' Names of 10 or more characters are cut to their first 10 and made unique
                        ' against the names already stored as values. For example,
                        ' POPULATION_TOTAL becomes POPULATION, or POPULATIO0 if POPULATION is
                        ' taken. Shorter names are not checked for clashes.
                        If sNameLong.Length >= 10 Then
                            sName = getUniqueName1(htFieldNames, sNameLong.Substring(0, 10))
                        End If
                        ' Dots are replaced after the uniqueness check, and the replaced name is
                        ' what gets stored as the value.
                        sName = Replace(sName, ".", "_")
                        pFieldEdit = pField
                        pFieldEdit.Name = sName
                        ' Records the long-to-short mapping that CopyRow2Table reverses when it
                        ' looks for source values.
                        HashtableAddValue(htFieldNames, sNameLong, sName, False)
                    End If
                Next i

                ' The Nothing arguments take the default class IDs, and the configuration keyword
                ' is left empty.
                pFeatureClassNew = pFeatureWorkspace.CreateFeatureClass(sToField, pExcludedFields, Nothing, Nothing, _
                        ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, ShapeFieldName, "")

            Else
                bExist = True
            End If

            Return pFeatureClassNew


        Catch ex As Exception
            MsgBox("CopyFeatureClass2Shapefile: " & ex.ToString())

        End Try
    End Function
    ''' <summary>
    ''' Opens the folder sPath as a shapefile workspace. Any error returns Nothing, so callers must
    ''' test the result.
    ''' </summary>
    Public Shared Shadows Function CreateShapeWorkspace( _
        ByVal sPath As String _
    ) As IWorkspace

        Dim pSFWSF As IWorkspaceFactory
        Dim pFeatureWKSpc As IFeatureWorkspace

        Try
            pSFWSF = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
            pFeatureWKSpc = pSFWSF.OpenFromFile(sPath, 0)

        Catch ex As Exception
            pFeatureWKSpc = Nothing

        End Try
        Return pFeatureWKSpc


    End Function
    ''' <summary>
    ''' If no value in htNames equals sName, sName is returned unchanged. Otherwise the last
    ''' character is replaced by 0 to 9, then the last two characters by 10 to 99, and the first
    ''' unused candidate wins. Only values are checked, matching how shortened names are stored. If
    ''' every candidate is taken, the last one tried is returned.
    ''' </summary>
    Public Shared Shadows Function getUniqueName1( _
        ByVal htNames As Hashtable, _
        ByVal sName As String _
    ) As String
        Dim sNameNew As String
        Dim s As String

        Try
            If Not htNames.ContainsValue(sName) Then Return sName

            sNameNew = sName.Substring(0, sName.Length - 1)

            For i = 0 To 99
                If i > 9 Then sNameNew = sName.Substring(0, sName.Length - 2)
                s = sNameNew & i
                If Not htNames.ContainsValue(s) Then Exit For
            Next i

        Catch ex As Exception

        End Try

        Return s

    End Function
    ''' <summary>
    ''' Creates one new row or feature in pTable from pRow, copying attributes by output field name
    ''' and then the geometry. Returns True after Store, and False with a message box on an
    ''' exception.
    ''' </summary>
    Public Shared Shadows Function CopyRow2Table( _
        ByVal pTable As ITable, _
        ByVal pRow As IRow, _
        Optional ByVal cApExcludedFields As ApFields = Nothing, _
        Optional ByVal htNames As Hashtable = Nothing _
    ) As Boolean
        Dim pFeatureClass As IFeatureClass
        Dim pRowOut As IRow
        Dim pFeatureIn As IFeature
        Dim pFeatureOut As IFeature
        Dim pField As IField
        Dim pFields As IFields

        Dim iFields As Integer
        Dim i, j As Integer
        Dim bValid As Boolean
        Dim s, sName As String

        Dim pApField As ApField

        Dim sTempName As String = ""
        Dim sAreaName As String = ""

        Dim tIn As Long = DateTime.Now.Ticks

        Try

            '*** get the necessary tables
            If TypeOf pTable Is IFeatureClass Then
                ' For a feature-class target, the area and length field names are captured in
                ' upper case so the name-matching branch below can skip those shape-derived
                ' fields.
                pFeatureClass = pTable

                pFeatureOut = pFeatureClass.CreateFeature

                pRowOut = pFeatureOut

                If TypeOf pRow Is IFeature Then
                    pFeatureIn = pRow
                End If

                If Not pFeatureClass.AreaField Is Nothing Then sAreaName = UCase(pFeatureClass.AreaField.Name)
                If Not pFeatureClass.LengthField Is Nothing Then sTempName = UCase(pFeatureClass.LengthField.Name)
            Else
                pRowOut = pTable.CreateRow()
            End If

            '*** get the fields collection for looping
            pFields = pRowOut.Fields

            iFields = pFields.FieldCount

            ' The loop runs over the output fields, and each one looks up its own source field.
            For i = 0 To iFields - 1
                pField = pFields.Field(i)

                s = ""

                ' Blob, geometry, OID and GlobalID fields are never copied by value. Geometry is
                ' handled after the loop.
                If Not pField.Type = esriFieldType.esriFieldTypeBlob _
                    And Not pField.Type = esriFieldType.esriFieldTypeGeometry _
                    And Not pField.Type = esriFieldType.esriFieldTypeOID _
                    And Not pField.Type = esriFieldType.esriFieldTypeGlobalID _
                Then
                    ' htNames maps each source field name to its output name, so the source field
                    ' is the key whose value is the output field name. Fields without an entry
                    ' are skipped. Exclusions and the area or length check are not applied in
                    ' this branch.
                    If Not htNames Is Nothing Then
                        '*** try to get column name by the destination table column name
                        s = htNames.Keys.Cast(Of Object)().Where(Function(k) CStr(htNames(k)) = pField.Name).Select(Function(k) CStr(k)).FirstOrDefault()
                        ' For example, if htNames maps POPULATION_TOTAL to POPULATION, the output
                        ' field POPULATION reads the source field POPULATION_TOTAL. The lookup
                        ' scans every key once per output field.
                        bValid = True
                    Else

                        ' Without htNames, source and output fields are matched by identical
                        ' names. Area, length and excluded fields are rejected by comparing
                        ' upper-case names.
                        s = pField.Name
                        sName = UCase(pField.Name)
                        bValid = False

                        If Not sName = sTempName And Not sName = sAreaName Then
                            If Not cApExcludedFields Is Nothing Then
                                '*** find the matching apField
                                pApField = cApExcludedFields.GetApFieldByName(sName)
                                If pApField Is Nothing Then
                                    bValid = True
                                Else
                                    bValid = False
                                End If
                            Else
                                bValid = True
                            End If
                        End If
                    End If
                    If bValid And Not s = "" Then
                        ' A source without a matching field leaves that output field unset.
                        j = pRow.Fields.FindField(s)
                        If j >= 0 Then
                            ' A failure on one value is swallowed, so that field stays unset and
                            ' the rest of the row is still copied.
                            Try
                                If Not pFeatureOut Is Nothing Then
                                    pFeatureOut.Value(i) = pRow.Value(j)
                                Else
                                    pRowOut.Value(i) = pRow.Value(j)
                                End If

                            Catch ex As Exception
                            End Try


                        End If
                    End If
                End If
            Next i
            ' A plain table row has no shape: a feature made from it is stored with its values only.
            If Not pFeatureIn Is Nothing Then
                Dim pGeoDatasetIn As IGeoDataset
                Dim pGeoDatasetOut As IGeoDataset
                pGeoDatasetIn = pFeatureIn.Class
                pGeoDatasetOut = pFeatureOut.Class

                Dim ppoly As IGeometry

                ' ShapeCopy gives an independent geometry, so projecting it leaves the source
                ' feature unchanged.
                ppoly = pFeatureIn.ShapeCopy
                If Not pGeoDatasetIn.SpatialReference Is Nothing And _
                        Not pGeoDatasetOut.SpatialReference Is Nothing Then
                    ' Projection happens only when both spatial references are known and their
                    ' names differ. References with equal names are treated as the same. The input
                    ' reference is assigned first so Project has a defined source system.
                    If Not pGeoDatasetIn.SpatialReference.Name = pGeoDatasetOut.SpatialReference.Name Then
                        ppoly.SpatialReference = pGeoDatasetIn.SpatialReference
                        ppoly.Project(pGeoDatasetOut.SpatialReference)
                    End If
                End If

                pFeatureOut.Shape = ppoly

                ' Store commits the new feature with its values and shape.
                pFeatureOut.Store()
            Else
                pRowOut.Store()
            End If
            Return True

        Catch ex As Exception
            MsgBox("CopyRow2Table: " & ex.ToString)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds the year followed by month, day, an underscore, hour, minute and second. The
    ''' components, including milliseconds, which the string omits, are also returned through the
    ''' ByRef arguments. For month 3, day 5, 7:08:09, the padded form appends 0305_070809 to the
    ''' year and the unpadded form appends 35_789.
    ''' </summary>
    Public Shared Shadows Function getReportDateTimeAsString(ByVal d As DateTime, Optional ByVal bPad0 As Boolean = False, Optional ByRef yr As Integer = Nothing, Optional ByRef mon As Integer = Nothing, Optional ByRef day As Integer = Nothing, Optional ByRef hr As Integer = Nothing, Optional ByRef min As Integer = Nothing, Optional ByRef s As Integer = Nothing, Optional ByRef ms As Integer = Nothing) As String

        yr = d.Year : mon = d.Month : day = d.Day : hr = d.Hour : min = d.Minute : s = d.Second : ms = d.Millisecond

        Dim sb As New Text.StringBuilder(CStr(yr))

        If (bPad0) Then
            sb.Append(IIf(mon < 10, "0" & mon, CStr(mon)))
            sb.Append(IIf(day < 10, "0" & day, CStr(day)))
            sb.Append("_")
            sb.Append(IIf(hr < 10, "0" & hr, CStr(hr)))
            sb.Append(IIf(min < 10, "0" & min, CStr(min)))
            sb.Append(IIf(s < 10, "0" & s, CStr(s)))

        Else
            sb.Append(CStr(mon))
            sb.Append(CStr(day))
            sb.Append("_")
            sb.Append(CStr(hr))
            sb.Append(CStr(min))
            sb.Append(CStr(s))
        End If

        Return sb.ToString
    End Function

End Class

' Builds an empty output table or feature class in a target workspace by copying a source schema,
' or returns the existing dataset when one with the target name already opens. Each function reads
' optional settings (TRNFIELDS, TONAME, CONFIGKEYWORD and, for feature classes, SPATIALREF) from
' dParams, clones the source fields, renames fields from the translation list, removes excluded
' fields, and then calls CreateTable or CreateFeatureClass. bExist tells the caller whether the
' dataset was found rather than created. The shapefile variant also shortens field names and
' records the old-to-new names in htFieldNames, so callers can later match source values to output
' columns. No rows are copied here.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9
Imports VB = Microsoft.VisualBasic

Partial Public Class ApConfigImpact
    Inherits ApConfig


    ''' <summary>
    ''' Creates a table suited to a shapefile workspace, with field names cut to ten characters and
    ''' dots replaced. Any exception is caught and ignored, so a failure returns Nothing, or the
    ''' table already opened, and bExist may be left unset; callers must test the result for
    ''' Nothing.
    ''' </summary>
    Public Shared Function CopyTable2ShapeFileWks(ByVal pTable As ITable, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, ByRef htFieldNames As Hashtable, ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal tablename As String = "", Optional ByVal nameprefix As String = "", Optional ByVal namesuffix As String = "") As ITable

        Dim pTo As ITable
        Try
            ' htFieldNames is ByRef, so the caller gets back the table created here and can pass
            ' it to later calls to keep names unique across them.
            If (htFieldNames Is Nothing) Then htFieldNames = New Hashtable
            Dim pUtils As ApFramework9.ApUtilsGen = CType(apProgMgr, ApFramework9._ApProgWorkMgr).pUtils
            Dim cTrnFields As ApFramework9.TrnFields
            Dim sToName As String
            Dim sFDName As String
            Dim sConfigKeyWord As String
            ' Without dParams the translation list stays Nothing and sToName stays Nothing, which
            ' VB treats as equal to "" in the test below.
            If Not dParams Is Nothing Then
                cTrnFields = CType(dParams.GetValue("TRNFIELDS"), ApFramework9.TrnFields)
                sToName = CStr(dParams.GetValueString("TONAME"))
                sFDName = CStr(dParams.GetValueString("FDNAME"))
                sConfigKeyWord = CStr(dParams.GetValueString("CONFIGKEYWORD"))
            End If

            ' The name comes from TONAME, or from tablename when that is empty; the suffix is
            ' appended before the prefix is added, so "Parcels" with prefix "imp_" and suffix "_1"
            ' gives "imp_Parcels_1".
            If sToName = "" Then sToName = tablename
            If namesuffix <> "" Then sToName &= namesuffix
            If nameprefix <> "" Then sToName = nameprefix & sToName

            Dim pFeatWksp As IFeatureWorkspace
            pFeatWksp = CType(pWorkspace, IFeatureWorkspace)
            ' An existing table of that name is returned as it is: its schema is not compared or
            ' changed.
            pTo = pUtils.OpenTable(pWorkspace, sToName)
            If pTo Is Nothing Then
                bExist = False
                'Create the output feature class fields based on the inpput fetureclass
                Dim pFields As IFields
                pFields = pTable.Fields

                'Clone the fields so we can modify them for output
                Dim clone As IClone
                ' Cloning gives an independent fields collection, so the renames and deletes below
                ' do not touch the source table's schema.
                clone = pFields
                Dim pFieldsClone As IFields
                pFieldsClone = CType(clone.Clone, IFields)
                'Iterate through the fieldmap and set output field properties accordingly
                Dim eField As IField
                Dim eFieldEdit As IFieldEdit
                Dim lIndex As Long
                If Not cTrnFields Is Nothing Then
                    For Each oTrn As ApFramework9.TrnField In cTrnFields
                        ' A translation whose FromField is absent is skipped silently; a match
                        ' gets both its name and alias set to ToField.
                        lIndex = pFieldsClone.FindField(oTrn.FromField)
                        If lIndex >= 0 Then
                            eField = pFieldsClone.Field(lIndex)
                            If Not oTrn.FromField = oTrn.ToField Then
                                eFieldEdit = CType(eField, IFieldEdit)
                                eFieldEdit.AliasName = oTrn.ToField
                                eFieldEdit.Name = oTrn.ToField
                            End If
                        End If
                    Next
                End If
                ' clone now points at the renamed copy, so each later Clone call carries the
                ' translations.
                clone = pFieldsClone

                Dim pFieldsEdit2 As IFieldsEdit
                Dim pExclFields As IFields
                If Not cExcludedFields Is Nothing AndAlso cExcludedFields.Count > 0 Then
                    ' Exclusions are removed from a second clone, and each ApField's index is
                    ' overwritten with the position found (-1 when absent), which changes the
                    ' caller's objects.
                    pExclFields = CType(clone.Clone, IFields)
                    pFieldsEdit2 = CType(pExclFields, IFieldsEdit)

                    For Each oExcl As ApFramework9.ApField In cExcludedFields
                        oExcl.index = pExclFields.FindField(oExcl.Name)
                        If oExcl.index >= 0 Then ' table may not have these fields
                            eField = pExclFields.Field(oExcl.index)
                            pFieldsEdit2.DeleteField(eField)
                        End If
                    Next
                End If
                ' With no exclusions, a plain copy of the renamed fields is used, so the loop
                ' below always has a fields object to work on.
                If pExclFields Is Nothing Then
                    pExclFields = CType(clone.Clone, IFields)
                    pFieldsEdit2 = CType(pExclFields, IFieldsEdit)
                End If
                For i = 0 To pExclFields.FieldCount - 1
                    eField = pExclFields.Field(i)
                    ' The object-ID field keeps its name; every other field is renamed as needed.
                    Select Case eField.Type
                        Case esriFieldType.esriFieldTypeOID
                        Case Else
                            Dim sFName As String
                            Dim sNewFName As String
                            sFName = eField.Name
                            sNewFName = sFName
                            ' Names of ten or more characters are cut to their first ten and
                            ' passed to getUniqueName1 with the shared table, e.g.
                            ' "PARCEL_AREA_SQFT" starts as "PARCEL_ARE". Shorter names are not
                            ' checked against htFieldNames.
                            If sFName.Length >= 10 Then sNewFName = getUniqueName1(htFieldNames, sFName.Substring(0, 10)) 'trancuate the field name to 10 char to start because that will result in most name duplications, it also fixes the case where esrioid is too long
                            ' Dots are replaced after any shortening, so "owner.name" becomes
                            ' "owner_name".
                            sNewFName = VB.Replace(sNewFName, ".", "_")
                            eFieldEdit = CType(eField, IFieldEdit)
                            eFieldEdit.Name = sNewFName
                            ' The key is the name after translation, not the source table's name,
                            ' so a translated field is recorded under its ToField.
                            ApConfigBasic.HashtableAddValue(htFieldNames, sFName, sNewFName, False)
                    End Select
                Next
                'Create the output table(shape file), based on the iFields from the input feature class
                pTo = pFeatWksp.CreateTable(sToName, pExclFields, Nothing, Nothing, "")
            Else
                bExist = True
            End If
        Catch ex As Exception
        End Try
        Return pTo
    End Function

    ''' <summary>
    ''' Works like the shapefile variant but adds no prefix or suffix and does not shorten names. It
    ''' passes the source CLSID, EXTCLSID and the configuration keyword to CreateTable, and shows
    ''' any exception in a message box before returning.
    ''' </summary>
    Public Shared Function CopyTableRoot(ByVal pTable As ITable, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal tablename As String = "") As ITable

        Dim pTo As ITable
        Try
            Dim pUtils As ApFramework9.ApUtilsGen = CType(apProgMgr, ApFramework9._ApProgWorkMgr).pUtils
            Dim cTrnFields As ApFramework9.TrnFields
            Dim sToName As String
            Dim sFDName As String
            Dim sConfigKeyWord As String
            If Not dParams Is Nothing Then
                cTrnFields = CType(dParams.GetValue("TRNFIELDS"), ApFramework9.TrnFields)
                sToName = CStr(dParams.GetValueString("TONAME"))
                sFDName = CStr(dParams.GetValueString("FDNAME"))
                sConfigKeyWord = CStr(dParams.GetValueString("CONFIGKEYWORD"))
            End If

            ' Only TONAME or tablename sets the output name here.
            If sToName = "" Then sToName = tablename
            Dim pFeatWksp As IFeatureWorkspace
            pFeatWksp = CType(pWorkspace, IFeatureWorkspace)
            ' As in the shapefile variant, a table that already opens is returned unchanged and
            ' flagged through bExist.
            pTo = pUtils.OpenTable(pWorkspace, sToName)
            If pTo Is Nothing Then
                bExist = False
                'Create the output feature class fields based on the inpput fetureclass
                Dim pFields As IFields
                pFields = pTable.Fields

                'Clone the fields so we can modify them for output
                Dim clone As IClone
                clone = pFields
                Dim pFieldsClone As IFields
                pFieldsClone = CType(clone.Clone, IFields)
                'Iterate through the fieldmap and set output field properties accordingly
                Dim eField As IField
                Dim eFieldEdit As IFieldEdit
                Dim lIndex As Long
                If Not cTrnFields Is Nothing Then
                    For Each oTrn As ApFramework9.TrnField In cTrnFields
                        lIndex = pFieldsClone.FindField(oTrn.FromField)
                        If lIndex >= 0 Then
                            eField = pFieldsClone.Field(lIndex)
                            If Not oTrn.FromField = oTrn.ToField Then
                                eFieldEdit = CType(eField, IFieldEdit)
                                eFieldEdit.AliasName = oTrn.ToField
                                eFieldEdit.Name = oTrn.ToField
                            End If
                        End If
                    Next
                End If
                clone = pFieldsClone

                Dim pFieldsEdit2 As IFieldsEdit
                Dim pExclFields As IFields
                If Not cExcludedFields Is Nothing AndAlso cExcludedFields.Count > 0 Then
                    pExclFields = CType(clone.Clone, IFields)
                    pFieldsEdit2 = CType(pExclFields, IFieldsEdit)

                    ' The same index side effect on the caller's ApField objects happens here.
                    For Each oExcl As ApFramework9.ApField In cExcludedFields
                        oExcl.index = pExclFields.FindField(oExcl.Name)
                        If oExcl.index >= 0 Then ' table may not have these fields
                            eField = pExclFields.Field(oExcl.index)
                            pFieldsEdit2.DeleteField(eField)
                        End If
                    Next
                End If

                ' The no-exclusion case falls back to the renamed copy, so CreateTable always gets
                ' a fields collection.
                If pExclFields Is Nothing Then
                    pExclFields = CType(clone.Clone, IFields)
                End If
                bExist = False
                'Create the output table, based on the iFields from the input table
                pTo = pFeatWksp.CreateTable(sToName, pExclFields, pTable.CLSID, pTable.EXTCLSID, sConfigKeyWord)
            Else
                bExist = True
            End If
        Catch ex As Exception
            ' The message box blocks until it is dismissed, then the function returns whatever pTo
            ' holds, possibly Nothing.
            MsgBox("CopyTableRoot: " & ex.ToString)
        End Try
        Return pTo
    End Function

    ''' <summary>
    ''' Copies a feature class schema, with an optional new spatial reference for the geometry
    ''' field. An explicit pSpRefIn takes precedence over SPATIALREF in dParams. Errors are reported
    ''' in a message box, and the function returns whatever pTo holds.
    ''' </summary>
    Public Overloads Shared Function CopyFeatureClassRoot(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal pSpRefIn As ISpatialReference = Nothing, Optional ByVal OutputSpatialRef As ISpatialReference = Nothing) As IFeatureClass

        Dim pTo As IFeatureClass
        Try
            Dim pUtils As ApFramework9.ApUtilsGen = CType(apProgMgr, ApFramework9._ApProgWorkMgr).pUtils
            Dim cTrnFields As ApFramework9.TrnFields
            Dim sToName As String
            Dim sFDName As String
            Dim sConfigKeyWord As String
            If Not dParams Is Nothing Then
                cTrnFields = CType(dParams.GetValue("TRNFIELDS"), ApFramework9.TrnFields)
                If pSpRefIn Is Nothing Then pSpRefIn = CType(dParams.GetValue("SPATIALREF"), ISpatialReference)
                sToName = CStr(dParams.GetValueString("TONAME"))
                sFDName = CStr(dParams.GetValueString("FDNAME"))
                sConfigKeyWord = CStr(dParams.GetValueString("CONFIGKEYWORD"))
            End If

            ' Without TONAME the output takes the source's alias name, e.g. an alias "Roads"
            ' creates or opens "Roads".
            If sToName = "" Then sToName = pFeatureClass.AliasName
            Dim pFeatWksp As IFeatureWorkspace
            pFeatWksp = CType(pWorkspace, IFeatureWorkspace)
            ' An existing feature class of that name is returned as it is, and its spatial
            ' reference is not checked.
            pTo = pUtils.OpenFeatureClass(pWorkspace, sToName)
            If pTo Is Nothing Then
                bExist = False
                'Create the output feature class fields based on the inpput fetureclass
                Dim pFields As IFields
                pFields = pFeatureClass.Fields

                'Clone the fields so we can modify them for output
                Dim clone As IClone
                clone = pFields
                Dim pFieldsClone As IFields
                pFieldsClone = CType(clone.Clone, IFields)
                'Iterate through the fieldmap and set output field properties accordingly
                Dim eField As IField
                Dim eFieldEdit As IFieldEdit
                Dim lIndex As Long
                If Not cTrnFields Is Nothing Then
                    ' The shape field can be renamed here too. When OutputSpatialRef is given, it
                    ' is renamed back below, so it matches the shape field name passed to
                    ' CreateFeatureClass.
                    For Each oTrn As ApFramework9.TrnField In cTrnFields
                        lIndex = pFieldsClone.FindField(oTrn.FromField)
                        If lIndex >= 0 Then
                            eField = pFieldsClone.Field(lIndex)
                            If Not oTrn.FromField = oTrn.ToField Then
                                eFieldEdit = CType(eField, IFieldEdit)
                                eFieldEdit.AliasName = oTrn.ToField
                                eFieldEdit.Name = oTrn.ToField
                            End If
                        End If
                    Next
                End If
                clone = pFieldsClone

                Dim pFieldsEdit2 As IFieldsEdit
                Dim pExclFields As IFields
                If Not cExcludedFields Is Nothing AndAlso cExcludedFields.Count > 0 Then
                    pExclFields = CType(clone.Clone, IFields)
                    pFieldsEdit2 = CType(pExclFields, IFieldsEdit)

                    For Each oExcl As ApFramework9.ApField In cExcludedFields
                        oExcl.index = pExclFields.FindField(oExcl.Name)
                        If oExcl.index >= 0 Then ' table may not have these fields
                            eField = pExclFields.Field(oExcl.index)
                            pFieldsEdit2.DeleteField(eField)
                        End If
                    Next
                End If

                ' As in the other variants, the renamed copy is used when nothing is excluded.
                If pExclFields Is Nothing Then
                    pExclFields = CType(clone.Clone, IFields)
                    pFieldsEdit2 = CType(pExclFields, IFieldsEdit)
                End If
                ' apply property transformatioin
                If Not OutputSpatialRef Is Nothing Then

                    For i = 0 To pExclFields.FieldCount - 1
                        eField = pExclFields.Field(i)
                        Select Case eField.Type
                            Case esriFieldType.esriFieldTypeGeometry
                                Dim eGeometryDef As IGeometryDef
                                Dim eGeometryDefEdit As IGeometryDefEdit
                                eFieldEdit = CType(eField, IFieldEdit)
                                ' Restoring the source shape field name keeps the fields
                                ' consistent with the ShapeFieldName argument to
                                ' CreateFeatureClass.
                                eFieldEdit.Name = pFeatureClass.ShapeFieldName
                                If Not OutputSpatialRef Is Nothing Then
                                    eGeometryDef = eField.GeometryDef
                                    eGeometryDefEdit = CType(eGeometryDef, IGeometryDefEdit)
                                    ' The spatial reference is set through the edit interface of
                                    ' the cloned field's geometry definition, so only the output
                                    ' schema gets the new reference.
                                    eGeometryDefEdit.SpatialReference = OutputSpatialRef
                                End If
                        End Select

                    Next
                End If
                ' The source CLSID, EXTCLSID, feature type and shape field name are reused; the
                ' configuration keyword is the CONFIGKEYWORD value, or Nothing when dParams is
                ' absent.
                bExist = False
                'Create the output feature class, based on the iFields from the input feature class
                pTo = pFeatWksp.CreateFeatureClass(sToName, pExclFields, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyWord)
            Else
                bExist = True
            End If
        Catch ex As Exception
            ' The message includes the full exception text, including its stack trace.
            MsgBox("CopyFeatureClassRoot: " & ex.ToString)
        End Try
        Return pTo
    End Function

End Class

' Stand-in for ApUtilsGen of the ApFramework9 library, part of the framework replacement
' (README: stubs): the GIS helpers the commands call (pUtils, m_utilsGen, ApConfig.apUtilsGen),
' each doing its work on the ArcObjects stand-in: layers of the focus map, the in-memory
' workspaces opened through the stand-in's factories, datasets, fields, rasters and graphics.
' Raster analysis needs the Spatial Analyst licence, which the stand-in does not have.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ApFramework9

    Public Class ApUtilsGen
        Private mUtilsSup As ApUtilsSup

        ''' <summary>The string and file-name helpers.</summary>
        Public ReadOnly Property pUtilsSup As ApUtilsSup
            Get
                If mUtilsSup Is Nothing Then mUtilsSup = New ApUtilsSup
                Return mUtilsSup
            End Get
        End Property

#Region "Document and licence"
        ''' <summary>True when the document has been saved (it has a path); else shows sMsg and
        ''' returns False (no message when bSilent).</summary>
        Public Function IsDocumentSaved(ByVal app As IApplication, Optional ByVal sMsg As String = "Please save the ArcMap document before continuing.",
                                        Optional ByVal sTitle As String = "", Optional ByVal bSilent As Boolean = False) As Boolean
            If DocumentPath(app) <> "" Then Return True
            If Not bSilent Then MsgBox(If(String.IsNullOrEmpty(sMsg), "Please save the ArcMap document before continuing.", sMsg), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, sTitle)
            Return False
        End Function

        ''' <summary>Asks the host's licence manager, which answers "not licensed": False.</summary>
        Public Function CheckSpatialAnalystLicense() As Boolean
            Dim ao As IAoInitialize = New AoInitialize
            Return ao.IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeAdvanced) = esriLicenseStatus.esriLicenseAvailable
        End Function

        Private Shared Function DocumentPath(ByVal app As IApplication) As String
            Dim a As ESRI.ArcGIS.Framework.Application = TryCast(app, ESRI.ArcGIS.Framework.Application)
            If a Is Nothing Then Return ""
            Return If(a.DocumentPath, "")
        End Function

        ''' <summary>The folder of the saved document with a trailing separator; "" when unsaved.</summary>
        Public Function GetMxdPath(ByVal app As IApplication) As String
            Dim s As String = DocumentPath(app)
            If s = "" Then Return ""
            Dim iSep As Integer = s.LastIndexOfAny({"\"c, "/"c})
            If iSep < 0 Then Return "." & IO.Path.DirectorySeparatorChar
            Return s.Substring(0, iSep + 1)
        End Function

        ''' <summary>The document's file name without its extension; "" when unsaved.</summary>
        Public Function GetMxdName(ByVal app As IApplication) As String
            Dim s As String = DocumentPath(app)
            If s = "" Then Return ""
            Return IO.Path.GetFileNameWithoutExtension(s.Substring(s.LastIndexOfAny({"\"c, "/"c}) + 1))
        End Function

        ''' <summary>Shows the help file at the topic; a missing file (or one that can't be opened
        ''' here) is reported with a message.</summary>
        Public Sub OpenHelpFile(ByVal hWnd As Integer, ByVal sFile As String, Optional ByVal sTopic As String = "")
            If String.IsNullOrEmpty(sFile) OrElse Not IO.File.Exists(sFile) Then
                MsgBox("The help file was not found: " & sFile, MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Help")
                Return
            End If
            Try
                Process.Start(sFile)
            Catch ex As Exception
                MsgBox("The help file " & sFile & " can't be opened here (" & ex.Message & ").", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Help")
            End Try
        End Sub

        ''' <summary>True when no edit session is open; otherwise asks to stop editing and returns False.</summary>
        Public Function ChkEditState(ByVal app As IApplication) As Boolean
            Dim ed As ESRI.ArcGIS.Editor.IEditor = Nothing
            If app IsNot Nothing Then
                Dim id As New UID With {.Value = "esriCore.Editor"}
                ed = TryCast(app.FindExtensionByCLSID(id), ESRI.ArcGIS.Editor.IEditor)
            End If
            If ed Is Nothing OrElse ed.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then Return True
            MsgBox("Please stop editing before continuing.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Edit session")
            Return False
        End Function
#End Region

#Region "Workspaces"
        ''' <summary>A vector workspace by the path's kind: .gdb file geodatabase, .mdb personal
        ''' geodatabase, .sde server database, else a folder of shapefiles. Nothing for an empty path.</summary>
        Public Function OpenVectorWorkSpace(ByVal sPath As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            If String.IsNullOrEmpty(sPath) Then Return Nothing
            Select Case Ext(sPath)
                Case ".gdb" : Return New FileGDBWorkspaceFactory().OpenFromFile(sPath, hWnd)
                Case ".mdb" : Return New AccessWorkspaceFactory().OpenFromFile(sPath, hWnd)
                Case ".sde" : Return New SdeWorkspaceFactory().OpenFromFile(sPath, hWnd)
                Case Else : Return New ShapefileWorkspaceFactory().OpenFromFile(sPath, hWnd)
            End Select
        End Function
        Private Shared Function Ext(ByVal sPath As String) As String
            Dim s As String = sPath.Replace("\"c, "/"c).TrimEnd("/"c)
            Return IO.Path.GetExtension(s).ToLowerInvariant()
        End Function

        Public Function OpenAccessWorkSpace(ByVal sPath As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            If String.IsNullOrEmpty(sPath) Then Return Nothing
            Return New AccessWorkspaceFactory().OpenFromFile(sPath, hWnd)
        End Function

        Public Function OpenShapeFileWorkSpace(ByVal sPath As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            If String.IsNullOrEmpty(sPath) Then Return Nothing
            Return New ShapefileWorkspaceFactory().OpenFromFile(sPath, hWnd)
        End Function

        Public Function OpenFeatureWorkspace(ByVal sPath As String) As IFeatureWorkspace
            Return CType(OpenVectorWorkSpace(sPath), IFeatureWorkspace)
        End Function

        ''' <summary>A raster workspace: a geodatabase for .gdb or .mdb, else a folder of rasters.</summary>
        Public Function OpenRasterWorkspace(ByVal sPath As String) As IWorkspace
            If String.IsNullOrEmpty(sPath) Then Return Nothing
            If Ext(sPath) = ".gdb" OrElse Ext(sPath) = ".mdb" Then Return OpenVectorWorkSpace(sPath)
            Return New RasterWorkspaceFactory().OpenFromFile(sPath, 0)
        End Function

        ''' <summary>The file geodatabase at the path if it has been made; Nothing otherwise.</summary>
        Public Function Try2OpenFileGDB(ByVal sPath As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            If String.IsNullOrEmpty(sPath) Then Return Nothing
            Dim f As New FileGDBWorkspaceFactory
            If Not f.IsWorkspace(sPath) Then Return Nothing
            Return f.OpenFromFile(sPath, hWnd)
        End Function

        ''' <summary>The file geodatabase sName in the folder, made when missing (bCreated True then).
        ''' The last two arguments change nothing here.</summary>
        Public Function Try2OpenOrCreateFileGDB(ByVal sFolder As String, ByVal sName As String, ByVal hWnd As Integer, ByRef bCreated As Boolean,
                                                Optional ByVal oUnused As Object = Nothing, Optional ByVal bUnused As Boolean = True) As IWorkspace
            Dim sPath As String = JoinPath(sFolder, sName)
            Dim f As New FileGDBWorkspaceFactory
            bCreated = Not f.IsWorkspace(sPath)
            Return f.OpenFromFile(sPath, hWnd)
        End Function

        ''' <summary>The personal geodatabase sName (".mdb" added when it has no extension) in sPath.</summary>
        Public Function GetMDBWorkspace(ByVal sName As String, Optional ByVal bUnused As Boolean = False, Optional ByVal sPath As String = "") As IWorkspace
            If IO.Path.GetExtension(sName) = "" Then sName &= ".mdb"
            Return OpenAccessWorkSpace(JoinPath(sPath, sName))
        End Function

        ''' <summary>Makes (or opens) the personal geodatabase sName in sDir; bCreated tells whether it is new.</summary>
        Public Function CreateMDBWorkSpace(ByVal sName As String, ByRef bCreated As Boolean, ByVal sDir As String) As IWorkspace
            If IO.Path.GetExtension(sName) = "" Then sName &= ".mdb"
            Dim sPath As String = JoinPath(sDir, sName)
            Dim f As New AccessWorkspaceFactory
            bCreated = Not f.IsWorkspace(sPath)
            Return f.OpenFromFile(sPath, 0)
        End Function

        ''' <summary>Asks for a folder or geodatabase and opens it as a vector workspace; Nothing on Cancel.</summary>
        Public Function BrowseForWorkSpace(ByVal hWnd As Integer, ByVal sPath As String, Optional ByVal sTitle As String = "",
                                           Optional ByVal bUnused As Boolean = False, Optional ByVal sCaption As String = "") As IWorkspace
            Using d As New System.Windows.Forms.FolderBrowserDialog
                d.Description = If(sTitle <> "", sTitle, sCaption)
                If Not String.IsNullOrEmpty(sPath) Then d.SelectedPath = sPath
                If d.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return Nothing
                Return OpenVectorWorkSpace(d.SelectedPath)
            End Using
        End Function

        ''' <summary>The workspace's path; "" without a workspace.</summary>
        Public Function getWorkspacePath(ByVal pWorkspace As IWorkspace, Optional ByVal oUnused1 As Object = Nothing, Optional ByVal oUnused2 As Object = Nothing) As String
            If pWorkspace Is Nothing Then Return ""
            Return pWorkspace.PathName
        End Function

        ''' <summary>In-memory workspaces are not versioned: nothing to register.</summary>
        Public Function Try2RegisterAsVersioned(ByVal pDataset As Object, Optional ByVal bUnused As Boolean = False) As Boolean
            Return True
        End Function

        ''' <summary>Deletes the dataset sName from the workspace at sPath, or every dataset of that
        ''' workspace when sName is its own name (a temporary geodatabase). Without a path there is
        ''' nothing to remove.</summary>
        Public Sub try2RemoveTempFiles(Optional ByVal sPath As String = "", Optional ByVal sName As String = "")
            If String.IsNullOrEmpty(sPath) Then Return
            Dim ws As IWorkspace = OpenVectorWorkSpace(sPath)
            Dim sWsName As String = IO.Path.GetFileNameWithoutExtension(sPath.Replace("\"c, "/"c).TrimEnd("/"c))
            For Each ds As IDataset In AllDatasets(ws, True)
                If String.IsNullOrEmpty(sName) OrElse String.Equals(ds.Name, sName, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(sWsName, sName, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        ds.Delete()
                    Catch ex As Exception
                    End Try
                End If
            Next
        End Sub

        ''' <summary>Deletes the rasters of the workspace whose names start with sPrefix.</summary>
        Public Sub try2RemoveTempRasters(ByVal pWorkspace As Object, ByVal sPrefix As String)
            Dim ws As IWorkspace = TryCast(pWorkspace, IWorkspace)
            If ws Is Nothing AndAlso TypeOf pWorkspace Is String Then ws = OpenRasterWorkspace(CStr(pWorkspace))
            If ws Is Nothing Then Return
            For Each ds As IDataset In AllDatasets(ws, False).Where(Function(d) d.Type = esriDatasetType.esriDTRasterDataset).ToList()
                If ds.Name.StartsWith(If(sPrefix, ""), StringComparison.OrdinalIgnoreCase) Then ds.Delete()
            Next
        End Sub

        ''' <summary>Copies the domains the target workspace lacks.</summary>
        Public Function CopyDomains(ByVal fromWorkspace As IWorkspace, ByVal toWorkspace As IWorkspace) As Boolean
            Dim src As IWorkspaceDomains = TryCast(fromWorkspace, IWorkspaceDomains)
            Dim dst As IWorkspaceDomains = TryCast(toWorkspace, IWorkspaceDomains)
            If src Is Nothing OrElse dst Is Nothing Then Return False
            Dim e As IEnumDomain = src.Domains
            Dim d As IDomain = e.Next
            While d IsNot Nothing
                If dst.DomainByName(d.Name) Is Nothing Then dst.AddDomain(d)
                d = e.Next
            End While
            Return True
        End Function
#End Region

#Region "Datasets"
        ''' <summary>
        ''' The dataset sName of the type (esriDTAny: any) in the workspace, opened from sLocation
        ''' when pWorkspace is Nothing (and handed back). sDatasets names the feature dataset to
        ''' look in ("*": the root and every feature dataset; ""; the root). For a raster, sDatasets
        ''' is the folder inside sLocation. Nothing when there is no such dataset.
        ''' </summary>
        Public Function GetDatasetByName(Optional ByVal hWnd As Integer = 0, Optional ByVal sLocation As String = "", Optional ByVal sDatasets As String = "",
                                         Optional ByVal sName As String = "", Optional ByVal dsType As esriDatasetType = esriDatasetType.esriDTAny,
                                         Optional ByRef pWorkspace As IWorkspace = Nothing) As Object
            If String.IsNullOrEmpty(sName) Then Return Nothing
            Dim bRaster As Boolean = dsType = esriDatasetType.esriDTRasterDataset
            If pWorkspace Is Nothing Then
                If String.IsNullOrEmpty(sLocation) Then Return Nothing
                If bRaster Then
                    pWorkspace = OpenRasterWorkspace(If(sDatasets = "" OrElse sDatasets = "*" OrElse Ext(sLocation) = ".gdb", sLocation, JoinPath(sLocation, sDatasets)))
                Else
                    pWorkspace = OpenVectorWorkSpace(sLocation)
                End If
            End If
            If pWorkspace Is Nothing Then Return Nothing
            Dim candidates As IEnumerable(Of IDataset)
            If sDatasets = "*" OrElse bRaster Then
                candidates = AllDatasets(pWorkspace, True)
            ElseIf sDatasets <> "" AndAlso dsType <> esriDatasetType.esriDTFeatureDataset Then
                Dim fds As IDataset = AllDatasets(pWorkspace, False).FirstOrDefault(Function(d) d.Type = esriDatasetType.esriDTFeatureDataset AndAlso SameName(d.Name, sDatasets))
                candidates = If(fds Is Nothing, AllDatasets(pWorkspace, False), Enumerate(fds.Subsets))
            Else
                candidates = AllDatasets(pWorkspace, False)
            End If
            Return candidates.FirstOrDefault(Function(d) SameName(d.Name, sName) AndAlso (dsType = esriDatasetType.esriDTAny OrElse d.Type = dsType))
        End Function

        Public Function GetpDataset(ByVal pWorkspace As IWorkspace, ByVal sName As String, Optional ByVal dsType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
            Return CType(GetDatasetByName(0, "", "*", sName, dsType, pWorkspace), IDataset)
        End Function

        Public Function GetpFeatureClassInWorkspace(ByVal pWorkspace As IWorkspace, ByVal sName As String) As IFeatureClass
            Return CType(GetDatasetByName(0, "", "*", sName, esriDatasetType.esriDTFeatureClass, pWorkspace), IFeatureClass)
        End Function

        ''' <summary>Makes the counter table APUNIQUEID (IDNAME, LASTID, with the HYDROID and OTHERS
        ''' counters at 0) and the layer key table LAYERKEYTABLE where the workspace lacks them.</summary>
        Friend Function CreateIdTables(ByVal pWorkspace As IWorkspace, ByVal sLayerKeyField As String, ByVal sIDField As String,
                                       ByVal sLayerNameField As String, ByVal sIDNameField As String) As Boolean
            Dim fws As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
            If GetpTableInWorkspace(pWorkspace, "APUNIQUEID") Is Nothing Then
                Dim t As ITable = fws.CreateTable("APUNIQUEID", NewFields({sIDNameField, "LASTID"}), Nothing, Nothing, "")
                For Each sName As String In {sIDField, "OTHERS"}
                    Dim r As IRow = t.CreateRow()
                    r.Value(t.FindField(sIDNameField)) = sName
                    r.Value(t.FindField("LASTID")) = 0
                    r.Store()
                Next
            End If
            If GetpTableInWorkspace(pWorkspace, "LAYERKEYTABLE") Is Nothing Then
                fws.CreateTable("LAYERKEYTABLE", NewFields({sLayerNameField, sLayerKeyField, sIDNameField}), Nothing, Nothing, "")
            End If
            Return True
        End Function

        Private Shared Function NewFields(ByVal names As String()) As IFields
            Dim flds As IFieldsEdit = New Fields
            For Each s As String In names
                Dim f As IFieldEdit = New Field
                f.Name_2 = s
                If s = "LASTID" Then f.Type_2 = esriFieldType.esriFieldTypeInteger
                flds.AddField(f)
            Next
            Return flds
        End Function

        ''' <summary>The table or feature class of that name in the workspace; Nothing when there is none.</summary>
        Public Function GetpTableInWorkspace(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable
            If pWorkspace Is Nothing Then Return Nothing
            Return CType(AllDatasets(pWorkspace, True).FirstOrDefault(Function(d) TypeOf d Is ITable AndAlso SameName(d.Name, sName)), ITable)
        End Function

        ''' <summary>The feature class of that name in the workspace (root or feature dataset); Nothing when there is none.</summary>
        Public Function OpenFeatureClass(ByVal pWorkspace As Object, ByVal sName As String) As IFeatureClass
            Dim ws As IWorkspace = TryCast(pWorkspace, IWorkspace)
            If ws Is Nothing OrElse String.IsNullOrEmpty(sName) Then Return Nothing
            Return GetpFeatureClassInWorkspace(ws, sName)
        End Function

        ''' <summary>The table (or feature class) of that name; Nothing when there is none.</summary>
        Public Function OpenTable(ByVal pWorkspace As Object, ByVal sName As String, Optional ByVal oUnused As Object = Nothing) As ITable
            Dim ws As IWorkspace = TryCast(pWorkspace, IWorkspace)
            If ws Is Nothing OrElse String.IsNullOrEmpty(sName) Then Return Nothing
            Return GetpTableInWorkspace(ws, sName)
        End Function

        ''' <summary>The raster dataset sName in the workspace (opened from sPath when none is given); Nothing when missing.</summary>
        Public Function OpenRasterDataset(ByVal sName As String, Optional ByVal sPath As String = "", Optional ByVal pWorkspace As Object = Nothing) As IRasterDataset
            Dim ws As IWorkspace = TryCast(pWorkspace, IWorkspace)
            If ws Is Nothing Then ws = OpenRasterWorkspace(sPath)
            If ws Is Nothing Then Return Nothing
            Return CType(GetDatasetByName(0, "", "", sName, esriDatasetType.esriDTRasterDataset, ws), IRasterDataset)
        End Function

        ''' <summary>The name of the feature dataset holding a feature class (or of the feature dataset itself); "" at the root.</summary>
        Public Function GetFeatureDatasetName(ByVal pDataset As Object) As String
            If TypeOf pDataset Is IFeatureDataset Then Return CType(pDataset, IFeatureDataset).Name
            Dim fc As IFeatureClass = TryCast(pDataset, IFeatureClass)
            If fc Is Nothing OrElse fc.FeatureDataset Is Nothing Then Return ""
            Return fc.FeatureDataset.Name
        End Function

        ''' <summary>The feature dataset sName of the workspace, made with the spatial reference when missing.</summary>
        Public Function CreateDataset(ByVal sName As String, ByVal pWorkspace As IWorkspace, Optional ByVal pSpatialReference As ISpatialReference = Nothing) As IFeatureDataset
            Dim existing As Object = GetDatasetByName(0, "", "", sName, esriDatasetType.esriDTFeatureDataset, pWorkspace)
            If existing IsNot Nothing Then Return CType(existing, IFeatureDataset)
            Return CType(pWorkspace, IFeatureWorkspace).CreateFeatureDataset(sName, If(pSpatialReference, New UnknownCoordinateSystem))
        End Function

        ''' <summary>
        ''' Makes a feature class in a feature dataset or workspace. Without fields it gets an object
        ''' id field (sOIDName) and a shape field (sShapeName) of the shape type, with the spatial
        ''' reference given, else the feature dataset's; given fields get those two when they lack
        ''' them. A geodatabase gets the unique ID tables it lacks. CLSIDs, keyword, M and Z flags and
        ''' grid size change nothing here.
        ''' </summary>
        Public Function CreateDatasetFeatureClass(ByVal pContainer As Object, ByVal sName As String, ByVal featureType As esriFeatureType, ByVal shapeType As esriGeometryType,
                                                  Optional ByVal pFields As IFields = Nothing, Optional ByVal pCLSID As UID = Nothing, Optional ByVal pEXTCLSID As UID = Nothing,
                                                  Optional ByVal sKeyword As String = "", Optional ByVal sOIDName As String = "OBJECTID", Optional ByVal sShapeName As String = "Shape",
                                                  Optional ByVal pSpatialReference As ISpatialReference = Nothing, Optional ByVal hasM As Object = Nothing,
                                                  Optional ByVal hasZ As Object = Nothing, Optional ByVal dGridSize As Double = 0) As IFeatureClass
            If String.IsNullOrEmpty(sOIDName) Then sOIDName = "OBJECTID"
            If String.IsNullOrEmpty(sShapeName) Then sShapeName = "Shape"
            If pSpatialReference Is Nothing AndAlso TypeOf pContainer Is IGeoDataset Then pSpatialReference = CType(pContainer, IGeoDataset).SpatialReference
            Dim flds As IFieldsEdit = New Fields
            If pFields IsNot Nothing Then
                For i As Integer = 0 To pFields.FieldCount - 1
                    flds.AddField(pFields.Field(i))
                Next
            End If
            Dim iShape As Integer = -1
            For i As Integer = 0 To flds.FieldCount - 1
                If flds.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then iShape = i
            Next
            If flds.FindField(sOIDName) < 0 AndAlso Not Enumerable.Range(0, flds.FieldCount).Any(Function(i) flds.Field(i).Type = esriFieldType.esriFieldTypeOID) Then
                Dim f As IFieldEdit = New Field
                f.Name_2 = sOIDName : f.Type_2 = esriFieldType.esriFieldTypeOID
                flds.AddField(f)
            End If
            If iShape < 0 Then
                Dim gd As IGeometryDefEdit = New GeometryDef
                gd.GeometryType_2 = shapeType
                gd.SpatialReference_2 = pSpatialReference
                Dim f As IFieldEdit = New Field
                f.Name_2 = sShapeName : f.Type_2 = esriFieldType.esriFieldTypeGeometry : f.GeometryDef_2 = gd
                flds.AddField(f)
            Else
                sShapeName = flds.Field(iShape).Name
            End If
            ' A geodatabase that gets a new feature class is set up to give HydroIDs.
            Dim ws As IWorkspace = If(TypeOf pContainer Is IFeatureDataset, CType(pContainer, IDataset).Workspace, TryCast(pContainer, IWorkspace))
            If ws IsNot Nothing AndAlso ws.Type <> esriWorkspaceType.esriFileSystemWorkspace Then CreateIdTables(ws, "LAYERKEY", "HYDROID", "LAYERNAME", "IDNAME")
            If TypeOf pContainer Is IFeatureDataset Then
                Return CType(pContainer, IFeatureDataset).CreateFeatureClass(sName, flds, pCLSID, pEXTCLSID, featureType, sShapeName, sKeyword)
            End If
            Return CType(pContainer, IFeatureWorkspace).CreateFeatureClass(sName, flds, pCLSID, pEXTCLSID, featureType, sShapeName, sKeyword)
        End Function

        ''' <summary>Makes a table in the workspace with the fields (an object id field when none is given).</summary>
        Public Function CreatepTable(ByVal pWorkspace As IWorkspace, ByVal sName As String, Optional ByVal pFields As IFields = Nothing) As ITable
            Dim flds As IFields = If(pFields, New Fields)
            Return CType(pWorkspace, IFeatureWorkspace).CreateTable(sName, flds, Nothing, Nothing, "")
        End Function

        ''' <summary>Deletes every row of the table.</summary>
        Public Function RemoveAllRecords(ByVal app As IApplication, ByVal pTable As ITable, Optional ByVal pWorkspace As Object = Nothing) As Boolean
            If pTable Is Nothing Then Return False
            pTable.DeleteSearchedRows(Nothing)
            Return True
        End Function

        ''' <summary>Sets the field (by name) of the row; False when the row has no such field.</summary>
        Public Function SetValue(ByVal pRow As IRowBuffer, ByVal sFieldName As String, ByVal value As Object) As Boolean
            If pRow Is Nothing Then Return False
            Dim i As Integer = pRow.Fields.FindField(sFieldName)
            If i < 0 Then Return False
            pRow.Value(i) = value
            Return True
        End Function

        ''' <summary>sBase when no dataset or file of that name is in sPath, else sBase with the first
        ''' free number (1, 2, ...).</summary>
        Public Function GetUniqueName(ByVal sBase As String, ByVal sPath As String) As String
            Dim ws As IWorkspace = If(String.IsNullOrEmpty(sPath), Nothing, OpenRasterWorkspace(sPath))
            Dim used As Func(Of String, Boolean) = Function(s) (ws IsNot Nothing AndAlso AllDatasets(ws, True).Any(Function(d) SameName(d.Name, s))) OrElse
                                                            (Not String.IsNullOrEmpty(sPath) AndAlso (IO.File.Exists(JoinPath(sPath, s)) OrElse IO.Directory.Exists(JoinPath(sPath, s))))
            Return FirstFree(sBase, used)
        End Function

        ''' <summary>sBase when the workspace has no dataset of that name, else sBase with the first free number.</summary>
        Public Function GetUniqueFeatureClassName(ByVal pWorkspace As IWorkspace, ByVal sBase As String) As String
            Return FirstFree(sBase, Function(s) pWorkspace IsNot Nothing AndAlso AllDatasets(pWorkspace, True).Any(Function(d) SameName(d.Name, s)))
        End Function

        Private Shared Function FirstFree(ByVal sBase As String, ByVal used As Func(Of String, Boolean)) As String
            If Not used(sBase) Then Return sBase
            Dim i As Integer = 1
            While used(sBase & i)
                i += 1
            End While
            Return sBase & i
        End Function

        ''' <summary>
        ''' Copies a feature class with its rows into the workspace under sName, inside the feature
        ''' dataset sDatasets when one is named (made when missing). An existing class of that name
        ''' is replaced. The last two arguments change nothing here.
        ''' </summary>
        Public Function CopyFeatureClassWithData(ByVal app As IApplication, ByVal pSource As IFeatureClass, ByVal sDatasets As String, ByVal sName As String,
                                                 ByVal pWorkspace As IWorkspace, Optional ByVal iUnused As Integer = 0, Optional ByVal oUnused As Object = Nothing) As IFeatureClass
            Dim old As IDataset = GetpDataset(pWorkspace, sName, esriDatasetType.esriDTFeatureClass)
            If old IsNot Nothing Then old.Delete()
            Dim container As Object = pWorkspace
            If Not String.IsNullOrEmpty(sDatasets) AndAlso pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                container = CreateDataset(sDatasets, pWorkspace, CType(pSource, IGeoDataset).SpatialReference)
            End If
            Dim flds As IFields = CType(CType(pSource.Fields, IClone).Clone(), IFields)
            Dim target As IFeatureClass = CreateDatasetFeatureClass(container, sName, pSource.FeatureType, pSource.ShapeType, flds, Nothing, Nothing, "", pSource.OIDFieldName, pSource.ShapeFieldName)
            Dim c As IFeatureCursor = pSource.Search(Nothing, False)
            Dim f As IFeature = c.NextFeature
            While f IsNot Nothing
                Dim n As IFeature = target.CreateFeature()
                For i As Integer = 0 To target.Fields.FieldCount - 1
                    Dim fld As IField = target.Fields.Field(i)
                    If fld.Type = esriFieldType.esriFieldTypeOID Then Continue For
                    Dim j As Integer = pSource.FindField(fld.Name)
                    If j >= 0 Then n.Value(i) = f.Value(j)
                Next
                n.Store()
                f = c.NextFeature
            End While
            Return target
        End Function

        ''' <summary>
        ''' Makes the feature class an ApLayer describes (its name, shape and feature type, and its
        ''' ApFields as fields) in the workspace, inside its TargetDatasets feature dataset when it
        ''' names one, and sets the layer's pLayer to a feature layer of it. 0 on success, 1 when it
        ''' can't be made. An existing class of that name is used as it is.
        ''' </summary>
        Public Function CreateFeatureLayerFromApLayer(ByVal oApLayer As ApLayer, ByVal pWorkspace As IWorkspace, Optional ByVal sOIDName As String = "OBJECTID",
                                                      Optional ByVal sShapeName As String = "SHAPE", Optional ByVal o5 As Object = Nothing, Optional ByVal o6 As Object = Nothing,
                                                      Optional ByVal o7 As Object = Nothing, Optional ByVal o8 As Object = Nothing, Optional ByVal o9 As Object = Nothing,
                                                      Optional ByVal o10 As Object = Nothing, Optional ByVal o11 As Object = Nothing) As Integer
            Try
                Dim fc As IFeatureClass = GetpFeatureClassInWorkspace(pWorkspace, oApLayer.Name)
                If fc Is Nothing Then
                    Dim flds As IFieldsEdit = New Fields
                    For Each f As ApField In oApLayer.Fields
                        If flds.FindField(f.Name) < 0 AndAlso f.MustExist <> ApFieldMustExist.MustNotExist Then flds.AddField(NewField(f))
                    Next
                    Dim container As Object = pWorkspace
                    If oApLayer.TargetDatasets <> "" AndAlso pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then container = CreateDataset(oApLayer.TargetDatasets, pWorkspace)
                    fc = CreateDatasetFeatureClass(container, oApLayer.Name, oApLayer.FeatureType, oApLayer.ShapeType, flds, Nothing, Nothing, "", sOIDName, sShapeName)
                End If
                Dim fl As IFeatureLayer = New FeatureLayer
                fl.FeatureClass = fc
                fl.Name = If(oApLayer.Alias <> "", oApLayer.Alias, oApLayer.Name)
                oApLayer.pLayer = fl
                oApLayer.Fields.UpdateFieldsIndex(fc)
                Return 0
            Catch ex As Exception
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' Checks the ApFields against the table of the layer (its pTable, else its feature layer's
        ''' class): a field that must exist (1, 4, 5) and is missing, or that must not exist (2) and is
        ''' there, is an error; a field to add when missing (3) is added; every field gets its index.
        ''' 0 when all is well, else the number of failing fields, with one line each in sMsg.
        ''' Rasters and layers without a table have no fields to check.
        ''' </summary>
        Public Function AllFieldsOk(ByVal app As IApplication, ByVal oLayer As Object, ByVal cFields As ApFields, ByVal pSchemaWorkspace As IWorkspace, ByRef sMsg As String) As Integer
            sMsg = ""
            Dim pTable As ITable = Nothing
            Dim sLayerName As String = ""
            If TypeOf oLayer Is ApLayer Then
                Dim l As ApLayer = CType(oLayer, ApLayer)
                sLayerName = l.Name
                If l.LayerType = ApLayerType.apRasterLayer Then Return 0
                pTable = l.pTable
                If pTable Is Nothing AndAlso TypeOf l.pLayer Is IFeatureLayer Then pTable = CType(CType(l.pLayer, IFeatureLayer).FeatureClass, ITable)
            ElseIf TypeOf oLayer Is IFeatureLayer Then
                pTable = CType(CType(oLayer, IFeatureLayer).FeatureClass, ITable)
                sLayerName = CType(oLayer, ILayer).Name
            ElseIf TypeOf oLayer Is ITable Then
                pTable = CType(oLayer, ITable)
            End If
            If pTable Is Nothing OrElse cFields Is Nothing Then Return 0
            Dim nErrors As Integer = 0
            Dim lines As New List(Of String)
            ' An output layer's table is given the fields it lacks, whatever their flag.
            Dim bOutput As Boolean = TypeOf oLayer Is ApLayer AndAlso Not CType(oLayer, ApLayer).ForInput
            For Each f As ApField In cFields
                Dim i As Integer = pTable.FindField(f.Name)
                Dim eMustExist As ApFieldMustExist = f.MustExist
                If bOutput Then eMustExist = ApFieldMustExist.AddIfNotExists
                Select Case eMustExist
                    Case ApFieldMustExist.MustNotExist
                        If i >= 0 Then lines.Add("Field " & f.Name & " must not exist in " & sLayerName & ".")
                    Case ApFieldMustExist.AddIfNotExists
                        If i < 0 Then
                            Try
                                pTable.AddField(NewField(f))
                                i = pTable.FindField(f.Name)
                            Catch ex As Exception
                                lines.Add("Field " & f.Name & " could not be added to " & sLayerName & ": " & ex.Message)
                            End Try
                        End If
                    Case ApFieldMustExist.apfmeIgnore
                    Case Else
                        If i < 0 Then lines.Add("Field " & f.Name & " (" & f.TagName & ") is missing in " & sLayerName & ".")
                End Select
                f.index = i
            Next
            sMsg = String.Join(vbCrLf, lines)
            Return lines.Count
        End Function

        ''' <summary>A field as an ApField describes it (type, width; the name as given).</summary>
        Private Shared Function NewField(ByVal f As ApField) As IField
            Dim fe As IFieldEdit = New Field
            fe.Name_2 = f.Name
            fe.AliasName_2 = If(f.Alias <> "", f.Alias, f.Name)
            fe.Type_2 = f.Type
            If f.FieldWidth > 0 Then fe.Length_2 = f.FieldWidth
            Return fe
        End Function
#End Region

#Region "Map and layers"
        Private Shared Function AllLayers(ByVal pMap As IMap) As List(Of ILayer)
            Dim result As New List(Of ILayer)
            If pMap Is Nothing Then Return result
            Dim todo As New Queue(Of ILayer)
            For i As Integer = 0 To pMap.LayerCount - 1
                todo.Enqueue(pMap.Layer(i))
            Next
            While todo.Count > 0
                Dim l As ILayer = todo.Dequeue()
                result.Add(l)
                Dim c As ICompositeLayer = TryCast(l, ICompositeLayer)
                If c IsNot Nothing Then
                    For i As Integer = 0 To c.Count - 1
                        todo.Enqueue(c.Layer(i))
                    Next
                End If
            End While
            Return result
        End Function

        ''' <summary>The first layer of the map (group layers included) with that name, ignoring case
        ''' unless bCaseSensitive; Nothing when there is none.</summary>
        Public Function GetpLayerByName(ByVal pMap As IMap, ByVal sName As String, Optional ByVal bCaseSensitive As Boolean = False) As ILayer
            If String.IsNullOrEmpty(sName) Then Return Nothing
            Dim cmp As StringComparison = If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Return AllLayers(pMap).FirstOrDefault(Function(l) String.Equals(l.Name, sName, cmp))
        End Function

        ''' <summary>The first feature layer with that name; Nothing when there is none.</summary>
        Public Function GetpFeatureLayer(ByVal pMap As IMap, ByVal sName As String, Optional ByVal bCaseSensitive As Boolean = False) As IFeatureLayer
            Dim cmp As StringComparison = If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Return CType(AllLayers(pMap).FirstOrDefault(Function(l) TypeOf l Is IFeatureLayer AndAlso String.Equals(l.Name, sName, cmp)), IFeatureLayer)
        End Function

        ''' <summary>The first feature layer whose feature class has that name; Nothing when there is none.</summary>
        Public Function GetpLayerByFeatureClassName(ByVal pMap As IMap, ByVal sName As String, Optional ByVal bCaseSensitive As Boolean = False) As IFeatureLayer
            Return CType(AllLayers(pMap).FirstOrDefault(Function(l) TypeOf l Is IFeatureLayer AndAlso CType(l, IFeatureLayer).FeatureClass IsNot Nothing AndAlso
                                                        (SameName(CType(CType(l, IFeatureLayer).FeatureClass, IDataset).Name, sName) OrElse SameName(CType(l, IFeatureLayer).FeatureClass.AliasName, sName))), IFeatureLayer)
        End Function

        ''' <summary>The first layer whose dataset (feature class or raster) has that name, in the
        ''' feature dataset sDatasets when one is named; Nothing when there is none.</summary>
        Public Function GetpLayerByDatasetName(ByVal pMap As IMap, ByVal sName As String, Optional ByVal sDatasets As String = "") As ILayer
            If String.IsNullOrEmpty(sName) Then Return Nothing
            For Each l As ILayer In AllLayers(pMap)
                Dim ds As IDataset = LayerDataset(l)
                If ds Is Nothing OrElse Not SameName(ds.Name, sName) Then Continue For
                If Not String.IsNullOrEmpty(sDatasets) AndAlso Not SameName(GetFeatureDatasetName(ds), sDatasets) Then Continue For
                Return l
            Next
            Return Nothing
        End Function

        Private Shared Function LayerDataset(ByVal l As ILayer) As IDataset
            If TypeOf l Is IFeatureLayer Then Return TryCast(CType(l, IFeatureLayer).FeatureClass, IDataset)
            If TypeOf l Is IRasterLayer Then Return TryCast(CType(l, IRasterLayer).Raster, IDataset)
            Return Nothing
        End Function

        ''' <summary>The standalone table of the map with that name (table or dataset name); with
        ''' esriDTFeatureClass also the feature classes of its layers. Nothing when there is none.</summary>
        Public Function GetpTable(ByVal pMap As IMap, ByVal sName As String, Optional ByVal dsType As esriDatasetType = esriDatasetType.esriDTTable, Optional ByVal sDatasets As String = "") As ITable
            Dim stc As IStandaloneTableCollection = TryCast(pMap, IStandaloneTableCollection)
            If stc IsNot Nothing AndAlso dsType <> esriDatasetType.esriDTFeatureClass Then
                For i As Integer = 0 To stc.StandaloneTableCount - 1
                    Dim st As IStandaloneTable = stc.StandaloneTable(i)
                    If st.Table Is Nothing Then Continue For
                    If SameName(st.Name, sName) OrElse (TypeOf st.Table Is IDataset AndAlso SameName(CType(st.Table, IDataset).Name, sName)) Then Return st.Table
                Next
            End If
            If dsType = esriDatasetType.esriDTFeatureClass OrElse dsType = esriDatasetType.esriDTAny Then
                Dim l As ILayer = GetpLayerByDatasetName(pMap, sName, sDatasets)
                If TypeOf l Is IFeatureLayer Then Return CType(CType(l, IFeatureLayer).FeatureClass, ITable)
            End If
            Return Nothing
        End Function

        ''' <summary>Where the layer's data is: workspace path, feature dataset and name joined by
        ''' "\" (as the framework's callers cut it); "" for a layer without data.</summary>
        Public Function GetLayerPath(ByVal pLayer As ILayer) As String
            Dim ds As IDataset = LayerDataset(pLayer)
            If ds Is Nothing OrElse ds.Workspace Is Nothing Then Return ""
            Dim sPath As String = ds.Workspace.PathName
            If Not sPath.EndsWith("\") AndAlso Not sPath.EndsWith("/") Then sPath &= "\"
            Dim sFds As String = GetFeatureDatasetName(ds)
            If sFds <> "" Then sPath &= sFds & "\"
            Return sPath & ds.Name
        End Function

        ''' <summary>The union of the extents of the map's layers; False when the map shows nothing.</summary>
        Public Function GetMapExtentFull(ByVal pMap As IMap, ByRef dXMin As Double, ByRef dXMax As Double, ByRef dYMin As Double, ByRef dYMax As Double) As Boolean
            Dim env As New Envelope
            For Each l As ILayer In AllLayers(pMap)
                Try
                    Dim g As IGeoDataset = TryCast(l, IGeoDataset)
                    If g IsNot Nothing AndAlso l.Valid Then env.Union(g.Extent)
                Catch ex As Exception
                End Try
            Next
            If env.IsEmpty Then Return False
            dXMin = env.XMin : dXMax = env.XMax : dYMin = env.YMin : dYMax = env.YMax
            Return True
        End Function

        Private Shared Function FocusMap(ByVal app As IApplication) As IMap
            Return CType(app.Document, IMxDocument).FocusMap
        End Function

        ''' <summary>Adds the layer to the application's focus map.</summary>
        Public Sub AddLayer(ByVal app As IApplication, ByVal pLayer As ILayer)
            FocusMap(app).AddLayer(pLayer)
        End Sub

        ''' <summary>Adds a raster (a raster, raster dataset or raster layer) to the focus map as a
        ''' layer named sName, visible as asked; the legend is expanded as asked.</summary>
        Public Function AddRasterLayer(ByVal app As IApplication, ByVal pRaster As Object, ByVal sName As String,
                                       Optional ByVal bVisible As Boolean = True, Optional ByVal bExpand As Boolean = True) As IRasterLayer
            Dim rl As IRasterLayer
            If TypeOf pRaster Is IRasterLayer Then
                rl = CType(pRaster, IRasterLayer)
            Else
                rl = New RasterLayer
                If TypeOf pRaster Is IRasterDataset Then
                    rl.CreateFromDataset(CType(pRaster, IRasterDataset))
                ElseIf TypeOf pRaster Is IRaster Then
                    rl.CreateFromRaster(CType(pRaster, IRaster))
                Else
                    Throw New COMException("Not a raster: " & If(pRaster Is Nothing, "Nothing", pRaster.GetType().Name))
                End If
            End If
            rl.Name = sName
            rl.Visible = bVisible
            If TypeOf rl Is ILegendInfo Then CType(rl, ILegendInfo).LegendGroup(0).Visible = bExpand
            AddLayer(app, rl)
            Return rl
        End Function
#End Region

#Region "Rasters"
        Private Shared Function NoLicence() As COMException
            Return New COMException("The Spatial Analyst licence is not available: raster analysis can't run here.", &H80040A1A)
        End Function

        ''' <summary>
        ''' Stores the raster permanently as sName in the raster workspace named by location: a path,
        ''' a workspace, or a dataset whose workspace is used. An existing raster of that name is
        ''' replaced. The other arguments change nothing here.
        ''' </summary>
        Public Function MakePermanentGrid(ByVal pRaster As Object, ByVal oLocation As Object, ByVal sName As String,
                                          Optional ByVal o4 As Object = Nothing, Optional ByVal s5 As String = "",
                                          Optional ByVal o6 As Object = Nothing, Optional ByVal o7 As Object = Nothing) As IRasterDataset
            Dim ws As IWorkspace
            If TypeOf oLocation Is IWorkspace Then
                ws = CType(oLocation, IWorkspace)
            ElseIf TypeOf oLocation Is IDataset Then
                ws = CType(oLocation, IDataset).Workspace
            Else
                ws = OpenRasterWorkspace(CStr(oLocation))
            End If
            If ws Is Nothing Then Throw New COMException("No raster workspace for " & sName)
            If TypeOf pRaster Is IRasterLayer Then pRaster = CType(pRaster, IRasterLayer).Raster
            Dim sa As ISaveAs = TryCast(pRaster, ISaveAs)
            If sa Is Nothing Then Throw New COMException("Not a raster: " & sName)
            Dim old As Object = GetDatasetByName(0, "", "", sName, esriDatasetType.esriDTRasterDataset, ws)
            If old IsNot Nothing AndAlso old IsNot pRaster Then CType(old, IDataset).Delete()
            If old Is pRaster Then Return CType(pRaster, IRasterDataset)
            Return CType(sa.SaveAs(sName, ws, "GRID"), IRasterDataset)
        End Function

        ''' <summary>Extracting by a polygon is a Spatial Analyst operation: it refuses.</summary>
        Public Function extractByPolygon(ByVal pRaster As Object, ByVal pPolygon As IPolygon, Optional ByVal o3 As Object = Nothing, Optional ByVal o4 As Object = Nothing) As IGeoDataset
            Throw NoLicence()
        End Function

        ''' <summary>The centre of the raster cell holding the point (a raster, raster dataset or raster
        ''' layer); the point itself when it is outside the raster.</summary>
        Public Function SnapToCellCenter(ByVal pPoint As IPoint, ByVal pRaster As Object) As IPoint
            If TypeOf pRaster Is IRasterLayer Then pRaster = CType(pRaster, IRasterLayer).Raster
            Dim r As MemRaster = TryCast(pRaster, MemRaster)
            If r Is Nothing Then Throw New COMException("Not a raster of the stand-in.")
            Dim iRow, iCol As Integer
            If Not r.CellOf(pPoint.X, pPoint.Y, iRow, iCol) Then Return pPoint
            Dim c As IPoint = r.CellCenter(iRow, iCol)
            c.SpatialReference = pPoint.SpatialReference
            Return c
        End Function

        ''' <summary>A raster analysis environment with the raster's cell size and its extent (or the
        ''' envelope), made the default for new operations.</summary>
        Public Function SetAnalysisEnvironment(ByVal pGeoDataset As IGeoDataset, Optional ByVal pEnvelope As IEnvelope = Nothing) As IRasterAnalysisEnvironment
            Dim env As IRasterAnalysisEnvironment = New RasterAnalysis
            env.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, pGeoDataset)
            env.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, If(CObj(pEnvelope), pGeoDataset))
            If pGeoDataset IsNot Nothing Then env.OutSpatialReference = pGeoDataset.SpatialReference
            env.SetAsNewDefaultEnvironment()
            Return env
        End Function
#End Region

#Region "Graphics"
        Public Function GetRGBColor(ByVal iRed As Integer, ByVal iGreen As Integer, ByVal iBlue As Integer) As IRgbColor
            Dim c As IRgbColor = New RgbColor
            c.Red = iRed : c.Green = iGreen : c.Blue = iBlue
            Return c
        End Function

        ''' <summary>A marker element at the point with a simple marker of the colour, size and style.</summary>
        Public Function CreateMarkerElement2(ByVal pPoint As IPoint, ByVal pColor As IColor, ByVal dSize As Double, ByVal style As esriSimpleMarkerStyle) As IElement
            Dim sym As ISimpleMarkerSymbol = New SimpleMarkerSymbol
            sym.Color = If(pColor, GetRGBColor(255, 0, 0))
            sym.Size = dSize
            sym.Style = style
            Dim e As New MarkerElement
            e.Symbol = sym
            e.Geometry = pPoint
            Return e
        End Function

        ''' <summary>Adds a marker named sName at the point to the map's graphics (red circles when no
        ''' colour is given). The last three arguments change nothing here.</summary>
        Public Function AddGraphicPoint(ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal dSize As Double, ByVal pColor As IColor, ByVal iStyle As Integer,
                                        ByVal sName As String, Optional ByVal b7 As Boolean = False, Optional ByVal i8 As Integer = 0, Optional ByVal b9 As Boolean = False) As IElement
            Dim e As IElement = CreateMarkerElement2(pPoint, pColor, dSize, CType(iStyle, esriSimpleMarkerStyle))
            CType(e, IElementProperties).Name = If(sName, "")
            CType(pMap, IActiveView).GraphicsContainer.AddElement(e, 0)
            Return e
        End Function

        ''' <summary>Deletes the map's graphics named sName.</summary>
        Public Sub RemoveElementsByName(ByVal pMap As IMap, ByVal sName As String)
            Dim gc As IGraphicsContainer = CType(pMap, IActiveView).GraphicsContainer
            Dim found As New List(Of IElement)
            gc.Reset()
            Dim e As IElement = gc.Next
            While e IsNot Nothing
                If TypeOf e Is IElementProperties AndAlso String.Equals(CType(e, IElementProperties).Name, sName, StringComparison.OrdinalIgnoreCase) Then found.Add(e)
                e = gc.Next
            End While
            For Each x As IElement In found
                gc.DeleteElement(x)
            Next
        End Sub
#End Region

#Region "Helpers"
        ''' <summary>The datasets of a workspace: at its root, and with bDeep also the feature classes of its feature datasets.</summary>
        Private Shared Function AllDatasets(ByVal ws As IWorkspace, ByVal bDeep As Boolean) As List(Of IDataset)
            Dim result As New List(Of IDataset)
            If ws Is Nothing Then Return result
            For Each d As IDataset In Enumerate(ws.Datasets(esriDatasetType.esriDTAny))
                result.Add(d)
                If bDeep AndAlso d.Type = esriDatasetType.esriDTFeatureDataset Then result.AddRange(Enumerate(d.Subsets))
            Next
            Return result
        End Function
        Private Shared Function Enumerate(ByVal e As IEnumDataset) As List(Of IDataset)
            Dim result As New List(Of IDataset)
            If e Is Nothing Then Return result
            e.Reset()
            Dim d As IDataset = e.Next
            While d IsNot Nothing
                result.Add(d)
                d = e.Next
            End While
            Return result
        End Function
        ''' <summary>Names compare without case; a qualified name (OWNER.NAME) matches its last part.</summary>
        Private Shared Function SameName(ByVal a As String, ByVal b As String) As Boolean
            a = If(a, "") : b = If(b, "")
            If String.Equals(a, b, StringComparison.OrdinalIgnoreCase) Then Return True
            Return String.Equals(a.Substring(a.LastIndexOf("."c) + 1), b.Substring(b.LastIndexOf("."c) + 1), StringComparison.OrdinalIgnoreCase)
        End Function
        ''' <summary>A folder and a name joined with the folder's own separator ("\" when it has none).</summary>
        Friend Shared Function JoinPath(ByVal sFolder As String, ByVal sName As String) As String
            If String.IsNullOrEmpty(sFolder) Then Return sName
            If sFolder.EndsWith("\") OrElse sFolder.EndsWith("/") Then Return sFolder & sName
            Return sFolder & If(sFolder.Contains("/") AndAlso Not sFolder.Contains("\"), "/", "\") & sName
        End Function
#End Region
    End Class

    Public Class ApUtilsGenClass : Inherits ApUtilsGen
    End Class

End Namespace

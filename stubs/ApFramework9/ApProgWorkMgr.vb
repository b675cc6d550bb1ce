' Stand-in for ApProgWorkMgr of the ApFramework9 library, part of the framework replacement
' (README: stubs). It is the ArcMap extension the commands find through FindExtensionByCLSID: it
' reads the tools' configuration (ArcHydroTools.xml), turns its layer nodes into ApLayers, and
' shows the input/output layer dialog made of part 007's ApForm and ApInputProcessor.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB

Namespace ApFramework9

    ''' <summary>The members other code reaches through the manager's interface.</summary>
    Public Interface _ApProgWorkMgr
        Function GetResString(ByVal key As ApKeyConstants) As String
        ReadOnly Property pUtils As ApUtilsGen
        Property pApp As IApplication
    End Interface

    Public Class ApProgWorkMgr
        Implements _ApProgWorkMgr, IExtension

        Private mApp As IApplication
        Private mDoc As MSXML2.DOMDocument
        Private mFile As String = ""
        Private ReadOnly mUtils As New ApUtilsGen
        Private ReadOnly mXMLMgr As New ApXMLMgr(Me)
        Public iProgDebug As Short
        Public strConfigNodeName As String = ""

        ''' <summary>The key strings of ApKeyConstants: element and attribute names of the
        ''' configuration, and the keys of the dialog parameters.</summary>
        Private Shared ReadOnly ResStrings As New Dictionary(Of Integer, String) From {
            {101, "Title"}, {136, "HelpFileName"}, {102, "HelpTopic"}, {105, "Verify"}, {103, "MapName"},
            {132, "ConfigNodeName"}, {104, "DefaultLocation"}, {106, "VectorLocation"}, {107, "RasterLocation"},
            {108, "TimeSeriesLocation"}, {109, "SchemaDatabaseLocation"}, {110, "DllPath"}, {111, "FrameworkConfig"},
            {112, "TemplateView"}, {113, "ProgParams"}, {114, "MapViews"}, {115, "ApLayers"}, {116, "ApLayer"},
            {117, "ApFields"}, {118, "ApField"}, {119, "TargetLocation"}, {120, "TargetDatasets"}, {121, "TagName"},
            {122, "Name"}, {123, "Alias"}, {124, "Desc"}, {125, "LayerType"}, {126, "FeatureType"}, {127, "ShapeType"},
            {128, "CanCreate"}, {129, "Type"}, {130, "FieldWidth"}, {131, "Decimals"}, {133, "AllowNull"},
            {134, "<Null>"}, {135, "DomainName"}, {137, "SubtypeName"}, {138, "Default"}, {139, "ApFunctions"},
            {140, "ApFunction"}, {141, "HasZ"}, {142, "HasM"}, {143, "Value"}, {144, "UserForm"},
            {145, "UserFormdParams"}, {146, "AdditionalParams"}, {147, "Required"}, {148, "ForInput"}}

        Public Function GetResString(ByVal key As ApKeyConstants) As String Implements _ApProgWorkMgr.GetResString
            Dim s As String = ""
            ResStrings.TryGetValue(CInt(key), s)
            Return s
        End Function

#Region "Extension and application"
        Public ReadOnly Property Name As String Implements IExtension.Name
            Get
                Return "ApFramework9"
            End Get
        End Property
        Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
            mApp = TryCast(initializationData, IApplication)
        End Sub
        Public Sub Shutdown() Implements IExtension.Shutdown
            mApp = Nothing
        End Sub

        Public Property pApp As IApplication Implements _ApProgWorkMgr.pApp
            Get
                Return mApp
            End Get
            Set(ByVal value As IApplication)
                mApp = value
            End Set
        End Property
        Public ReadOnly Property pMxDoc As IMxDocument
            Get
                Return CType(mApp.Document, IMxDocument)
            End Get
        End Property
        Public ReadOnly Property pMap As IMap
            Get
                Return pMxDoc.FocusMap
            End Get
        End Property
        Public ReadOnly Property pUtils As ApUtilsGen Implements _ApProgWorkMgr.pUtils
            Get
                Return mUtils
            End Get
        End Property
        Public ReadOnly Property pUtilsSup As ApUtilsSup
            Get
                Return mUtils.pUtilsSup
            End Get
        End Property
        Public ReadOnly Property pXMLMgr As ApXMLMgr
            Get
                Return mXMLMgr
            End Get
        End Property
        Friend ReadOnly Property Document As MSXML2.DOMDocument
            Get
                Return mDoc
            End Get
        End Property

        ''' <summary>Shows a message in the status bar.</summary>
        Public Sub SetMsg(ByVal sMsg As String)
            If mApp IsNot Nothing Then mApp.StatusBar.Message(0) = sMsg
        End Sub

        Public Function ShowMsgBox(ByVal sMsg As String, Optional ByVal sTitle As String = "", Optional ByVal owner As Object = Nothing, Optional ByVal mode As Object = Nothing) As MsgBoxResult
            Return MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
        End Function

        Public Function GetElementName(ByVal pMap As IMap) As String
            Return pMap.Name
        End Function

        ''' <summary>0: the namespace, 1: the component name the framework registers its tables under.</summary>
        Public Function GetAppConst(ByVal i As Integer) As String
            Return If(i = 0, "ApFramework9", "ApProgWorkMgr")
        End Function
#End Region

#Region "Configuration"
        ''' <summary>Loads the configuration file and returns the name of its configuration node
        ''' (the first child of the root that is not the default node); "" when it can't be read.</summary>
        Public Function LoadXml(ByVal sFile As String) As String
            Dim doc As New MSXML2.DOMDocument
            If Not doc.load(sFile) OrElse doc.documentElement Is Nothing Then Return ""
            mDoc = doc
            mFile = sFile
            strConfigNodeName = ""
            For Each n As MSXML2.IXMLDOMNode In doc.documentElement.childNodes
                If n.nodeType = MSXML2.tagDOMNodeType.NODE_ELEMENT AndAlso n.nodeName <> GetResString(ApKeyConstants.apResDefaultNodeName) Then
                    strConfigNodeName = n.nodeName
                    Exit For
                End If
            Next
            If strConfigNodeName = "" Then strConfigNodeName = GetResString(ApKeyConstants.apResDefaultNodeName)
            Return strConfigNodeName
        End Function

        Private Function ConfigNode(ByVal sConfig As String) As MSXML2.IXMLDOMNode
            If mDoc Is Nothing Then Return Nothing
            If sConfig = "" Then sConfig = strConfigNodeName
            Return mDoc.documentElement.selectSingleNode(sConfig)
        End Function

        Private Shared Function TextOf(ByVal n As MSXML2.IXMLDOMNode, ByVal sDefault As String) As String
            Return If(n Is Nothing, sDefault, n.text)
        End Function

        ''' <summary>ProgParams/sName of the configuration node, else of the default node.</summary>
        Public Function GetProgramParam(ByVal sConfig As String, ByVal sName As String, Optional ByVal sDefault As String = "") As String
            Dim sParams As String = GetResString(ApKeyConstants.apResProgParams) & "/" & sName
            Dim n As MSXML2.IXMLDOMNode = ConfigNode(sConfig)
            If n IsNot Nothing Then n = n.selectSingleNode(sParams)
            If n Is Nothing AndAlso mDoc IsNot Nothing Then n = mDoc.documentElement.selectSingleNode(GetResString(ApKeyConstants.apResDefaultNodeName) & "/" & sParams)
            Return TextOf(n, sDefault)
        End Function

        Public Function GetHelpFileName(ByVal sConfig As String) As String
            Return GetProgramParam(sConfig, GetResString(ApKeyConstants.apResHelpFileName))
        End Function

        ''' <summary>The ApFunction node of a function: ApFunctions/ApFunction[@TagName=...].</summary>
        Public Function GetFunctionNode(ByVal sConfig As String, ByVal sFunction As String, Optional ByVal sUnused As String = "") As MSXML2.IXMLDOMNode
            Dim n As MSXML2.IXMLDOMNode = ConfigNode(sConfig)
            If n Is Nothing Then Return Nothing
            Return n.selectSingleNode(GetResString(ApKeyConstants.apResApFunctions) & "/" & GetResString(ApKeyConstants.apResApFunction) & "[@TagName='" & sFunction & "']")
        End Function

        ''' <summary>The node at an XPath below the function's node.</summary>
        Public Function GetFunctionParamNode(ByVal sConfig As String, ByVal sFunction As String, ByVal sPath As String, Optional ByVal sUnused As String = "") As MSXML2.IXMLDOMNode
            Dim n As MSXML2.IXMLDOMNode = GetFunctionNode(sConfig, sFunction)
            If n Is Nothing OrElse sPath = "" Then Return n
            Return n.selectSingleNode(sPath)
        End Function

        ''' <summary>The text of a function's parameter; sDefault when the configuration has none.</summary>
        Public Function GetFunctionParam(ByVal sConfig As String, ByVal sFunction As String, ByVal sParam As String, Optional ByVal sDefault As String = "") As String
            Return TextOf(GetFunctionParamNode(sConfig, sFunction, sParam), sDefault)
        End Function

        ''' <summary>Sets a function's parameter and saves the configuration; False when the function
        ''' or the parameter is not in the configuration.</summary>
        Public Function SetFunctionParam(ByVal sConfig As String, ByVal sFunction As String, ByVal sParam As String, ByVal sValue As String, Optional ByVal sUnused As String = "") As Boolean
            Dim n As MSXML2.IXMLDOMNode = GetFunctionParamNode(sConfig, sFunction, sParam)
            If n Is Nothing OrElse sParam = "" Then Return False
            n.text = sValue
            Return Save()
        End Function

        Friend Function Save() As Boolean
            Try
                mDoc.save(mFile)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>The layers an ApLayers node lists, keyed by the attribute sKey (TagName).</summary>
        Public Function GetApLayers(ByVal pNode As MSXML2.IXMLDOMNode, Optional ByVal sKey As String = "TagName") As ApLayers
            Dim layers As New ApLayers
            If pNode Is Nothing Then Return layers
            For Each n As MSXML2.IXMLDOMNode In pNode.selectNodes(GetResString(ApKeyConstants.apResLayerNode))
                Dim l As ApLayer = LayerFromNode(n)
                layers.Add(l, Attr(n, sKey, l.TagName))
            Next
            Return layers
        End Function

        Private Function LayerFromNode(ByVal n As MSXML2.IXMLDOMNode) As ApLayer
            Dim l As ApLayer = New ApLayers().Create(Attr(n, "TagName", ""))
            l.Name = Attr(n, "Name", l.TagName)
            l.Alias = Attr(n, "Alias", l.Name)
            l.Desc = Attr(n, "Desc", l.Alias)
            l.LayerType = CType(Number(Attr(n, "LayerType", "0")), ApLayerType)
            l.CanCreate = CType(Number(Attr(n, "CanCreate", CStr(CInt(ApLayerCreation.apMustOverwrite)))), ApLayerCreation)
            l.ShapeType = CType(Number(Attr(n, "ShapeType", CStr(CInt(esriGeometryType.esriGeometryPoint)))), esriGeometryType)
            l.FeatureType = CType(Number(Attr(n, "FeatureType", CStr(CInt(esriFeatureType.esriFTSimple)))), esriFeatureType)
            l.ForInput = Truth(Attr(n, "ForInput", "True"))
            l.AllowNull = Truth(Attr(n, "AllowNull", "False"))
            l.TargetLocation = Attr(n, "TargetLocation", "")
            l.TargetDatasets = Attr(n, "TargetDatasets", "")
            l.LayerKey = Attr(n, "LayerKey", "")
            l.SubTypeName = Attr(n, "SubtypeName", "")
            l.Fields = GetApFields(n.selectSingleNode(GetResString(ApKeyConstants.apResFields)))
            l.XMLNode = n
            Return l
        End Function

        ''' <summary>The fields an ApFields node lists, keyed by TagName.</summary>
        Public Function GetApFields(ByVal pNode As MSXML2.IXMLDOMNode) As ApFields
            Dim fields As New ApFields
            If pNode Is Nothing Then Return fields
            For Each n As MSXML2.IXMLDOMNode In pNode.selectNodes(GetResString(ApKeyConstants.apResField))
                Dim f As ApField = fields.Create(Attr(n, "TagName", ""))
                f.Name = Attr(n, "Name", f.TagName)
                f.Alias = Attr(n, "Alias", f.Name)
                f.Type = CType(Number(Attr(n, "Type", CStr(CInt(esriFieldType.esriFieldTypeString)))), esriFieldType)
                f.MustExist = CType(Number(Attr(n, "MustExist", CStr(CInt(ApFieldMustExist.apMustExist)))), ApFieldMustExist)
                f.FieldWidth = Number(Attr(n, "FieldWidth", "0"))
                f.Decimals = Number(Attr(n, "Decimals", "0"))
                f.DomainName = Attr(n, "DomainName", "")
                f.AdditionalParams = Attr(n, "AdditionalParams", "")
                Dim pLayers As MSXML2.IXMLDOMNode = n.selectSingleNode(GetResString(ApKeyConstants.apResLayersNode))
                If pLayers IsNot Nothing Then f.ApLayers = GetApLayers(pLayers)
                fields.Add(f, f.TagName)
            Next
            Return fields
        End Function

        Private Shared Function Attr(ByVal n As MSXML2.IXMLDOMNode, ByVal sName As String, ByVal sDefault As String) As String
            Dim a As MSXML2.IXMLDOMNode = n.attributes.getNamedItem(sName)
            Return If(a Is Nothing, sDefault, a.text)
        End Function
        Private Shared Function Number(ByVal s As String) As Integer
            Dim i As Integer
            If Integer.TryParse(s, i) Then Return i
            Return 0
        End Function
        Private Shared Function Truth(ByVal s As String) As Boolean
            Return s = "1" OrElse String.Equals(s, "True", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>A location of the map's view (MapViews/map/sName), else of the program parameters.</summary>
        Private Function MapViewParam(ByVal sConfig As String, ByVal sMap As String, ByVal sName As String) As String
            Dim n As MSXML2.IXMLDOMNode = ConfigNode(sConfig)
            If n IsNot Nothing Then n = n.selectSingleNode(GetResString(ApKeyConstants.apResMapViews) & "/" & If(IsNumeric(sMap), "Z" & sMap, sMap) & "/" & sName)
            If n IsNot Nothing AndAlso n.text <> "" Then Return n.text
            Return GetProgramParam(sConfig, sName)
        End Function

        ''' <summary>Where new vector outputs go: the configured location, else the geodatabase named
        ''' after the map beside the document.</summary>
        Public Function GetVectorLocation(ByVal sConfig As String, ByVal sMap As String) As String
            Dim s As String = MapViewParam(sConfig, sMap, GetResString(ApKeyConstants.apResVectorLocation))
            If s = "" Then s = mUtils.GetMxdPath(mApp) & sMap & ".gdb"
            Return s
        End Function

        ''' <summary>Where new rasters go: the configured location, else the folder named after the map
        ''' beside the document; with its closing separator, as callers append the dataset folder.</summary>
        Public Function GetRasterLocation(ByVal sConfig As String, ByVal sMap As String) As String
            Dim s As String = MapViewParam(sConfig, sMap, GetResString(ApKeyConstants.apResRasterLocation))
            If s = "" Then s = mUtils.GetMxdPath(mApp) & sMap
            Return ApUtilsGen.JoinPath(s, "")
        End Function

        Public Function GetSchemaDatabaseLocation(ByVal sConfig As String) As String
            Return GetProgramParam(sConfig, GetResString(ApKeyConstants.apResSchemaDatabaseLocation))
        End Function

        ''' <summary>The workspace holding the schema of the tools' layers; Nothing when none is configured.</summary>
        Public Function GetSchemaWorkspace(ByVal sConfig As String) As IWorkspace
            Dim s As String = GetSchemaDatabaseLocation(sConfig)
            If s = "" Then Return Nothing
            Return New FileGDBWorkspaceFactory().OpenFromFile(s, 0)
        End Function

        ''' <summary>The XPath of the layer nodes of a map's view.</summary>
        Private Function MapViewLayersPath(ByVal sConfig As String, ByVal sMap As String) As String
            Return String.Join("/", {GetResString(ApKeyConstants.apResRootNodeName), sConfig, GetResString(ApKeyConstants.apResMapViews), If(IsNumeric(sMap), "Z" & sMap, sMap), GetResString(ApKeyConstants.apResLayersNode), GetResString(ApKeyConstants.apResLayerNode)})
        End Function

        ''' <summary>The layer of the map view's layer list whose attribute sAttr is sValue.</summary>
        Public Function GetApLayerByTagName(ByVal sValue As String, ByVal sAttr As String, ByVal sPath As String) As ApLayer
            If mDoc Is Nothing Then Return Nothing
            Dim n As MSXML2.IXMLDOMNode = mDoc.selectSingleNode("/" & sPath & "[@" & sAttr & "='" & sValue & "']")
            If n Is Nothing Then Return Nothing
            Return LayerFromNode(n)
        End Function
#End Region

#Region "Unique ID tables"
        ''' <summary>Makes the counter table APUNIQUEID (IDNAME, LASTID, with the HYDROID and OTHERS
        ''' counters at 0) and the layer key table LAYERKEYTABLE where the workspace lacks them.</summary>
        Public Function CreateUniqueIdTables(ByVal pWorkspace As IWorkspace, ByVal sNamespace As Object, ByVal sComponent As Object,
                                             ByVal sLayerKeyField As String, ByVal sIDField As String, ByVal sLayerNameField As String,
                                             ByVal sUnused As String, ByVal sIDNameField As String) As Boolean
            Return mUtils.CreateIdTables(pWorkspace, sLayerKeyField, sIDField, sLayerNameField, sIDNameField)
        End Function

        ''' <summary>Records an output layer's key in the layer key table (one row per layer name).</summary>
        Public Function UpdateLayerKey(ByVal pWorkspace As IWorkspace, ByVal oApLayer As ApLayer, ByVal sConfig As String,
                                       ByVal sIDTable As String, ByVal sLayerKeyTable As String, ByVal sLayerKeyField As String,
                                       ByVal sIDField As String, ByVal sLayerNameField As String) As Boolean
            If oApLayer Is Nothing OrElse oApLayer.LayerKey = "" Then Return False
            Dim t As ITable = mUtils.GetpTableInWorkspace(pWorkspace, sLayerKeyTable)
            If t Is Nothing OrElse t.FindField(sLayerNameField) < 0 OrElse t.FindField(sLayerKeyField) < 0 Then Return False
            Dim q As IQueryFilter = New QueryFilter With {.WhereClause = sLayerNameField & " = '" & Replace(oApLayer.Name, "'", "''") & "'"}
            Dim c As ICursor = t.Search(q, False)
            Dim r As IRow = c.NextRow
            If r Is Nothing Then
                r = t.CreateRow()
                r.Value(t.FindField(sLayerNameField)) = oApLayer.Name
            End If
            r.Value(t.FindField(sLayerKeyField)) = oApLayer.LayerKey
            r.Store()
            Return True
        End Function
#End Region

#Region "Layer dialog"
        ''' <summary>
        ''' Shows the input/output layer dialog for the layers (part 007's ApForm with one labelled
        ''' combo per input and one labelled text box per output, run by ApInputProcessor). OK gives
        ''' the layers under key 0, bound to the chosen map layers; Cancel gives ApError 20000 under key 1.
        ''' </summary>
        Public Function GetApLayersByCollection(ByVal apLayers As ApLayers, ByVal dParams As dCollection) As dCollection
            Dim result As New dCollection
            Dim sConfig As String = dParams.GetValueString(GetResString(ApKeyConstants.apResConfigNodeName))
            If sConfig = "" Then sConfig = strConfigNodeName
            Dim sMap As String = dParams.GetValueString(GetResString(ApKeyConstants.apResMapName))
            If sMap = "" Then
                ' An empty map name means the focus map, for the processor too.
                sMap = pMap.Name
                dParams.SetValue(sMap, GetResString(ApKeyConstants.apResMapName))
            End If
            For Each l As ApLayer In apLayers
                ' The map view's layer of the same tag says what kind of layer it is, and of what shape
                ' (and whether it is read or written, when it says so: Level DEM's LevelDEM).
                Dim known As ApLayer = GetApLayerByTagName(l.TagName, GetResString(ApKeyConstants.apResTagName), MapViewLayersPath(sConfig, sMap))
                If known IsNot Nothing Then l.LayerType = known.LayerType : l.ShapeType = known.ShapeType
                If known IsNot Nothing AndAlso known.XMLNode.attributes.getNamedItem("ForInput") IsNot Nothing Then l.ForInput = known.ForInput
                If l.ForInput Then l.CandidateLayers = Candidates(l)
            Next

            Dim tForm As Type = Type.GetType("ApFWNet.ApForm, ApFWNet", True)
            Dim tProcessor As Type = Type.GetType("ApFWNet.ApInputProcessor, ApFWNet", True)
            Dim frm As Object = Activator.CreateInstance(tForm)
            Dim proc As Object = Activator.CreateInstance(tProcessor)
            Using form As Form = CType(frm, Form)
                AddControls(form, apLayers)
                proc.initProgMgr(Me, sConfig, sMap)
                proc.init(apLayers, dParams, Me)
                frm.Init(dParams, Me, proc)
                tProcessor.GetMethod("MakeControlArray").Invoke(Nothing, {frm})
                proc.FillStandardControls(frm, True)
                frm.BeforeDisplay(dParams)
                AddHandler form.Controls("btnOK").Click,
                    Sub()
                        If proc.InputProcessor(frm) = 0 Then
                            frm.bOk = True
                            form.Close()
                        End If
                    End Sub
                AddHandler form.Controls("btnCancel").Click,
                    Sub()
                        frm.bCancelled = True
                        form.Close()
                    End Sub
                form.ShowDialog()
                If frm.bOk Then
                    result.Add(apLayers, "0")
                Else
                    result.Add(New ApError(20000, "Cancelled by the user."), "1")
                End If
            End Using
            Return result
        End Function

        ''' <summary>One row per layer: its description beside a combo (inputs) or a text box (outputs).</summary>
        Private Shared Sub AddControls(ByVal form As Form, ByVal apLayers As ApLayers)
            Dim nIn As Integer = 0, nOut As Integer = 0, y As Integer = 12
            For Each l As ApLayer In apLayers
                Dim lbl As New Label With {.Left = 12, .Top = y + 3, .Width = 250, .Text = l.Desc}
                Dim ctl As Control
                If l.ForInput Then
                    nIn += 1
                    lbl.Name = "lblApInput" & nIn
                    ctl = New ComboBox With {.Name = "cboApInput" & nIn, .DropDownStyle = ComboBoxStyle.DropDownList}
                Else
                    nOut += 1
                    lbl.Name = "lblApOutput" & nOut
                    ctl = New TextBox With {.Name = "txtApOutput" & nOut}
                End If
                ctl.Left = 270 : ctl.Top = y : ctl.Width = 290
                form.Controls.Add(lbl)
                form.Controls.Add(ctl)
                y += 30
            Next
            Dim ok As New Button With {.Name = "btnOK", .Text = "OK", .Left = 390, .Top = y + 10, .Width = 80}
            Dim cancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Left = 480, .Top = y + 10, .Width = 80}
            form.Controls.Add(ok)
            form.Controls.Add(cancel)
            form.ClientSize = New Drawing.Size(580, y + 50)
        End Sub

        ''' <summary>
        ''' The map's layers that fit an input: feature layers of its shape type (every feature layer
        ''' for esriGeometryAny), raster layers, or standalone tables; plus the null choice when the
        ''' input may stay empty. A layer whose name, alias or tag is the input's is bound to it.
        ''' </summary>
        Private Function Candidates(ByVal l As ApLayer) As ApLayers
            Dim found As New ApLayers
            Dim m As IMap = pMap
            Select Case l.LayerType
                Case ApLayerType.apRasterLayer
                    For i As Integer = 0 To m.LayerCount - 1
                        If TypeOf m.Layer(i) Is IRasterLayer Then found.Add(Candidate(l, m.Layer(i), Nothing))
                    Next
                Case ApLayerType.apTableLayer
                    Dim tc As ITableCollection = TryCast(m, ITableCollection)
                    If tc IsNot Nothing Then
                        For i As Integer = 0 To tc.TableCount - 1
                            found.Add(Candidate(l, Nothing, tc.Table(i)))
                        Next
                    End If
                Case ApLayerType.apTinLayer, ApLayerType.ApNetwork
                Case Else
                    For i As Integer = 0 To m.LayerCount - 1
                        Dim fl As IFeatureLayer = TryCast(m.Layer(i), IFeatureLayer)
                        If fl IsNot Nothing AndAlso fl.FeatureClass IsNot Nothing AndAlso (l.ShapeType = esriGeometryType.esriGeometryAny OrElse fl.FeatureClass.ShapeType = l.ShapeType) Then found.Add(Candidate(l, fl, Nothing))
                    Next
            End Select
            If l.AllowNull Then
                Dim none As ApLayer = found.Create(l.TagName)
                none.Name = GetResString(ApKeyConstants.apResNull) : none.Alias = none.Name
                found.Add(none)
            End If
            If l.pLayer Is Nothing AndAlso l.pTable Is Nothing Then
                For Each c As ApLayer In found
                    If c.pLayer Is Nothing AndAlso c.pTable Is Nothing Then Continue For
                    If {c.Name, c.Alias}.Any(Function(s) ApLayers.Same(s, l.Name) OrElse ApLayers.Same(s, l.Alias) OrElse ApLayers.Same(s, l.TagName)) Then
                        l.pLayer = c.pLayer : l.pTable = c.pTable : l.Alias = c.Alias
                        Exit For
                    End If
                Next
            End If
            Return found
        End Function

        Private Shared Function Candidate(ByVal l As ApLayer, ByVal pLayer As ILayer, ByVal pTable As ITable) As ApLayer
            Dim c As ApLayer = New ApLayers().Create(l.TagName, True, l.LayerType)
            Dim ds As IDataset = Nothing
            If TypeOf pLayer Is IFeatureLayer Then ds = TryCast(CType(pLayer, IFeatureLayer).FeatureClass, IDataset)
            If pTable IsNot Nothing Then ds = TryCast(pTable, IDataset)
            c.pLayer = pLayer
            c.pTable = pTable
            c.Alias = If(pLayer IsNot Nothing, pLayer.Name, If(ds Is Nothing, "", ds.Name))
            c.Name = If(ds Is Nothing, c.Alias, ds.Name)
            c.Desc = l.Desc
            If ds IsNot Nothing Then c.TargetLocation = ds.Workspace.PathName
            Return c
        End Function
#End Region

    End Class
    Public Class ApProgWorkMgrClass : Inherits ApProgWorkMgr
    End Class

End Namespace

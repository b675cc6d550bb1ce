' An ArcMap command traces each point of an impact-point layer downstream and stores the results.
' For each point it runs a raindrop trace, writes the returned polyline to an impact-trace feature
' class, and records the path in two tables: one row per traversed segment, and one summary row
' per run of same-named stream with running distances. OnCreate prepares the application,
' configuration helper and help topic. OnClick reads the active dataset node and two data folders
' from the XML configuration, then calls GenerateImpactTraceWp, which describes the needed layers
' and fields and lets the framework match them to map layers. GenerateImpactTraceWk does the work
' and relies on the folder and node fields that OnClick filled in.
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Output
Imports System.Windows.Forms
Imports System.ApplicationException
Imports System.IO
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ADODB
Imports ESRI.ArcGIS.NetworkAnalysis

Imports ApFramework9
Imports ApUniqueIDMgr

''' <summary>
''' Exposes the command to COM under the three GUIDs declared below, so it can be registered and
''' loaded as a command.
''' </summary>
<ComClass(GenerateImpactTrace.ClassId, GenerateImpactTrace.InterfaceId, GenerateImpactTrace.EventsId)> _
Public Class GenerateImpactTrace
    Inherits BaseCommand


        ''' <summary>
        ''' Folder of preprocessed cataloging units. It is read from the GlobalPointDelineation
        ''' DataPath node in OnClick. If it is empty or missing on disk, GenerateImpactTraceWk asks
        ''' for a folder and writes the choice back into that node.
        ''' </summary>
        Private m_globaldatapath As String
        ''' <summary>
        ''' Folder of the network cataloging units. It is read from the NHDTrace layer node's
        ''' DataPath in OnClick, and is prompted for and written back in the same way as
        ''' m_globaldatapath.
        ''' </summary>
        Private m_networkdatapath As String

        ''' <summary>
        ''' ActiveNode attribute value from the configuration. It is placed in every XPath as the
        ''' TagName predicate that selects the ApFunctionDataset subtree.
        ''' </summary>
        Private m_activenode As String
        ''' <summary>
        ''' Layer set returned by the framework under key "0"; its members are looked up by tag name
        ''' in GenerateImpactTraceWk.
        ''' </summary>
        Private m_apLayers As ApLayers


#Region "COM GUIDs"

    ''' <summary>
    ''' These identifiers feed the ComClass attribute; changing any of them registers the command as
    ''' a different COM class.
    ''' </summary>
    Public Const ClassId As String = "c9796017-0db4-4f0b-ae14-ffd2240ccf09"
    Public Const InterfaceId As String = "09df3cfd-657f-44c6-bfe1-0cc560cd5d57"
    Public Const EventsId As String = "8c1d1013-6d14-4b1e-8c73-31d0a3721e1d"


#End Region

        ''' <summary>
        ''' Set only in OnCreate when the hook is the ArcMap application; OnClick and the worker
        ''' methods use it through m_doc and m_map.
        ''' </summary>
        Private m_app As IApplication
        Private m_doc As IMxDocument
        Private m_map As IMap
        Private m_activeView As IActiveView
        ''' <summary>
        ''' Recreated on every click and used to change the cursor while points are being processed.
        ''' </summary>
        Private m_mouseCursor As IMouseCursor
        ''' <summary>
        ''' Built in OnCreate; supplies the selection helpers used before and after the point loop.
        ''' </summary>
        Private m_apConfigImpact As ApConfigImpact
        Private m_utilsGen As New ApUtilsGen
        ''' <summary>
        ''' Built in OnCreate into a compiled-help path and passed to the framework's layer dialog
        ''' as the help topic.
        ''' </summary>
        Private m_helpTopic As String

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Adds the class to the ArcMap command category at COM registration so it appears in the
    ''' command list; Unreg removes it.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Sets the BaseCommand display strings. m_caption is reused later as the message box title and
    ''' as the dialog title passed to the framework.
    ''' </summary>
    Public Sub New()
        MyBase.New()
            Try
                m_caption = "Generate Impact Trace"
                m_category = "ImpactAnalysis"
                m_message = "Generate Impact Trace"
                m_toolTip = "Generate Impact Trace"
                m_name = "GenerateImpactTrace"
            Catch ex As Exception
                MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
            End Try
    End Sub
#End Region

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Does all setup only when hosted by ArcMap. With any other hook the fields stay Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then

                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)


                ' The configuration helper keeps the application reference and later provides
                ' selection handling around the trace loop.
                m_apConfigImpact = New ApConfigImpact(m_app, True, "ApN")

                m_helpFile = ApConfig.helpFileName

                m_helpTopic = "Generate Impact Trace"
                ' Falls back to the caption when the topic is blank. With the literal above, the
                ' fallback only takes effect if that literal is emptied.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

                ' Blanks become underscores under the help folder, for example "Generate Impact
                ' Trace" becomes "::/ARCHYDRO_rtf/Generate_Impact_Trace".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                m_helpID = 249

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    ''' <summary>
    ''' Reads configuration in a fixed order: first the active dataset node, then the two data paths
    ''' that depend on it, then runs the workflow. The XPath strings must match the configuration
    ''' file layout exactly.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try

            Dim retVal As Boolean
            Dim xmlnode As MSXML2.IXMLDOMNode
            Dim xmlpath As String
            Dim dsName As String


            Try


                ' Returns False when the document has not been saved; the command then ends
                ' without doing anything.
                retVal = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, _
                "Please save the ArcMap document before continuing.", Tooltip, False)


                If retVal = False Then Exit Sub


                ' The document and map are fetched again on each click rather than reused from
                ' OnCreate, so the command works on whatever map currently has focus.
                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_mouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
                m_activeView = CType(m_map, IActiveView)

                'get the active dataset node
                xmlpath = "FrameworkConfig/" & ApConfig.configNodeName & "/" & _
                    "ProgParams/" & _
                    "ApFunctionConfigs/" & _
                    "ApFunctionConfig[@Name='ImpactAnalysis']/" & _
                    "ApFunctionDatasets"
                ' The ActiveNode attribute of ApFunctionDatasets names the dataset subtree; the
                ' two lookups below embed it in their predicates.
                xmlnode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(xmlpath)
                m_activenode = ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(xmlnode, "ActiveNode")

                ' Network tag name used in the layer predicate. It must equal activeNetwork in
                ' GenerateImpactTraceWk so the prompted path is written back to the same node.
                dsName = "HYDRO_NET"


                'get the xmlnode
                xmlpath = "FrameworkConfig/" & ApConfig.configNodeName & "/" & _
                    "ProgParams/" & _
                    "ApFunctionConfigs/" & _
                    "ApFunctionConfig[@Name='ImpactAnalysis']/" & _
                    "ApFunctionDatasets/" & _
                    "ApFunctionDataset[@TagName='" & m_activenode & "']" & _
                    "/ApFunction[@TagName='GlobalPointDelineation']/" & _
                    "DataPath"

                ' If the node is absent, m_globaldatapath keeps its value from an earlier click,
                ' or stays empty. An empty value makes the worker prompt for a folder.
                xmlnode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(xmlpath)


                If Not xmlnode Is Nothing Then
                    Me.m_globaldatapath = xmlnode.text
                End If

                'get the xmlnode
                xmlpath = "FrameworkConfig/" & ApConfig.configNodeName & "/" & _
                    "ProgParams/" & _
                    "ApFunctionConfigs/" & _
                    "ApFunctionConfig[@Name='ImpactAnalysis']/" & _
                    "ApFunctionDatasets/" & _
                    "ApFunctionDataset[@TagName='" & m_activenode & "']" & _
                    "/ApFunction[@TagName='NHDTrace']/" & _
                    ApConfig.K_LayersNode & "[@TagName='" & dsName & "']/" & _
                    "DataPath"

                xmlnode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(xmlpath)

                If Not xmlnode Is Nothing Then
                    Me.m_networkdatapath = xmlnode.text
                End If

                ' Zero means not silent, so the completion message from the worker is shown.
                GenerateImpactTraceWp(0)

            Catch ex As Exception
                ' A cancel reaches here as an exception whose message is the numeric ApCancel code
                ' as text; only other errors are reported.
                If StrComp(ex.Message, CStr(ApErrorCode.ApCancel), CompareMethod.Text) <> 0 Then

                    MsgBox("error in wp: " & ex.Message, MsgBoxStyle.Information, m_caption)
                End If
            End Try

        Finally
        End Try

    End Sub


    ''' <summary>
    ''' The command is always enabled; the framework check happens when it runs.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds the layer and field request, lets the framework resolve it against the map, then runs
    ''' the worker. A nonzero silent suppresses the final message; errors are shown in a box instead
    ''' of being raised.
    ''' </summary>
    Private Sub GenerateImpactTraceWp(ByVal silent As Integer)

        Try

            'assumes valid products are loaded
            If apConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim debug As Integer
            Dim layersCollection As dCollection
            Dim errorString As String
            Dim appException As ApplicationException

            Dim rtCode As Integer
            Dim newTagNames As dCollection

            ' Maps any nonzero program debug level to 1.
            debug = CType(IIf(apConfig.apProgMgr.iProgDebug = 0, 0, 1), Integer)
            rtCode = 0

            Dim newLayers As New ApLayers

            Dim tmpField As ApField
            Dim tmpLayer As ApLayer
            Dim tmpFields As ApFields


            ' The input point layer. Its HYDROID values become each trace's IMPACTID and are used
            ' to replace earlier traces for the same point. AddIfNotExists lets layers without the
            ' field be used.
            tmpLayer = newLayers.Create("Point", True, , ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                False, "ImpactPoint", "Impact Point", "Impact Point")

            tmpFields = tmpLayer.Fields
            ' Every field is created and then added under its own tag name. The worker later finds
            ' fields by these tag names, so the names must match the GetApFieldByTagName calls.
            tmpField = tmpFields.Create("HYDROID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)

            newLayers.Add(tmpLayer, tmpLayer.TagName)

            ' The next three layers, together with CUTracePath, are created with True and
            ' apNoOverwrite. Their fields use apMustExist, unlike the output layers further down,
            ' which use AddIfNotExists.
            tmpLayer = newLayers.Create("NetworkPoly", True, , ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)

            newLayers.Add(tmpLayer, tmpLayer.TagName)

            tmpFields = tmpLayer.Fields
            tmpField = tmpFields.Create("NAME", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            tmpFields.Add(tmpField, tmpField.TagName)

            tmpLayer = newLayers.Create("CUPolygon", True, , ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)

            newLayers.Add(tmpLayer, tmpLayer.TagName)

            tmpFields = tmpLayer.Fields
            tmpField = tmpFields.Create("NAME", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            tmpFields.Add(tmpField, tmpField.TagName)

            tmpLayer = newLayers.Create("CUImpactTrace", True, , ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, True)

            newLayers.Add(tmpLayer, tmpLayer.TagName)

            tmpFields = tmpLayer.Fields
            tmpField = tmpFields.Create("HYDROID", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("COMID", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)

            ' Table layer holding cataloging-unit trace rows. The worker opens its fields only
            ' when the table resolves, and copies rows from the trace's CUTRACEPATHCURSOR using
            ' these field indexes.
            tmpLayer = newLayers.Create("CUTracePath", True, ApLayerType.apTableLayer, ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True)

            newLayers.Add(tmpLayer, tmpLayer.TagName)

            tmpFields = tmpLayer.Fields
            tmpField = tmpFields.Create("FEATUREID", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("SEQUENCEID", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            ' The numeric arguments in the trailing optional positions of Create are passed
            ' through to the field definition unchanged.
            tmpField = tmpFields.Create("GNIS_NAME", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , 65)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("DISTANCE", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , , 3)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("CUMDIST", ApFieldMustExist.apMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , , 3)
            tmpFields.Add(tmpField, tmpField.TagName)

            ' Output polyline class; apCanAppendToFC allows an existing class to be reused. The
            ' worker sets IMPACTID from the point's HYDROID and reads HYDROID back to key the
            ' table rows.
            tmpLayer = newLayers.Create("ImpactTrace", False, , ApLayerCreation.apCanAppendToFC, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)

            newLayers.Add(tmpLayer, tmpLayer.TagName)

            tmpFields = tmpLayer.Fields

            tmpField = tmpFields.Create("HYDROID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("IMPACTID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)

            ' Summary table, written by the worker. Sequence 0 holds the distance from the point
            ' to the network. Each later row covers one run of same-named stream, and CUMDIST is
            ' the running total.
            tmpLayer = newLayers.Create("TracePath", False, ApLayerType.apTableLayer, ApLayerCreation.apCanAppendToFC, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False)

            newLayers.Add(tmpLayer, tmpLayer.TagName)

            tmpFields = tmpLayer.Fields

            tmpField = tmpFields.Create("FEATUREID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("SEQUENCEID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("GNIS_NAME", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , 65)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("DISTANCE", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , , 3)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("CUMDIST", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , , 3)
            tmpFields.Add(tmpField, tmpField.TagName)

            ' Detail table with one row per traced segment. Columns named in the trace's FIELDLIST
            ' header are filled by matching these tag names.
            tmpLayer = newLayers.Create("TracePathDetails", False, ApLayerType.apTableLayer, ApLayerCreation.apCanAppendToFC, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False)

            newLayers.Add(tmpLayer, tmpLayer.TagName)

            tmpFields = tmpLayer.Fields

            tmpField = tmpFields.Create("FEATUREID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("SEQUENCEID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("COMID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("GNIS_ID", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , 65)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("GNIS_NAME", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , 65)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("REACHCODE", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , , 14)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("LENGTHKM", ApFieldMustExist.AddIfNotExists, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , , 3)
            tmpFields.Add(tmpField, tmpField.TagName)


            ' Options for the framework's layer dialog, each keyed by a resource string: title,
            ' help file and topic, a verify flag of 1, the current map name, and the configuration
            ' node name.
            newTagNames = New dCollection

            newTagNames.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
            newTagNames.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
            newTagNames.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
            newTagNames.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
            newTagNames.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
            newTagNames.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

            'set the get map dataset to the standard get
            layersCollection = apConfig.apProgMgr.GetApLayersByCollection(newLayers, newTagNames)


            'cancel was pressed system level info
            If layersCollection Is Nothing Then
                errorString = "Problem with input themes.  Operation cancelled!"
                appException = New ApplicationException(errorString)
                Throw appException
            End If

            'get the feature proxy class
            'press okay and the selected layers is loaded
            Me.m_apLayers = layersCollection.GetValue(CStr(0))
            If Me.m_apLayers Is Nothing Then
                Dim m_ApError As ApError = CType(layersCollection.GetValue(CStr(1)), ApError)
                If Not m_ApError Is Nothing Then
                    'system error
                    errorString = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel ends quietly. Any other error code is prefixed to the message
                    ' and raised to the Catch below, which shows it.
                    If m_ApError.Number <> ApErrorCode.ApCancel Then
                        errorString = m_ApError.toString & " " & errorString
                        appException = New ApplicationException(errorString)
                        Throw appException
                    End If
                    'cancel msg
                    Exit Sub
                End If

            Else

                If m_apLayers.Count = 0 Then
                    errorString = "Problem with input layers,Operation cancelled!"
                    appException = New ApplicationException(errorString)
                    Throw appException
                End If

                Dim msg As String
                ' An empty result means the worker stopped early, for example when a folder prompt
                ' or the process-all prompt was cancelled. In that case nothing is shown.
                msg = GenerateImpactTraceWk(m_apLayers, Me.Caption)

                If msg <> "" Then
                    If silent = 0 Then
                        MsgBox(msg, MsgBoxStyle.Information, Me.Caption)
                    End If
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Information, "ImpactTraceWp")
        End Try

    End Sub

    ''' <summary>
    ''' Runs the trace for each chosen point inside its own edit session. It first resolves layers
    ''' and field indexes, then ensures both data folders exist, then derives the distance factor
    ''' and the trace inputs. It returns a completion text. It returns an empty result when the user
    ''' backs out. Failures roll back the current point's edits and are rethrown.
    ''' </summary>
    Public Function GenerateImpactTraceWk(ByVal apLayers As ApLayers, ByVal title As String) As String

        Dim layerDS As IDataset
        Dim pWS As IWorkspace
        Dim pPointLayer As ApLayer
        Dim pPointFL As IFeatureLayer
        Dim pPointFC As IFeatureClass
        Dim pPoints As IFeatureCursor
        Dim pPointHydroIDF As ApField
        Dim pFeature As IFeature
        Dim pPoint As IPoint
        Dim pTrace As IPolyline
        Dim pTraceF As IFeature
        Dim CUTraceLayer As ApLayer
        Dim CUTraceTable As ITable
        Dim pCACursor As ICursor
        Dim pCATrace As IRow
        Dim TraceDetailLayer As ApLayer
        Dim TraceOutputLayer As ApLayer
        Dim tracedetailF As ApField
        Dim traceOutputF As ApField
        Dim traceOutputS As ApField
        Dim traceOutputN As ApField
        Dim traceOutputD As ApField
        Dim traceOutputC As ApField
        Dim traceOutputxF As ApField
        Dim traceOutputxS As ApField
        Dim traceOutputxN As ApField
        Dim traceOutputxD As ApField
        Dim traceOutputxC As ApField
        Dim TraceOutputTable As ITable
        Dim DetailTable As ITable

        Dim HydroID As ApField
        Dim ImpactID As ApField

        Dim TraceLayerF As ApField
        Dim TraceLayerS As ApField

        Dim MyQF As IQueryFilter
        Dim SearchToleranceScale As Double
        Dim SearchToleranceScaleGeo As Double
        Dim MyConfig As ApConfig.OtherUnit
        Dim myZ As Double
        Dim CatUnitName As Object
        Dim i As Integer
        Dim j As Integer
        Dim CatUnitDescSplit As String

        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim StatusF As Boolean
        Dim rLayer As ApLayer
        Dim rFC As IFeatureClass
        Dim rF As IFeatureLayer
        Dim ImpactPointTable As ITable
        Dim CurrentPoint As String
        Dim pfield As String
        Dim fid As Long
        Dim factor As Double
        Dim IDHashtable As Hashtable
        Dim UnHydroIDIndex As Long
        Dim tmpField As ApField
        Dim pInPoint As IPoint
        Dim pDetailRow As IRow
        Dim pTraceRow As IRow
        Dim pfieldarray() As String
        Dim fields As String
        Dim pfieldIndex As Integer
        Dim fname As Integer
        Dim fdistance As Integer
        Dim tdistance As Double
        Dim UID As Object
        Dim SelectFalg As Boolean
        Dim pPointSet As ISelectionSet
        Dim CUDist As Double
        Dim bStartedEditing As Boolean = False

        Try

            ' UpdateFieldsIndex maps each ApField to its position in the real class. Every later
            ' .index read depends on these calls running first.
            pPointLayer = apLayers.GetApLayerByTagName("Point")
            pPointFL = pPointLayer.pLayer
            pPointFC = pPointFL.FeatureClass
            pPointLayer.Fields.UpdateFieldsIndex(pPointFC)

            pPointHydroIDF = pPointLayer.Fields.GetApFieldByTagName("HYDROID")

            rLayer = apLayers.GetApLayerByTagName("ImpactTrace")
            rF = rLayer.pLayer
            rFC = rF.FeatureClass
            rLayer.Fields.UpdateFieldsIndex(rFC)
            HydroID = rLayer.Fields.GetApFieldByTagName("HYDROID")
            ImpactID = rLayer.Fields.GetApFieldByTagName("IMPACTID")

            TraceDetailLayer = apLayers.GetApLayerByTagName("TracePathDetails")
            DetailTable = TraceDetailLayer.pTable
            ' Tables use UpdateFieldsIndex2 in place of the feature-class variant.
            TraceDetailLayer.Fields.UpdateFieldsIndex2(DetailTable)
            TraceLayerF = TraceDetailLayer.Fields.GetApFieldByTagName("FEATUREID")
            TraceLayerS = TraceDetailLayer.Fields.GetApFieldByTagName("SEQUENCEID")
            tracedetailF = TraceDetailLayer.Fields.GetApFieldByTagName("GNIS_NAME")

            TraceOutputLayer = apLayers.GetApLayerByTagName("TracePath")
            TraceOutputTable = TraceOutputLayer.pTable
            TraceOutputLayer.Fields.UpdateFieldsIndex2(TraceOutputTable)
            traceOutputF = TraceOutputLayer.Fields.GetApFieldByTagName("FEATUREID")
            traceOutputS = TraceOutputLayer.Fields.GetApFieldByTagName("SEQUENCEID")
            traceOutputN = TraceOutputLayer.Fields.GetApFieldByTagName("GNIS_NAME")
            traceOutputD = TraceOutputLayer.Fields.GetApFieldByTagName("DISTANCE")
            traceOutputC = TraceOutputLayer.Fields.GetApFieldByTagName("CUMDIST")

            CUTraceLayer = apLayers.GetApLayerByTagName("CUTracePath")
            CUTraceTable = CUTraceLayer.pTable
            ' CUTracePath is optional. When its table does not resolve, the traceOutputx fields
            ' stay Nothing.
            If Not CUTraceTable Is Nothing Then
                CUTraceLayer.Fields.UpdateFieldsIndex2(CUTraceTable)
                traceOutputxF = CUTraceLayer.Fields.GetApFieldByTagName("FEATUREID")
                traceOutputxS = CUTraceLayer.Fields.GetApFieldByTagName("SEQUENCEID")
                traceOutputxN = CUTraceLayer.Fields.GetApFieldByTagName("GNIS_NAME")
                traceOutputxD = CUTraceLayer.Fields.GetApFieldByTagName("DISTANCE")
                traceOutputxC = CUTraceLayer.Fields.GetApFieldByTagName("CUMDIST")
            End If

            'Find the name of the active network
            Dim activeNetwork As String
            ' Must equal dsName in OnClick; it is also passed to the trace as NetworkName.
            activeNetwork = "HYDRO_NET"

            Dim xmlnode As MSXML2.IXMLDOMNode
            Dim xmlpath As String
            Dim xmlpath2 As String

            Dim activeNodeStr As String

            'get the active dataset node
            activeNodeStr = "FrameworkConfig/" & ApConfig.configNodeName & "/" & _
                "ProgParams/" & _
                "ApFunctionConfigs/" & _
                "ApFunctionConfig[@Name='ImpactAnalysis']/" & _
                "ApFunctionDatasets/" & _
                "ApFunctionDataset[@TagName='" & m_activenode & "']"


            ' Prompts when the path is blank or the folder is gone. The chosen folder is written
            ' into the in-memory XML node, so later clicks find it without asking.
            If Me.m_globaldatapath = "" Or IO.Directory.Exists(Me.m_globaldatapath) = False Then
                'goto input catalog units folder
                Dim newFolderDialog As New FolderBrowserDialog()
                newFolderDialog.Description = "Select the data path to the preprocessed cataloging units"
                newFolderDialog.ShowNewFolderButton = False
                newFolderDialog.ShowDialog()
                Me.m_globaldatapath = newFolderDialog.SelectedPath
                newFolderDialog.Dispose()
                newFolderDialog = Nothing

                'get the xmlnode
                xmlpath = activeNodeStr & "/ApFunction[@TagName='GlobalPointDelineation']/DataPath"

                xmlnode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(xmlpath)

                If Not xmlnode Is Nothing Then
                    xmlnode.text = Me.m_globaldatapath
                End If

            End If

            ' A cancelled dialog leaves SelectedPath empty, so the function exits with no result
            ' and the caller shows nothing.
            If Me.m_globaldatapath = "" Or IO.Directory.Exists(Me.m_globaldatapath) = False Then
                Exit Function
            End If


            If Me.m_networkdatapath = "" Or IO.Directory.Exists(Me.m_networkdatapath) = False Then
                'goto input catalog units folder
                Dim newFolderDialog As New FolderBrowserDialog()
                newFolderDialog.Description = "Select the data path to the network cataloging units"
                newFolderDialog.ShowNewFolderButton = False
                newFolderDialog.ShowDialog()
                Me.m_networkdatapath = newFolderDialog.SelectedPath
                newFolderDialog.Dispose()
                newFolderDialog = Nothing

                'get the xmlnode
                xmlpath2 = activeNodeStr & "/ApFunction[@TagName='NHDTrace']" & _
                    "/" & ApConfig.K_LayersNode & "[@TagName='" & activeNetwork & "']" & _
                    "/DataPath"

                xmlnode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(xmlpath2)

                If Not xmlnode Is Nothing Then
                    xmlnode.text = Me.m_networkdatapath
                End If

            End If

            ' Same rule as above for the network folder: without a valid folder the trace is not
            ' run.
            If Me.m_networkdatapath = "" Or IO.Directory.Exists(Me.m_networkdatapath) = False Then
                Exit Function
            End If

            Dim distunit As String

            'Get the unit of the stream network
            distunit = ""
            ' DistanceUnit is trimmed and uppercased, so " km " matches "KM". Unknown codes fall
            ' back to meters. A missing or empty node skips the conversion entirely.
            xmlpath = activeNodeStr & "/ApFunction[@TagName='NHDTrace']/DistanceUnit"
            xmlnode = ApConfig.apProgMgr.pXMLMgr.GetNodeByName(xmlpath)

            If Not xmlnode Is Nothing Then
                distunit = Trim(UCase(xmlnode.text))
            End If
            ' Multiplier applied to every distance written to the summary table. It stays 1.0 when
            ' no unit is configured.
            factor = 1.0
            pGeoDataset = rFC

            If distunit <> "" Then
                Select Case distunit
                    Case "M"
                        MyConfig = ApConfig.OtherUnit.Meter
                    Case "KM"
                        MyConfig = ApConfig.OtherUnit.Kilometer
                    Case "MI"
                        MyConfig = ApConfig.OtherUnit.Mile
                    Case "FT"
                        MyConfig = ApConfig.OtherUnit.Foot
                    Case Else
                        MyConfig = ApConfig.OtherUnit.Meter
                End Select

                myZ = 1.0
                ' The conversion is based on the linear unit of the impact-trace class. For
                ' example, if factor came back as 0.001, a 1500 segment length would be stored as
                ' 1.5.
                ApConfig.getDatasetLinearUnitConv(pGeoDataset, MyConfig, factor, myZ, "", "")

            End If

            ' Search tolerances handed to the raindrop trace through the hashtable.
            SearchToleranceScale = 15.0
            SearchToleranceScaleGeo = 0.05

            ' The hashtable carries all inputs into doRaindropTrace, including the resolved layer
            ' set and the configuration node paths.
            IDHashtable = New Hashtable
            ApConfigBasic.HashtableAddValue(IDHashtable, "XMLPATH", "", False)
            ApConfigBasic.HashtableAddValue(IDHashtable, "XMLCONFIG", "ArcHydroTools.xml", False)
            ApConfigBasic.HashtableAddValue(IDHashtable, "SearchTolScale", SearchToleranceScale, False)
            ApConfigBasic.HashtableAddValue(IDHashtable, "SearchTolScaleGeo", SearchToleranceScaleGeo, False)
            ApConfigBasic.HashtableAddValue(IDHashtable, "NetworkName", activeNetwork, True)
            ApConfigBasic.HashtableAddValue(IDHashtable, "CustomFunctionNode", activeNodeStr, True)
            ApConfigBasic.HashtableAddValue(IDHashtable, "GLOBALLAYERS", apLayers, True)


            'use the selected features
            CurrentPoint = m_apConfigImpact.GetSelectionFeatureLayer(pPointFL, pPoints, fid, pPointSet, SelectFalg)

            If CurrentPoint <> "" Then
                GenerateImpactTraceWk = "Could not get the selection set for " & pPointLayer.Name & "."
                Exit Function
            End If

            ' With no selection, the user must confirm processing every feature. Cancel ends the
            ' run with an empty result.
            If SelectFalg = True Then
                Dim retval As Long
                retval = MsgBox("There are no selected features in the layer " & pPointLayer.Name & "." _
                    & vbCr & vbLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                If retval = MsgBoxResult.Cancel Then
                    GenerateImpactTraceWk = ""
                    Exit Function
                End If

            End If

            UnHydroIDIndex = 0

            pFeature = pPoints.NextFeature
            layerDS = CType(rFC, IDataset)
            pWS = layerDS.Workspace
            Me.m_mouseCursor.SetCursor(2)
            ' Each point gets its own edit session. Traces for points already finished are saved
            ' even if a later point fails.
            Do Until pFeature Is Nothing
                'Get the UnhydroID
                UID = Nothing
                ' A null HYDROID leaves UID as Nothing. That point then skips the replacement step
                ' below and gets no IMPACTID.
                If Not IsDBNull(pFeature.Value(pPointHydroIDF.index)) Then
                    UID = pFeature.Value(pPointHydroIDF.index)
                End If
                ' The hashtable passes inputs to doRaindropTrace and is replaced by its return
                ' value. The outputs read below are RETURNMSG, TRACEPATH, FIELDLIST,
                ' DISTTONETWORK, CUTRACEPATHCURSOR and INTERSECTPOINT; the previous point's
                ' RETURNMSG is dropped first, since doRaindropTrace does not overwrite it.
                pPoint = pFeature.ShapeCopy
                IDHashtable.Remove("RETURNMSG")

                'Run the raindrop trace
                IDHashtable = ApConfigImpact.doRaindropTrace(pPoint, m_map, True, IDHashtable)

                'Add the returned messages
                Dim OperationMsg As String
                OperationMsg = ApConfigBasic.HashtableGetString(IDHashtable, "RETURNMSG", "")

                ' Messages from the trace are shown, and the point is still stored afterwards.
                If OperationMsg <> "" Then
                    MsgBox(OperationMsg, MsgBoxStyle.OkOnly, m_caption)
                End If

                ApConfig.Editor.StartEditing(pWS)
                bStartedEditing = True
                ApConfig.Editor.StartOperation()
                ' Replaces earlier results for this point. For example, if point 17 was traced
                ' before into a feature with HYDROID 305, the detail and summary rows with
                ' FEATUREID 305 are deleted, then the feature itself. The rows go first because
                ' their key is read from the features about to be removed.
                If IsNumeric(UID) Then
                    ImpactPointTable = DirectCast(rFC, ITable)
                    MyQF = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    MyQF.WhereClause = ImpactID.Name & "=" & CInt(UID)
                    ' Non-recycling cursor, so each fetched feature is a separate object while
                    ' rows are deleted inside the loop.
                    Dim pOldCursor As IFeatureCursor = rFC.Search(MyQF, False)
                    Dim pOldF As IFeature = pOldCursor.NextFeature
                    Do Until pOldF Is Nothing
                        If Not IsDBNull(pOldF.Value(HydroID.index)) Then
                            Dim pOldQF As IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                            pOldQF.WhereClause = TraceLayerF.Name & "=" & CStr(pOldF.Value(HydroID.index))
                            DetailTable.DeleteSearchedRows(pOldQF)
                            pOldQF.WhereClause = traceOutputF.Name & "=" & CStr(pOldF.Value(HydroID.index))
                            TraceOutputTable.DeleteSearchedRows(pOldQF)
                        End If
                        pOldF = pOldCursor.NextFeature
                    Loop
                    ' The cursor is released before DeleteSearchedRows runs on the same class.
                    Runtime.InteropServices.Marshal.ReleaseComObject(pOldCursor)
                    ImpactPointTable.DeleteSearchedRows(MyQF)
                End If
                pTrace = ApConfigBasic.HashtableGetValue(IDHashtable, "TRACEPATH", Nothing, True)

                pTraceF = rFC.CreateFeature

                pTraceF.Shape = pTrace

                If IsNumeric(UID) Then
                    pTraceF.Value(ImpactID.index) = CInt(UID)
                End If

                ' HYDROID is read back only after Store. The stored feature's HYDROID is the
                ' FEATUREID that links this trace to its table rows.
                pTraceF.Store()

                'Get the cataloging unit
                CatUnitName = pTraceF.Value(HydroID.index)
                ' Per-trace state. CUDist is the running distance, pfieldIndex is the next summary
                ' SEQUENCEID, and StatusF marks that a new summary row was just opened.
                CUDist = 0.0
                pfieldIndex = 1
                StatusF = False
                CatUnitDescSplit = ""

                Dim ArrayList As Hashtable
                Dim ArrayList2 As Hashtable
                Dim pMyFields() As String
                Dim MyDist As Double
                Dim DetailCUFields As String

                ArrayList = New Hashtable
                ArrayList2 = New Hashtable

                ' Element 0 of the field list is a "|"-separated header of field tag names. Each
                ' later element is one segment's values in the same order.
                pfieldarray = ApConfigBasic.HashtableGetValue(IDHashtable, "FIELDLIST", Nothing, True)

                tdistance = ApConfigBasic.HashtableGetValue(IDHashtable, "DISTTONETWORK", 0, True)

                pCACursor = ApConfigBasic.HashtableGetValue(IDHashtable, "CUTRACEPATHCURSOR", Nothing, True)


                If Not pfieldarray Is Nothing Then

                    fields = pfieldarray(0)
                    pMyFields = Split(fields, "|")

                    'get indexes
                    For i = 0 To pMyFields.Length - 1

                        pfield = pMyFields(i)
                        'Get the data path field
                        tmpField = TraceDetailLayer.Fields.GetApFieldByTagName(pfield)
                        If Not tmpField Is Nothing Then
                            ApConfigBasic.HashtableAddValue(ArrayList, i, tmpField.index, True)
                            If Trim(UCase(pfield)) = "GNIS_NAME" Then
                                fname = i
                            End If
                        End If

                        If Trim(UCase(pfield)) = "DISTANCE" Then
                            fdistance = i
                        End If

                        tmpField = TraceOutputLayer.Fields.GetApFieldByTagName(pfield)
                        If Not tmpField Is Nothing Then
                            ApConfigBasic.HashtableAddValue(ArrayList2, i, tmpField.index, True)
                        End If

                    Next

                    ' Sequence 0 rows take the first segment's name, and the trace's distance from
                    ' the point to the network. For example, a tdistance of 120 with factor 1
                    ' gives DISTANCE 120 and CUMDIST 120.
                    pDetailRow = DetailTable.CreateRow
                    'This section gets the first cat unit row
                    DetailCUFields = pfieldarray(1)
                    pMyFields = Split(DetailCUFields, "|")

                    CatUnitDescSplit = pMyFields(fname)
                    If CatUnitDescSplit = "" Then
                        CatUnitDescSplit = "Unnamed stream"
                    End If

                    pDetailRow.Value(TraceLayerF.index) = CatUnitName
                    pDetailRow.Value(TraceLayerS.index) = 0
                    'add name to cat unit details
                    pDetailRow.Value(tracedetailF.index) = CatUnitDescSplit
                    pDetailRow.Store()

                    pTraceRow = TraceOutputTable.CreateRow
                    pTraceRow.Value(traceOutputF.index) = CatUnitName
                    pTraceRow.Value(traceOutputS.index) = 0
                    pTraceRow.Value(traceOutputN.index) = CatUnitDescSplit
                    pTraceRow.Value(traceOutputD.index) = tdistance * factor
                    pTraceRow.Value(traceOutputC.index) = tdistance * factor
                    pTraceRow.Store()

                    CUDist = CUDist + tdistance * factor

                    ' Writes one detail row per segment. A new summary row starts at the first
                    ' segment, or when the name changes. After an unnamed run, a new row starts
                    ' only if the next segment is named. Example with tdistance 20: A 100, A 50, B
                    ' 30 gives summary rows of (A, 20, 20), (A, 150, 170) and (B, 30, 200).
                    For i = 1 To pfieldarray.Length - 1
                        DetailCUFields = pfieldarray(i)

                        pMyFields = Split(DetailCUFields, "|")
                        'fill rows
                        pDetailRow = DetailTable.CreateRow
                        If i = 1 Then
                            pTraceRow = TraceOutputTable.CreateRow
                            StatusF = True
                        ElseIf CatUnitDescSplit = "Unnamed stream" Then
                            If Trim(pMyFields(fname)) <> "" Then
                                pTraceRow = TraceOutputTable.CreateRow
                                StatusF = True
                            End If
                        ElseIf CatUnitDescSplit <> pMyFields(fname) Then
                            pTraceRow = TraceOutputTable.CreateRow
                            StatusF = True
                        End If

                        pDetailRow.Value(TraceLayerF.index) = CatUnitName
                        pDetailRow.Value(TraceLayerS.index) = i

                        CatUnitDescSplit = Trim(pMyFields(fname))
                        If CatUnitDescSplit = "" Then
                            CatUnitDescSplit = "Unnamed stream"
                        End If

                        pDetailRow.Value(tracedetailF.index) = CatUnitDescSplit

                        ' Copies the remaining columns by position into detail fields matched by
                        ' tag name. Columns with no matching field return a non-numeric lookup and
                        ' are skipped. Values that fail to convert are ignored, leaving that field
                        ' unset.
                        For j = 0 To pMyFields.Length - 1
                            If j <> fname Then

                                Try
                                    If IsNumeric(ApConfigBasic.HashtableGetValue(ArrayList, j, Nothing, True)) Then
                                        pDetailRow.Value(CInt(ApConfigBasic.HashtableGetValue(ArrayList, j, Nothing, True))) = pMyFields(j)
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        Next

                        pDetailRow.Store()

                        ' A newly opened row starts its distance from this segment. Otherwise the
                        ' segment is added to the open row, which is stored again with the new
                        ' totals.
                        If StatusF = True Then
                            'Calculate the cumulative distance
                            pTraceRow.Value(traceOutputF.index) = CatUnitName
                            pTraceRow.Value(traceOutputS.index) = pfieldIndex
                            pTraceRow.Value(traceOutputN.index) = CatUnitDescSplit
                            MyDist = CDbl(pMyFields(fdistance)) * factor
                            pTraceRow.Value(traceOutputD.index) = MyDist
                            pfieldIndex = pfieldIndex + 1
                            StatusF = False
                        Else
                            MyDist = MyDist + CDbl(pMyFields(fdistance)) * factor
                            pTraceRow.Value(traceOutputD.index) = MyDist
                        End If
                        ' A distance that cannot be converted leaves the cumulative total
                        ' unchanged.
                        Try
                            CUDist = CUDist + CDbl(pMyFields(fdistance)) * factor
                        Catch ex As Exception

                        End Try
                        pTraceRow.Value(traceOutputC.index) = CUDist
                        pTraceRow.Store()

                    Next

                End If

                'old method of getting catalogint units detail
                If Not pCACursor Is Nothing Then
                    pCATrace = pCACursor.NextRow


                    Do Until pCATrace Is Nothing

                        pTraceRow = TraceOutputTable.CreateRow
                        pTraceRow.Value(traceOutputF.index) = CatUnitName
                        pTraceRow.Value(traceOutputS.index) = pfieldIndex
                        pTraceRow.Value(traceOutputN.index) = pCATrace.Value(traceOutputxN.index)
                        pTraceRow.Value(traceOutputD.index) = pCATrace.Value(traceOutputxD.index)
                        pTraceRow.Value(traceOutputC.index) = CUDist + pCATrace.Value(traceOutputxC.index)
                        pfieldIndex = pfieldIndex + 1
                        pTraceRow.Store()

                        pCATrace = pCACursor.NextRow
                    Loop

                    ' Setting the cursor to Nothing after release keeps the Finally block from
                    ' releasing it a second time.
                    If Not pCACursor Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pCACursor)
                        pCACursor = Nothing
                    End If

                End If

                'get intersection of the path with the confluence or watershed boundary

                pInPoint = ApConfigBasic.HashtableGetValue(IDHashtable, "INTERSECTPOINT", Nothing, True)

                If Not pInPoint Is Nothing Then
                    ApConfig.apProgMgr.pUtils.AddGraphicPoint(pInPoint, m_map, 12, Nothing, 0S, "pnt", False, 0S, False)
                End If


                ' Commits this point's replacement deletes, new feature, and table rows before
                ' moving to the next point.
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)

                pFeature = pPoints.NextFeature
            Loop

            ' When a selection existed, it is reassigned to the point layer after processing.
            If SelectFalg = False Then
                Me.m_apConfigImpact.ReAssignSelectionSet(Me.m_map, pPointFL, pPointSet)
            End If

            m_activeView.Refresh()

            GenerateImpactTraceWk = "Generate Impact Trace successfully completed"
        Catch ex As Exception
            ' Only this point's open session is abandoned, and only if this method started it and
            ' editing is still active. The exception then goes back to GenerateImpactTraceWp,
            ' which displays it.
            If bStartedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            GenerateImpactTraceWk = CStr(20003)
            Throw ex

        Finally

            ' Runs on success, failure, and early exits alike. It refreshes the view and releases
            ' the workspace and cursors so they are not left open.
            m_activeView.Refresh()
            If Not pWS Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If

            If Not pPoints Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pPoints)
                pPoints = Nothing
            End If
            If Not pCACursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCACursor)
                pCACursor = Nothing
            End If

        End Try
    End Function

#End Region


End Class

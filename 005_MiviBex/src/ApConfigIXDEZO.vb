' Holds the shared settings and map helpers for the MiviBex tools on top of ApConfig. It supplies
' constant names for XML settings, layers, fields and SQL query tags. Its helpers join tables to
' layers, find standalone tables, copy renderers and labels from layer files, build class-break
' renderers with color ramps, and read SQL text from a lookup table. To symbolise a layer,
' SetLayerClassBreaksRenderer builds a three-color ramp with CreateMultiPartColorRamp, gets breaks
' from GetIntervalBreaks, then fills the renderer through
' SetClassBreaksRendererWithClassification. SQL text comes from GetSQLQuery, run against the table
' that SQLQueryTable opens once and caches in a shared field.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports System.IO
Imports System.Math
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesOleDB


''' <summary>
''' The base ApConfig is built with XML_CONFIG as its settings file, so every instance reads the
''' same configuration source.
''' </summary>
Public Class ApConfigIXDEZO
    Inherits ApConfig
    ''' <summary>
    ''' These three form fields are Shared, so all instances see the same form objects; this class
    ''' never assigns them.
    ''' </summary>
    Public Shared frmSelectSources As MiviBex.frmSelectSources
    Public Shared frmGroupUnGroup As MiviBex.frmGroupUnGroup
    Public Shared frmConnection As MiviBex.frmConnection


    'Declare XML Function Constants
    Public Const XML_CONFIG As String = "ArcHydroTools.xml"
    ''' <summary>
    ''' Prefix joined to a topic name to address a page inside the compiled help file.
    ''' </summary>
    Public Const K_CHMHelpTopicPrefix As String = "::/ARCHYDRO_rtf/"
    ''' <summary>
    ''' The category name and the XML function node name are both "MiviBex"; change them together
    ''' only if the XML file changes to match.
    ''' </summary>
    Public Const K_ApCatName As String = "MiviBex"
    Public Const K_EPAXMLFUNCTIONNAME As String = "MiviBex"
    ''' <summary>
    ''' These constants are element names under the MiviBex function node of the XML settings file.
    ''' Renaming one here without renaming it in the file makes that setting unreadable.
    ''' </summary>
    Public Const K_EPAXMLCONNECTIONSTRING As String = "ConnectionString"
    Public Const K_EPAXMLHEADER As String = "Header"
    Public Const K_EPAXMLUNIT As String = "Unit"
    Public Const K_EPAXMLCELLAREAKM2 As String = "CellAreaKm2"
    Public Const K_EPAXMLVISUALIZEMAP As String = "VisualizeMap"
    Public Const K_EPAXMLPLOTCHART As String = "PlotChart"
    Public Const K_EPAXMLSTARTCOLOR As String = "StartColor"
    Public Const K_EPAXMLMIDDLECOLOR As String = "MiddleColor"
    Public Const K_EPAXMLENDCOLOR As String = "EndColor"
    Public Const K_EPAXMLCLASSIFICATIONMETHOD As String = "ClassificationMethod"
    Public Const K_EPAXMLBREAKCOUNT As String = "BreakCount"
    Public Const K_EPAXMLUPDATELEGEND As String = "UpdateLegend"
    Public Const K_EPAXMLDISPLAYBACKGROUNDRANGE As String = "DisplayBackgroundRange"
    Public Const K_EPAXMLDISPLAYVALUEAS As String = "DisplayValueAs"
    Public Const K_EPAEXPORTLOCATION As String = "ExportLocation"
    Public Const K_EPAEXPORTFORMAT As String = "ExportFormat"
    Public Const K_EPAMAPRESOLUTION As String = "MapResolution"
    Public Const K_EPAPIECHARTHEIGHT As String = "PieChartHeight"
    Public Const K_EPAPIECHARTWIDTH As String = "PieChartWidth"
    Public Const K_EPAZOOMTOFEATURE As String = "ZoomToFeature"
    Public Const K_EPAINSERTPIECHART As String = "InsertPieChart"
    Public Const K_EPACREATERESULTTABLEONLY As String = "CreateResultTableOnly"
    Public Const K_EPASHOWPIECHARTHEADERS As String = "ShowPieChartHeaders"
    Public Const K_EPAPIECHARTXMIN As String = "PieChartXMin"
    Public Const K_EPAPIECHARTYMIN As String = "PieChartYMin"
    Public Const K_EPAPIECHARTXMAX As String = "PieChartXMax"
    Public Const K_EPAPIECHARTYMAX As String = "PieChartYMax"
    Public Const K_EPAEXTENTEXPANSIONFACTOR As String = "ExtentExpansionFactor"
    Public Const K_EPAIDFIELDNAME As String = "IDFieldName"
    Public Const K_EPAEXTENTIDFIELDNAME As String = "ExtentIDFieldName"
    Public Const K_EPASHOWSELECTED As String = "ShowSelected"
    Public Const K_EPAFILTERFEATURE As String = "FilterFeature"
    Public Const K_EPAZOOMTORELATEDFEATURE As String = "ZoomToRelatedFeature"
    Public Const K_EPAPIECHARTLEGENDMINWIDTH As String = "PieChartLegendMinWidth"
    Public Const K_EPAPIECHARTLEGENDMAXWIDTH As String = "PieChartLegendMaxWidth"
    Public Const K_EPAPIECHARTMAXOVERLAYCHECKPERCENT As String = "PieChartMaxOverlayCheckPercent"

    'Declare Excel View Registry Key
    Public Const K_REGEXCELKEY As String = "Excel.Application\CurVer"

    'Declare Local Layer Names
    Public Const LN_AREA As String = "StudyArea"
    ''' <summary>
    ''' Layer and table names the tools look up in the map or workspace. Matching elsewhere, for
    ''' example in ReturnStandAloneTable, ignores case.
    ''' </summary>
    Public Const LN_EXTENTLAYER As String = "ExtentLayer"
    Public Const LN_MODELGRID As String = "ModelGrid"
    Public Const LN_MODELRESULT As String = "ModelResult"
    Public Const LN_SOURCECROSSREF As String = "SourceCrossRef"
    Public Const LN_DEPOSITIONTOTAL As String = "TotalDeposition"
    Public Const LN_DEPOSITIONFRACTION As String = "DepositionFraction"
    Public Const LN_PLOTVALUES As String = "GraphValues"
    Public Const LN_BATCHPLOTVALUES As String = "BatchGraphValues"
    Public Const LN_AREAINTERSECT As String = "AreaInt"

    'Declare Field Names
    Public Const FN_CELLID As String = "CELL_ID"
    ''' <summary>
    ''' The constant is named for deposition, but the field it names is CELL_VALUE; code should
    ''' refer to the constant rather than the literal.
    ''' </summary>
    Public Const FN_DEPOSITION As String = "CELL_VALUE"
    Public Const FN_SOURCEID As String = "SOURCE_ID"
    Public Const FN_SOURCETYPE As String = "SOURCE_TYPE"
    Public Const FN_SOURCEDESC As String = "SOURCE_NAME"
    Public Const FN_FRACTION As String = "FRACTION"
    Public Const FN_AREAFRACTION As String = "AREAFRACTION"

    ''' <summary>
    ''' FN_QUERYTAG and FN_QUERYSTRING are the two columns of the SQL lookup table. GetSQLQuery
    ''' reads FN_QUERYSTRING through this constant, but writes "QueryTag" literally in its where
    ''' clause, so the two spellings must stay the same.
    ''' </summary>
    Public Const FN_AREAID As String = "AREA_ID"
    Public Const FN_QUERYTAG As String = "QueryTag"
    Public Const FN_QUERYSTRING As String = "QueryString"
    Public Const LN_BATCHRESULTTABLE As String = "BatchResultTable"

    ''' <summary>
    ''' Report fields: seven ranked source name and deposition pairs, an "other sources" pair and
    ''' background pairs. The other-sources name field is spelled OTHERSOURCESNAME, with an extra S,
    ''' unlike its value field.
    ''' </summary>
    Public Const FN_STUDYAREAID As String = "STUDYAREAID"
    Public Const FN_STUDYAREASQKM As String = "STUDYAREASQKM"
    Public Const FN_EXTENTAREAID As String = "EXTENTAREAID"
    Public Const FN_EXTENTAREASQKM As String = "EXTENTAREASQKM"
    Public Const FN_REPORTID As String = "REPORTID"
    Public Const FN_TOTALDEPOSITION As String = "TOTALDEPOSITION"
    Public Const FN_FIRSTSOURCENAME As String = "FIRSTSOURCENAME"
    Public Const FN_FIRSTSOURCEDEP As String = "FIRSTSOURCEDEP"
    Public Const FN_SECONDSOURCENAME As String = "SECONDSOURCENAME"
    Public Const FN_SECONDSOURCEDEP As String = "SECONDSOURCEDEP"
    Public Const FN_THIRDSOURCENAME As String = "THIRDSOURCENAME"
    Public Const FN_THIRDSOURCEDEP As String = "THIRDSOURCEDEP"
    Public Const FN_FOURTHSOURCENAME As String = "FOURTHSOURCENAME"
    Public Const FN_FOURTHSOURCEDEP As String = "FOURTHSOURCEDEP"
    Public Const FN_FIFTHSOURCENAME As String = "FIFTHSOURCENAME"
    Public Const FN_FIFTHSOURCEDEP As String = "FIFTHSOURCEDEP"
    Public Const FN_SIXTHSOURCENAME As String = "SIXTHSOURCENAME"
    Public Const FN_SIXTHSOURCEDEP As String = "SIXTHSOURCEDEP"
    Public Const FN_SEVENTHSOURCENAME As String = "SEVENTHSOURCENAME"
    Public Const FN_SEVENTHSOURCEDEP As String = "SEVENTHSOURCEDEP"
    Public Const FN_OTHERSOURCENAME As String = "OTHERSOURCESNAME"
    Public Const FN_OTHERSOURCEDEP As String = "OTHERSOURCEDEP"
    Public Const FN_BACKGROUNDNAME As String = "BACKGROUNDNAME"
    Public Const FN_BACKGROUNDVALUE As String = "BACKGROUNDVALUE"
    Public Const FN_BACKGROUNDRANGEMINNAME As String = "BACKGROUNDRANGEMINNAME"
    Public Const FN_BACKGROUNDRANGEMINVALUE As String = "BACKGROUNDRANGEMINVALUE"
    Public Const FN_BACKGROUNDRANGEMAXNAME As String = "BACKGROUNDRANGEMAXNAME"
    Public Const FN_BACKGROUNDRANGEMAXVALUE As String = "BACKGROUNDRANGEMAXVALUE"

    'IXDEZO Aggregator No Data value
    Public Const K_NODATA As Long = -999
    'Default layer files
    Public Const K_MODELGRIDLAYERFILE As String = "ModelGrid.lyr"

    ''' <summary>
    ''' Name of the table that SQLQueryTable opens from the schema database; its rows pair a tag
    ''' with a SQL string.
    ''' </summary>
    Public Const K_EPASQLSTRINGTABLE As String = "EPASQLString"

    'Query Tag for SQL statemants from the SQLString Table
    Public Const K_QUERY_DROP_DEPOSITIONTOTAL As String = "DropTotal"
    ''' <summary>
    ''' Each tag below is matched against the QueryTag column by GetSQLQuery to fetch one stored SQL
    ''' statement. A tag with no matching row yields Nothing.
    ''' </summary>
    Public Const K_QUERY_DROP_DEPOSITIONFRACTION As String = "DropFraction"
    Public Const K_QUERY_COMPUTETOTAL As String = "ComputeTotal"
    Public Const K_QUERY_COMPUTEFRACTION1 As String = "ComputeFraction1"
    Public Const K_QUERY_COMPUTEFRACTION2 As String = "ComputeFraction2"
    Public Const K_QUERY_SOURCE As String = "SelectSources"
    Public Const K_QUERY_BOUNDARY As String = "SelectBoundaries"
    Public Const K_QUERY_MODELBOUNDARY As String = "SelectModelBoundaries"
    Public Const K_QUERY_DEPOSITIONSET1 As String = "DepositionSet1"
    Public Const K_QUERY_DEPOSITIONSET2 As String = "DepositionSet2"
    Public Const K_QUERY_DEPOSITIONSUM1 As String = "DepositionSum1"
    Public Const K_QUERY_DEPOSITIONSUM2 As String = "DepositionSum2"
    Public Const K_QUERY_CELLIDSTRING As String = "SelectCellIDs"
    Public Const K_QUERY_DROP_AREAFRACTION As String = "DropAreaFraction"
    Public Const K_QUERY_COMPUTEAREAFRACTION As String = "ComputeAreaFraction"
    Public Const K_QUERY_COMPUTEDOMAINAREA As String = "ComputeDomainArea"
    Public Const K_QUERY_DROP_DEPOSITIONSET As String = "DropDepositionSet"
    Public Const K_QUERY_DROP_DEPOSITIONMAP As String = "DropDepositionMap"
    Public Const K_QUERY_DROP_DEPOSITIONCHART As String = "DropDepositionChart"
    Public Const K_QUERY_COMPUTEDEPOSITIONCHART As String = "ComputeDepositionChart"
    Public Const K_QUERY_COMPUTEDEPOSITIONDOMAIN As String = "ComputeDepositionDomain"
    Public Const K_QUERY_COMPUTEDEPOSITIONSOURCES As String = "ComputeDepositionSources"
    Public Const K_QUERY_SELBOUNDARY As String = "SelectedBoundary"
    Public Const K_QUERY_COMPUTEDEPOSITIONBG As String = "ComputeDepositionBackGround"
    Public Const K_QUERY_COMPUTEDEPOSITIONTOT1 As String = "ComputeDepositionTotal1"
    Public Const K_QUERY_COMPUTEDEPOSITIONTOT2 As String = "ComputeDepositionTotal2"
    Public Const K_QUERY_COMPUTEDEPOSITIONMAX As String = "ComputeDepositionMax"
    Public Const K_QUERY_COMPUTEDEPOSITIONMIN As String = "ComputeDepositionMin"
    Public Const K_QUERY_CREATEGROUPNAME As String = "CreateGroupName"
    Public Const K_QUERY_CREATEGROUPIDREF As String = "CreateGroupIDRef"
    Public Const K_QUERY_GROUPS As String = "SelectGroups"
    Public Const K_QUERY_COMPUTEGROUPIDMAX As String = "ComputeGroupIDMax"
    Public Const K_QUERY_CHECKGROUPNAME As String = "CheckGroupName"
    Public Const K_QUERY_INSERTGROUPNAME As String = "InsertGroupName"
    Public Const K_QUERY_INSERTGROUPIDREF As String = "InsertGroupIDRef"
    Public Const K_QUERY_UPDATEGROUPNAME As String = "UpdateGroupName"
    Public Const K_QUERY_DELETEGROUPNAME As String = "DeleteFromGroupName"
    Public Const K_QUERY_DELETEGROUPIDREF As String = "DeleteFromGroupIDRef"
    Public Const K_QUERY_CREATEAREAINT As String = "CreateAreaIntersect"
    Public Const K_QUERY_CHECKCELLIDAREAID As String = "CheckCellIDAreaID"
    Public Const K_QUERY_INSERTAREAINT As String = "InsertAreaInt"

    ''' <summary>
    ''' Generic key name for a table setting.
    ''' </summary>
    Public Const K_TABLENAME As String = "TableName"

    ''' <summary>
    ''' Cache for the SQL lookup table. It is Shared, so it is opened once per process and reused by
    ''' every instance through SQLQueryTable.
    ''' </summary>
    Private Shared m_sqlQueryStringTable As ITable

    ''' <summary>
    ''' The base class receives the application, the XML file name and the log options. m_App is
    ''' overwritten only when an application is supplied, so a default-constructed instance keeps
    ''' whatever the base set.
    ''' </summary>
    Public Sub New(Optional ByVal App As IApplication = Nothing, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "ApN")
        MyBase.New(App, XML_CONFIG, bCreateLog, LogFileHd)
        If Not App Is Nothing Then m_App = App

    End Sub

    ''' <summary>
    ''' Joins a table to a feature layer in memory, with the layer's feature class as origin keyed
    ''' on originPK and foreignClass keyed on originFK. Any failure, such as a null argument or a
    ''' bad field name, returns Nothing instead of throwing.
    ''' </summary>
    Public Function JoinLayerAndTable(ByVal primaryLayer As IFeatureLayer, _
                            ByVal foreignClass As IObjectClass, _
                            ByVal cardinality As esriRelCardinality, _
                            ByVal originPK As String, ByVal originFK As String) _
                            As IRelationshipClass

        Try
            'Get the Layer's feature class (the origin class for the join)
            Dim layerClass As IObjectClass = primaryLayer.FeatureClass

            'Open a relationship class bewteen the two classes.
            Dim relFact As IMemoryRelationshipClassFactory = _
                New MemoryRelationshipClassFactory
            ' The relationship is named from the two alias names joined by "To", for example
            ' "ParcelsToResults" for aliases "Parcels" and "Results". It lives only in memory and
            ' nothing is written to the geodatabase.
            Dim relClass As IRelationshipClass = relFact.Open _
                            (layerClass.AliasName & "To" & _
                             foreignClass.AliasName, _
                             layerClass, originPK, foreignClass, _
                             originFK, "forward", "backward", _
                             cardinality)

            'Join the table to the layer
            Dim displayJoin As IDisplayRelationshipClass = _
                primaryLayer

            'Display a join to a related table
            displayJoin.DisplayRelationshipClass(relClass, _
                esriJoinType.esriLeftOuterJoin)
            ' The join is a left outer join, so every layer feature stays visible even when no
            ' foreign row matches; unmatched features show null joined values.
            Return relClass

        Catch ex As Exception
            ' The exception is discarded, so callers can only test for Nothing to detect failure.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same as JoinLayerAndTable, but the origin is a standalone table in the map rather than a
    ''' layer's feature class.
    ''' </summary>
    Public Function JoinTableAndTable(ByVal primaryTable As IStandaloneTable, _
                            ByVal foreignClass As IObjectClass, _
                            ByVal cardinality As esriRelCardinality, _
                            ByVal originPK As String, ByVal originFK As String) _
                            As IRelationshipClass

        Try
            'Get the Layer's feature class (the origin class for the join)
            Dim layerClass As IObjectClass = primaryTable.Table

            'Open a relationship class bewteen the two classes.
            Dim relFact As IMemoryRelationshipClassFactory = _
                New MemoryRelationshipClassFactory
            ' Relationship naming and join type follow JoinLayerAndTable, so the same pair of
            ' classes gets the same relationship name.
            Dim relClass As IRelationshipClass = relFact.Open _
                            (layerClass.AliasName & "To" & _
                             foreignClass.AliasName, _
                             layerClass, originPK, foreignClass, _
                             originFK, "forward", "backward", _
                             cardinality)

            'Join the table to the layer
            Dim displayJoin As IDisplayRelationshipClass = _
                primaryTable

            'Display a join to a related table
            displayJoin.DisplayRelationshipClass(relClass, _
                esriJoinType.esriLeftOuterJoin)
            Return relClass

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds a standalone table in the map by name, ignoring case. It returns Nothing when no name
    ''' matches or when the map cannot be read as a table collection.
    ''' </summary>
    Public Function ReturnStandAloneTable(ByVal map As IMap, ByVal tableName As String) As IStandaloneTable
        Dim standaloneTableCollection As IStandaloneTableCollection
        standaloneTableCollection = map
        Dim standaloneTable As IStandaloneTable
        Dim iStandaloneTable As Integer
        Dim pStandAloneTable As IStandaloneTable
        Try
            For iStandaloneTable = 0 To standaloneTableCollection.StandaloneTableCount - 1
                standaloneTable = standaloneTableCollection.StandaloneTable(iStandaloneTable)
                ' The loop does not stop at the first match, so if two tables share a name, the
                ' last one in map order is returned.
                If StrComp(tableName, standaloneTable.Name, CompareMethod.Text) = 0 Then
                    pStandAloneTable = standaloneTable
                End If
            Next iStandaloneTable
            ' With no match, pStandAloneTable was never assigned and Nothing is returned.
            Return pStandAloneTable
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears the layer's display join and returns True; it returns False only if the call throws.
    ''' </summary>
    Public Function RemoveAllJoinsLayer(ByVal featureLayer As IFeatureLayer) As Boolean
        Try
            Dim displayJoin As IDisplayRelationshipClass = featureLayer
            ' Passing Nothing as the relationship class removes whatever join the layer currently
            ' shows; the join type argument has no effect here.
            displayJoin.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the renderer, first label class, display field and label visibility from a layer file
    ''' onto pLayerIn. The file is either given as layerFile or located by path. It returns False
    ''' only when an exception is logged. It returns True when no file is found, when pLayerIn is
    ''' not a feature layer, or when the target is invalid, in each case changing nothing.
    ''' </summary>
    Public Shared Function setLayerRenderer(ByVal pLayerIn As ILayer, ByVal fullFileName As String, _
                Optional ByVal layerFile As IGxLayer = Nothing, _
                Optional ByVal alternatePath As String = "") As Boolean
        'make sure aphydroconfig is initalized

        Dim pRendererSource, pRendererDest As IGeoFeatureLayer     'renderer from MxD
        Try

            ' Only when no layer file object is passed is the path used. If fullFileName is
            ' missing, the file name taken from it is retried under alternatePath.
            If layerFile Is Nothing Then
                Dim bOK As Boolean = ApConfigG.fileExist(fullFileName)
                Dim dumStr As String
                Dim fileNameNoExt As String

                If Not bOK Then
                    If ApConfigG.dirExist(alternatePath) Then
                        ' A trailing backslash is added if absent, so "C:\lyr" and "C:\lyr\" both
                        ' produce "C:\lyr\<name>".
                        alternatePath = CStr(IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath + "\"))
                        fileNameNoExt = ApConfigG.getFileName(fullFileName, dumStr, "", "")

                        ' fullFileName is replaced by the alternate path even if that file is also
                        ' missing; bOK then stays False and no layer file is opened.
                        bOK = ApConfigG.fileExist(alternatePath + fileNameNoExt)
                        fullFileName = alternatePath + fileNameNoExt
                    End If
                End If

                ' Setting the path on a new GxLayer is what loads the layer file, which
                ' layerFile.Layer reads below.
                If bOK Then
                    layerFile = New GxLayer
                    DirectCast(layerFile, IGxFile).Path = fullFileName
                End If

            End If

            If Not layerFile Is Nothing Then
                Try
                    ' Only feature layers are handled. Other layer types leave by Exit Try, which
                    ' skips the copy without logging, and the function still returns True.
                    If TypeOf pLayerIn Is FeatureLayer Then

                        pRendererDest = pLayerIn
                        pRendererSource = layerFile.Layer

                        ' An invalid destination, for example one whose data source is broken,
                        ' exits the same way with True and no change.
                        If Not pRendererDest.Valid Then Exit Try
                        Dim pRen As IFeatureRenderer = pRendererSource.Renderer
                        Dim fieldCount As Integer
                        ' A unique-value renderer is copied only when its last value field exists
                        ' in the target feature class, so a mismatched schema keeps the old
                        ' renderer. Every other renderer type is copied without any field check.
                        If TypeOf pRen Is UniqueValueRenderer Then
                            Dim pUVren As IUniqueValueRenderer = pRen
                            fieldCount = pUVren.FieldCount
                            If fieldCount > 0 Then
                                'test to see if the last field exist
                                Dim idx As Integer
                                idx = pRendererDest.FeatureClass.FindField(pUVren.Field(fieldCount - 1))
                                ' FindField returns -1 for a missing field, so idx >= 0 means the
                                ' field exists.
                                If idx >= 0 Then
                                    pRendererDest.Renderer = pRendererSource.Renderer
                                End If
                            End If
                        Else
                            pRendererDest.Renderer = pRendererSource.Renderer
                        End If

                        'labels 
                        Dim AnnoPropIn As IAnnotateLayerProperties
                        Dim AnnoProps As IAnnotateLayerPropertiesCollection
                        AnnoProps = pRendererSource.AnnotationProperties
                        ' Only the first annotation class (index 0) of each layer is read; any
                        ' further label classes in the layer file are ignored.
                        AnnoProps.QueryItem(0, AnnoPropIn, Nothing, Nothing)

                        Dim LayerProp As IAnnotateLayerProperties
                        Dim LayerProps As IAnnotateLayerPropertiesCollection
                        LayerProps = pRendererDest.AnnotationProperties
                        LayerProps.QueryItem(0, LayerProp, Nothing, Nothing)
                        ' The target's first label class is renamed "Default" and then gets the
                        ' source's where clause, label expression and text symbol. Labels are
                        ' copied even when the renderer was kept.
                        LayerProp.Class = "Default"

                        LayerProp.WhereClause = AnnoPropIn.WhereClause
                        Dim labelEngineSource As ILabelEngineLayerProperties
                        Dim labelEngineDest As ILabelEngineLayerProperties
                        labelEngineSource = AnnoPropIn
                        labelEngineDest = LayerProp
                        labelEngineDest.Expression = labelEngineSource.Expression
                        labelEngineDest.Symbol = labelEngineSource.Symbol

                        pRendererDest.DisplayField = pRendererSource.DisplayField
                        pRendererDest.DisplayAnnotation = pRendererSource.DisplayAnnotation
                    Else
                        ' Reached for layers that are not FeatureLayer; see the check above.
                        Exit Try
                    End If
                Catch ex As Exception
                    ' Failures inside the copy are logged with the method name and reported as
                    ' False. The outer handler does the same for failures while locating the file.
                    ApConfigG.write2Log("ApConfig.setLayerRenderer: " + ex.ToString, False, -1, True)
                    Return False
                End Try
            End If
            ' Reached after a successful copy and also after every silent skip.
            Return True
        Catch ex As Exception
            ApConfigG.write2Log("ApConfig.setLayerRenderer: " + ex.ToString, False, -1, True)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Gives a layer a fixed six-class renderer on rendererField over the range 0 to 2, colored
    ''' green to red, unless the layer already has a class-breaks renderer. All exceptions are
    ''' swallowed, so a failure leaves the layer as it was with no message.
    ''' </summary>
    Public Sub ClassBreaksRenderer(ByVal pMxDoc As IMxDocument, ByVal pFeatureLayer As IFeatureLayer, _
                       ByVal rendererField As String)
        Try
            'Set up a class breaks renderer for its configuration
            Dim pGeoFeatureLayer As IGeoFeatureLayer = _
                        CType(pFeatureLayer, IGeoFeatureLayer)

            Dim pFeatureClass As IFeatureClass = pGeoFeatureLayer.FeatureClass

            ' A layer that already uses class breaks is left untouched, including its breaks and
            ' colors.
            If TypeOf pGeoFeatureLayer.Renderer Is IClassBreaksRenderer Then
                Return
            End If

            Dim pClassBreaksRenderer As IClassBreaksRenderer = _
                New ClassBreaksRenderer
            pClassBreaksRenderer.Field = rendererField
            ' Six classes are used, and the loops below and the ramp size must all stay at six to
            ' match.
            pClassBreaksRenderer.BreakCount = 6

            Dim maxVal As Double = 2
            Dim minVal As Double = 0
            Dim dif As Double
            dif = maxVal - minVal

            pClassBreaksRenderer.MinimumBreak = minVal

            Dim j As Integer
            For j = 0 To 5
                ' Each break is minVal + (dif / 5) * (j + 1). With min 0 and max 2 the step is
                ' 0.4, giving 0.4, 0.8, 1.2, 1.6, 2.0 and 2.4.
                pClassBreaksRenderer.Break(j) = minVal + (dif / 5) * (j + 1)

            Next j

            'Colors for renderer (values to participate are already selected)
            Dim pStartColor, pEndColor As IRgbColor
            pStartColor = New RgbColor
            pStartColor.RGB = RGB(0, 255, 0)

            pEndColor = New RgbColor
            pEndColor.RGB = RGB(255, 0, 0)

            Dim pAlgorithmicColorRamp As IAlgorithmicColorRamp = _
                New AlgorithmicColorRamp

            ' An HSV ramp from pure green to pure red is sized to six colors, one per class.
            pAlgorithmicColorRamp.Algorithm = ESRI.ArcGIS.Display.esriColorRampAlgorithm.esriHSVAlgorithm
            pAlgorithmicColorRamp.Size = 6
            pAlgorithmicColorRamp.FromColor = pStartColor
            pAlgorithmicColorRamp.ToColor = pEndColor

            ' CreateRamp must run before Colors is read, or the enumeration has no generated
            ' colors.
            pAlgorithmicColorRamp.CreateRamp(True)

            Dim pEnumColors As IEnumColors = pAlgorithmicColorRamp.Colors

            pEnumColors.Reset()

            'Create a fill color for each of the six class breaks
            Dim pSimpleFillSymbol As ISimpleFillSymbol
            For j = 0 To 5
                pSimpleFillSymbol = New SimpleFillSymbol
                ' Colors are taken in ramp order, so class 0 is green and class 5 is red.
                pSimpleFillSymbol.Color = pEnumColors.Next
                pClassBreaksRenderer.Symbol(j) = pSimpleFillSymbol
            Next j

            'Save this color ramp for reuse.
            Dim pStyleGallery As IStyleGallery = New StyleGallery
            Dim pStyleGalleryItem As IStyleGalleryItem
            Dim pStyleGalleryItems As IEnumStyleGalleryItem
            pStyleGalleryItems = pStyleGallery.Items("Color Ramps", "", "")
            pStyleGalleryItems.Reset()

            'Do not add the color ramp to the style gallery if it already exists
            Dim exists As Boolean = False

            pStyleGalleryItem = pStyleGalleryItems.Next
            ' The scan stops at the first item named "MyCustomRamp" or at the end of the gallery's
            ' color ramps.
            While Not (exists) And (Not pStyleGalleryItem Is Nothing)
                exists = (pStyleGalleryItem.Name = "MyCustomRamp")
                pStyleGalleryItem = pStyleGalleryItems.Next
            End While

            ' The ramp is added to the style gallery only once, so repeated calls do not pile up
            ' duplicate entries.
            If Not exists Then
                pStyleGalleryItem = New StyleGalleryItem
                pStyleGalleryItem.Name = "MyCustomRamp"
                pStyleGalleryItem.Item = pAlgorithmicColorRamp
                pStyleGallery.AddItem(pStyleGalleryItem)
            End If

            Dim pClassBreaksUIProperties As IClassBreaksUIProperties = pClassBreaksRenderer

            ' The renderer records the ramp by name so the graduated-color page can show it.
            pClassBreaksUIProperties.ColorRamp = "MyCustomRamp"

            pClassBreaksUIProperties.ShowClassGaps = False

            ' The renderer is assigned first, then the property page ID is set so the layer
            ' properties dialog opens on the graduated-color page; the contents and view are then
            ' refreshed.
            pGeoFeatureLayer.Renderer = pClassBreaksRenderer
            Dim pRendererPropertyPage As IRendererPropertyPage = New GraduatedColorPropertyPage
            pGeoFeatureLayer.RendererPropertyPageClassID = pRendererPropertyPage.ClassID
            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.Refresh()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a graduated-color renderer for DispFieldName, with breaks from the chosen method and
    ''' a start-middle-end ramp. nMaxValue and nMinValue give the label range. It returns True only
    ''' when a renderer was built. Exceptions show a message with the last progress marker and
    ''' return False.
    ''' </summary>
    Public Function SetLayerClassBreaksRenderer(ByVal pMxDoc As IMxDocument, ByVal pFeatureLayer As IFeatureLayer, _
                            ByVal DispFieldName As String, ByVal strMsg As String, ByVal nMaxValue As Double, _
                            ByVal nMinValue As Double, Optional ByVal classmethod As String = "Natural Breaks (Jenks)", _
                            Optional ByVal nBreaksCount As Integer = 10, Optional ByVal iShapeType As esriShapeType = esriShapeType.esriShapePolygon, _
                            Optional ByVal pStartColor As IRgbColor = Nothing, Optional ByVal pMiddleColor As IRgbColor = Nothing, _
                            Optional ByVal pEndColor As IRgbColor = Nothing) As Boolean
        ' n is a progress marker shown in the error message. Its value (0, 1, 10, 20, 30, 40 or
        ' 50) tells how far the method got before failing.
        Dim n As Integer
        Dim iSize As Integer
        Try
            n = 0
            'Set up a class breaks renderer for its configuration
            Dim pGeoFeatureLayer As IGeoFeatureLayer = _
                        CType(pFeatureLayer, IGeoFeatureLayer)
            n = 1
            Dim pFeatureRenderer As IFeatureRenderer = pGeoFeatureLayer.Renderer

            n = 10
            If pStartColor Is Nothing Then
                ' Missing colors default to green start, red end and yellow middle.
                pStartColor = apProgMgr.pUtils.GetRGBColor(0, 255, 0)
            End If

            If pEndColor Is Nothing Then
                pEndColor = apProgMgr.pUtils.GetRGBColor(255, 0, 0)
            End If

            If pMiddleColor Is Nothing Then
                pMiddleColor = apProgMgr.pUtils.GetRGBColor(255, 255, 0)
            End If
            n = 20
            Dim pMultiPartColorRamp As IMultiPartColorRamp
            ' The ramp is built before the null-layer check, so it exists even when the method
            ' then returns False.
            pMultiPartColorRamp = CreateMultiPartColorRamp(nBreaksCount, pStartColor, pMiddleColor, pEndColor)
            If pFeatureLayer Is Nothing Then
                Return False
            End If
            n = 30
            Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass

            If pFeatureClass Is Nothing Then
                Return False
            End If
            n = 40
            ' minVal keeps four decimals by truncation, for example 1.23456 becomes 1.2345; for
            ' negative values Int floors, so -1.5 stays -1.5.
            Dim minVal As Double = Int(nMinValue) + Truncate((nMinValue - Int(nMinValue)) * 10000) / 10000
            Dim maxVal As Double
            ' When the maximum already has at most four decimals it is used as is. Otherwise it is
            ' truncated and raised by 0.0001, for example 3.14159 becomes 3.1416, so the top label
            ' is never below the true maximum.
            If nMaxValue = Int(nMaxValue) + Truncate((nMaxValue - Int(nMaxValue)) * 10000) / 10000 Then
                maxVal = nMaxValue
            Else
                maxVal = Int(nMaxValue) + Truncate((nMaxValue - Int(nMaxValue)) * 10000) / 10000 + 0.0001
            End If

            ' A renderer is built unless both bounds are zero. Then the layer keeps its
            ' renderer, the function returns False, and the view is still refreshed.
            If nMaxValue <> 0 Or nMinValue <> 0 Then

                Dim classBreaksArray() As Double
                ' Breaks come from the layer's own field values through the histogram classifier,
                ' so nBreaksCount asks for classes while the number of breaks actually used comes
                ' from this array.
                classBreaksArray = GetIntervalBreaks(pFeatureLayer, DispFieldName, nBreaksCount, classmethod)

                'Create the renderer and set its basic properties.
                Dim pClassBreaksRenderer As IClassBreaksRenderer = New ClassBreaksRenderer
                ' The renderer is filled from the break array, labels use two decimals and "-"
                ' between bounds, and the ramp is passed down. That method releases the ramp when
                ' it finishes.
                SetClassBreaksRendererWithClassification(pClassBreaksRenderer, DispFieldName, nBreaksCount, maxVal, _
                    minVal, classmethod, classBreaksArray, CType(pMultiPartColorRamp, IColorRamp), "-", "0.00", _
                    0, Nothing, iShapeType, , 0.1)


                pGeoFeatureLayer.Renderer = pClassBreaksRenderer

                'Set the heading for the legend
                Dim pLegendInfo As ILegendInfo = pGeoFeatureLayer.Renderer
                If Not pLegendInfo Is Nothing Then
                    ' The legend heading for the renderer's first group is set to strMsg.
                    pLegendInfo.LegendGroup(0).Heading = strMsg
                End If
                Dim pRendererPropertyPageClass As IRendererPropertyPage = New GraduatedColorPropertyPage
                pGeoFeatureLayer.RendererPropertyPageClassID = pRendererPropertyPageClass.ClassID


                ' True is set only here. Every other path, including the case where both bounds
                ' are zero, returns the default False.
                SetLayerClassBreaksRenderer = True
            End If
            n = 50

            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.Refresh()
        Catch ex As Exception
            SetLayerClassBreaksRenderer = False
            ' The message includes the full exception and the progress marker n.
            MsgBox("setlayerclassbreakrenderer " + ex.ToString + " linenumber " + CStr(n))
        End Try
    End Function

    ''' <summary>
    ''' Fills an existing class-breaks renderer with nBreaksCount equal-width classes between
    ''' nMinValue and nMaxValue. An extra first class holds a "Missing Value" symbol below the
    ''' range. It returns False if any step raises an error.
    ''' </summary>
    Public Function SetClassBreaksRendererWithMissingValue(ByVal pRenderer As IFeatureRenderer, _
                        ByVal sFieldName As String, _
                        ByVal nBreaksCount As Integer, _
                        ByVal nMaxValue As Double, _
                        ByVal nMinValue As Double, _
                        Optional ByVal pColorRamp As IAlgorithmicColorRamp = Nothing, _
                        Optional ByVal sSeperator As String = "-", _
                        Optional ByVal sFormat As String = "0.0000", _
                        Optional ByVal nMissingValue As Double = 0, _
                        Optional ByVal pMissingSymbol As ISymbol = Nothing, _
                        Optional ByVal iShapeType As esriShapeType = esriShapeType.esriShapePolygon, _
                        Optional ByVal iSize As Integer = 8, _
                        Optional ByVal upRatio As Double = 0.1) As Boolean

        ' Any runtime error jumps to L0 and returns False, leaving the renderer partly configured.
        On Error GoTo L0
        SetClassBreaksRendererWithMissingValue = True

        ' A count below 1 is replaced by 2, so the divisions below never divide by zero or a
        ' negative count.
        If nBreaksCount < 1 Then nBreaksCount = 2

        If pColorRamp Is Nothing Then pColorRamp = CreateColorRamp(nBreaksCount)

        ' A missing value of 0 is treated as unset and placed one range-width below the minimum,
        ' for example min 0 and max 10 give -10.
        If nMissingValue = 0 Then nMissingValue = nMinValue - (nMaxValue - nMinValue)

        If pMissingSymbol Is Nothing Then

            ' The listed shape type codes (1, 21, 9, 11) get a red marker of size iSize for
            ' missing values. Every other code gets a hollow fill with a red outline.
            If iShapeType = 1 Or iShapeType = 21 Or iShapeType = 9 Or iShapeType = 11 Then ' 
                Dim pMissingMarkerSymbol As ISimpleMarkerSymbol
                pMissingMarkerSymbol = New SimpleMarkerSymbol
                pMissingMarkerSymbol.Color = apProgMgr.pUtils.GetRGBColor(255, 0, 0)
                pMissingMarkerSymbol.Size = iSize
                pMissingSymbol = pMissingMarkerSymbol
            Else
                Dim pSimpleLineSymbol As ISimpleLineSymbol
                Dim pMissingFillSymbol As ISimpleFillSymbol

                pSimpleLineSymbol = New SimpleLineSymbol
                pSimpleLineSymbol.Color = apProgMgr.pUtils.GetRGBColor(255, 0, 0)
                pMissingFillSymbol = New SimpleFillSymbol
                pMissingFillSymbol.Style = esriSimpleFillStyle.esriSFSHollow
                pMissingFillSymbol.Outline = pSimpleLineSymbol
                pMissingSymbol = pMissingFillSymbol
            End If
        End If

        Dim pClassBreaksRenderer As IClassBreaksRenderer
        pClassBreaksRenderer = pRenderer
        ' The minimum break is the missing value, so class 0 spans from it up to just below
        ' nMinValue.
        pClassBreaksRenderer.MinimumBreak = nMissingValue
        pClassBreaksRenderer.Field = sFieldName
        ' One more class than requested, because class 0 is reserved for missing values.
        pClassBreaksRenderer.BreakCount = nBreaksCount + 1
        Dim i As Integer, nBP As Double
        Dim pSimpleFillSymbol As IFillSymbol
        Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol
        For i = 0 To nBreaksCount
            If i = 0 Then
                pClassBreaksRenderer.Symbol(i) = pMissingSymbol
                ' Class 0 ends one hundredth of the gap below nMinValue; with min 0 and missing
                ' -10 its break is -0.1.
                pClassBreaksRenderer.Break(i) = nMinValue - (nMinValue - nMissingValue) / 100
                pClassBreaksRenderer.Label(i) = "Missing Value"
            Else
                If iShapeType = 1 Or iShapeType = 21 Or iShapeType = 9 Or iShapeType = 11 Then ' 
                    pSimpleMarkerSymbol = New SimpleMarkerSymbol
                    pSimpleMarkerSymbol.Color = pColorRamp.Color(i - 1)
                    pSimpleMarkerSymbol.Size = iSize
                    pClassBreaksRenderer.Symbol(i) = pSimpleMarkerSymbol
                Else
                    pSimpleFillSymbol = New SimpleFillSymbol
                    pSimpleFillSymbol.Color = pColorRamp.Color(i - 1)
                    pClassBreaksRenderer.Symbol(i) = pSimpleFillSymbol
                End If

                ' Class i ends at min + i times the width. With min 0, max 10 and 5 classes the
                ' breaks are 2, 4, 6, 8 and 10, and the ramp color i - 1 is used because class 0
                ' takes no ramp color.
                nBP = nMinValue + i * (nMaxValue - nMinValue) / nBreaksCount
                If i = nBreaksCount Then
                    ' The last break is raised by upRatio of one class width, so 10 becomes 10.2
                    ' and values equal to the maximum still fall inside the last class.
                    nBP += (nMaxValue - nMinValue) / nBreaksCount * upRatio
                End If
                pClassBreaksRenderer.Break(i) = nBP
                If i = 1 Then
                    ' The first real class is labelled from nMinValue rather than from the
                    ' missing-value break, giving "0.0000-2.0000"; later labels run from the
                    ' previous break to this one, ending in "8.0000-10.2000".
                    pClassBreaksRenderer.Label(i) = Format(nMinValue, sFormat) + sSeperator + Format(pClassBreaksRenderer.Break(i), sFormat)
                Else
                    pClassBreaksRenderer.Label(i) = Format(pClassBreaksRenderer.Break(i - 1), sFormat) + sSeperator + Format(pClassBreaksRenderer.Break(i), sFormat)
                End If
            End If
        Next

        Exit Function
L0:
        ' Reached only through On Error; the renderer keeps whatever was set before the error.
        SetClassBreaksRendererWithMissingValue = False

    End Function


    'This routine is basically the idential with SetClassBreaksRendererWithMissingValue Function. 
    Public Function SetClassBreaksRendererWithClassification(ByVal pRenderer As IFeatureRenderer, _
    ByVal sFieldName As String, _
    ByVal nBreaksCount As Integer, _
    ByVal nMaxValue As Double, _
    ByVal nMinValue As Double, _
    ByVal classmethod As String, _
    ByVal arrBreaks() As Double, _
    Optional ByVal pColorRamp As IColorRamp = Nothing, _
    Optional ByVal sSeperator As String = "-", _
    Optional ByVal sFormat As String = "0.0000", _
    Optional ByVal nMissingValue As Double = 0, _
    Optional ByVal pMissingSymbol As ISymbol = Nothing, _
    Optional ByVal iShapeType As esriShapeType = esriShapeType.esriShapePolygon, _
    Optional ByVal iSize As Integer = 8, _
    Optional ByVal upRatio As Double = 0.1) As Boolean

        Try
            SetClassBreaksRendererWithClassification = True

            ' As in the missing-value version, a count below 1 becomes 2. Here the count only sets
            ' BreakCount; the loop follows the array length.
            If nBreaksCount < 1 Then nBreaksCount = 2

            ' Without a ramp, CreateColorRamp supplies a green-to-red ramp of nBreaksCount colors.
            If pColorRamp Is Nothing Then pColorRamp = CreateColorRamp(nBreaksCount)

            Dim pClassBreaksRenderer As IClassBreaksRenderer
            pClassBreaksRenderer = pRenderer
            ' Element 0 of arrBreaks is the lower bound of the first class, and each later element
            ' is the upper bound of one class. An array of n + 1 values therefore yields n
            ' classes.
            pClassBreaksRenderer.MinimumBreak = arrBreaks(0)
            pClassBreaksRenderer.Field = sFieldName
            ' BreakCount comes from nBreaksCount, while the loop writes arrBreaks.Length - 1
            ' classes. The classifier can return fewer breaks than requested, so the two counts
            ' are not tied together here.
            pClassBreaksRenderer.BreakCount = nBreaksCount

            Dim pClassBreaksUIProperties As IClassBreaksUIProperties = pClassBreaksRenderer
            ' "Custom" and the method UID set below only label the renderer for the properties
            ' dialog; the breaks themselves come from arrBreaks.
            pClassBreaksUIProperties.ColorRamp = "Custom"

            'NOTE: For performance reasons, use "esriSystem.EqualInterval" rather than equal intervals implemented _
            'in this procedure, since it takes minutes, instead of hours (330K features) to compute with the _
            'to ESRI implementation

            Dim classbreaksName As String
            ' These four display names map to the classifier UIDs and must match the names
            ' accepted by GetIntervalBreaks.
            Select Case classmethod
                Case "Natural Breaks (Jenks)"
                    classbreaksName = "esriSystem.NaturalBreaks"
                Case "Equal Interval"
                    classbreaksName = "esriSystem.EqualInterval"
                Case "Quantile"
                    classbreaksName = "esriSystem.Quantile"
                Case "Geometrical Interval"
                    classbreaksName = "esriSystem.GeometricalInterval"
            End Select

            Dim pClassifyMethod As UID
            pClassifyMethod = New UID
            pClassifyMethod.Value = classbreaksName

            pClassBreaksUIProperties.Method = pClassifyMethod

            Dim i As Integer, nBP As Double
            Dim pSimpleFillSymbol As IFillSymbol
            Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol

            ' One class is written per pair of adjacent array values, so breaks {0, 1.5, 3} give
            ' two classes.
            For i = 0 To arrBreaks.Length - 2
                If iShapeType = 1 Or iShapeType = 21 Or iShapeType = 9 Or iShapeType = 11 Then ' 
                    pSimpleMarkerSymbol = New SimpleMarkerSymbol
                    pSimpleMarkerSymbol.Color = pColorRamp.Color(i)
                    pSimpleMarkerSymbol.Size = iSize
                    pClassBreaksRenderer.Symbol(i) = pSimpleMarkerSymbol
                Else
                    pSimpleFillSymbol = New SimpleFillSymbol
                    pSimpleFillSymbol.Color = pColorRamp.Color(i)
                    pSimpleFillSymbol.Outline = Nothing  'it seems ESRI implementation does not consider the outline
                    pClassBreaksRenderer.Symbol(i) = pSimpleFillSymbol
                End If

                ' Class i ends at arrBreaks(i + 1), and its low bound for the dialog is
                ' arrBreaks(i).
                nBP = arrBreaks(i + 1)
                pClassBreaksRenderer.Break(i) = nBP
                ' Without LowBreak the properties dialog would not know where each class starts,
                ' since the renderer stores only upper breaks.
                pClassBreaksUIProperties.LowBreak(i) = arrBreaks(i)

                If i = 0 Then
                    ' The first label starts at nMinValue rather than arrBreaks(0). With nMinValue
                    ' 0, breaks {0, 1.5, 3} and format "0.00", the labels are "0.00-1.50" and
                    ' "1.50-3.00".
                    pClassBreaksRenderer.Label(i) = Format(nMinValue, sFormat) + sSeperator + Format(pClassBreaksRenderer.Break(i), sFormat)
                Else
                    pClassBreaksRenderer.Label(i) = Format(pClassBreaksRenderer.Break(i - 1), sFormat) + sSeperator + Format(pClassBreaksRenderer.Break(i), sFormat)
                End If
            Next i

        Catch ex As Exception
            SetClassBreaksRendererWithClassification = False
            MsgBox("SetBreaksRenderer: " & ex.Message)
        Finally
            ' The ramp is released whether the caller passed it or it was created here, so a
            ' caller must not use its ramp after this call.
            If Not pColorRamp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pColorRamp)
                pColorRamp = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds an algorithmic ramp of nSize colors using the Lab LCh algorithm by default. With no
    ''' start color it always runs green to red, even if pToColor was given.
    ''' </summary>
    Public Function CreateColorRamp(ByVal nSize As Integer, _
            Optional ByVal pFromColor As IRgbColor = Nothing, _
            Optional ByVal pToColor As RgbColor = Nothing, _
            Optional ByVal sName As String = "", _
            Optional ByVal enuAlgor As esriColorRampAlgorithm = esriColorRampAlgorithm.esriLabLChAlgorithm) As IAlgorithmicColorRamp
        Dim pAlgorithmicColorRamp As IAlgorithmicColorRamp
        pAlgorithmicColorRamp = New AlgorithmicColorRamp
        Dim bOK As Boolean

        ' pToColor is overwritten only when pFromColor is missing. A start color without an end
        ' color leaves the end color as Nothing.
        If pFromColor Is Nothing Then
            pFromColor = apProgMgr.pUtils.GetRGBColor(0, 255, 0)
            pToColor = apProgMgr.pUtils.GetRGBColor(255, 0, 0)
        End If
        ' Nothing compares equal to 0 for an Integer, so a size of 0 becomes 25.
        If nSize = Nothing Then nSize = 25
        With pAlgorithmicColorRamp
            .FromColor = pFromColor
            .ToColor = pToColor
            .Size = nSize
            .Algorithm = enuAlgor
            If sName <> "" Then .Name = sName
            ' CreateRamp generates the colors so Color(i) can be read. bOK receives the success
            ' flag, which is not checked.
            .CreateRamp(bOK)
        End With
        CreateColorRamp = pAlgorithmicColorRamp

    End Function

    ''' <summary>
    ''' Builds a two-part ramp, from start to middle and then middle to end, spread over nSize
    ''' colors. On error it shows a message and returns Nothing, and the caller gets no ramp.
    ''' </summary>
    Public Function CreateMultiPartColorRamp(ByVal nSize As Integer, _
                    Optional ByVal pFromColor As IRgbColor = Nothing, _
                    Optional ByVal pMiddleColor As RgbColor = Nothing, _
                    Optional ByVal pToColor As RgbColor = Nothing, _
                    Optional ByVal sName As String = "", _
                    Optional ByVal enuAlgor As esriColorRampAlgorithm = esriColorRampAlgorithm.esriLabLChAlgorithm) As IMultiPartColorRamp

        Try

            Dim pAlgorithmicColorRampPart1 As IAlgorithmicColorRamp
            Dim pAlgorithmicColorRampPart2 As IAlgorithmicColorRamp
            Dim pMultiPartColorRamp As IMultiPartColorRamp

            pMultiPartColorRamp = New MultiPartColorRamp
            pAlgorithmicColorRampPart1 = New AlgorithmicColorRamp
            pAlgorithmicColorRampPart2 = New AlgorithmicColorRamp


            'Show the specified color at each end.
            'RbgColor(255,0,0) is not acceptable due to serious bug in the program!
            pAlgorithmicColorRampPart1.FromColor = pFromColor
            ' In VB the RGB value 255 is pure red (255, 0, 0). Any end of either part equal to it
            ' is replaced by (252, 0, 0), so the default red end from SetLayerClassBreaksRenderer
            ' arrives here as 255 and is swapped.
            If pAlgorithmicColorRampPart1.FromColor.RGB = 255 Then
                pFromColor = New RgbColor
                pFromColor.RGB = RGB(252, 0, 0)
                pAlgorithmicColorRampPart1.FromColor = pFromColor
            End If
            pAlgorithmicColorRampPart1.ToColor = pMiddleColor
            ' The middle color is swapped before part 2 reads it, so both parts share the same
            ' replaced middle color.
            If pAlgorithmicColorRampPart1.ToColor.RGB = 255 Then
                pMiddleColor = New RgbColor
                pMiddleColor.RGB = RGB(252, 0, 0)
                pAlgorithmicColorRampPart1.ToColor = pMiddleColor
            End If

            ' Part 2's start is not checked again because pMiddleColor was already replaced above
            ' when needed.
            pAlgorithmicColorRampPart2.FromColor = pMiddleColor
            pAlgorithmicColorRampPart2.ToColor = pToColor
            If pAlgorithmicColorRampPart2.ToColor.RGB = 255 Then
                pToColor = New RgbColor
                pToColor.RGB = RGB(252, 0, 0)
                pAlgorithmicColorRampPart2.ToColor = pToColor
            End If

            'Set Ramp of ColorRampPart1
            pMultiPartColorRamp.Ramp(0) = pAlgorithmicColorRampPart1
            pMultiPartColorRamp.Ramp(1) = pAlgorithmicColorRampPart2
            ' The size applies to the whole ramp and is split across the two parts when it is
            ' created.
            pMultiPartColorRamp.Size = nSize

            'Create the multi ramp set.
            pMultiPartColorRamp.CreateRamp((True))

            ' The ramp is only usable after CreateRamp has run, which happens just above.
            CreateMultiPartColorRamp = pMultiPartColorRamp

        Catch ex As Exception
            ' The error is shown to the user and the function returns Nothing.
            MsgBox("CreateMultiPartColorRamp: " & ex.Message)

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Opens the SQL lookup table on first use from the schema database under appPath and caches it
    ''' in the shared field. On failure it returns Nothing and tries again on the next call, since
    ''' nothing was cached.
    ''' </summary>
    Public Shared ReadOnly Property SQLQueryTable() As ITable
        Get
            Try
                ' After one successful open the same table object is reused, so a change of schema
                ' database location is not picked up.
                If m_sqlQueryStringTable Is Nothing Then
                    Dim lpFileName As String = appPath + apProgMgr.GetSchemaDatabaseLocation(ApConfig.configNodeName(""))
                    Dim lpWorkspaces As IWorkspace

                    ' The schema database is opened as an Access workspace, and the table is then
                    ' found in it by K_EPASQLSTRINGTABLE.
                    lpWorkspaces = apProgMgr.pUtils.OpenAccessWorkSpace(lpFileName, 0)
                    m_sqlQueryStringTable = apProgMgr.pUtils.OpenTable(lpWorkspaces, K_EPASQLSTRINGTABLE, Nothing)
                End If
                ' An exception in the open leaves the property returning Nothing, which
                ' GetSQLQuery then fails on and reports.
                Return m_sqlQueryStringTable
            Catch ex As System.Exception
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the QueryString of the first row whose QueryTag equals queryTag. It returns Nothing
    ''' when no row matches, when the value is null, or after an error, which is shown in a message
    ''' box.
    ''' </summary>
    Public Shared Function GetSQLQuery(ByVal sqlQueryTable As ITable, ByVal queryTag As String) As String
        Dim cursor As ICursor
        Dim row As IRow = Nothing
        Dim value As Object
        Dim colIndex As Long

        Try
            ' FindField gives -1 if the column is missing, and reading that index throws into the
            ' handler below.
            colIndex = sqlQueryTable.FindField(FN_QUERYSTRING)
            Dim qFilter As IQueryFilter = New QueryFilter
            ' Single quotes in the tag are doubled so the where clause stays valid; a tag a'b
            ' becomes QueryTag = 'a''b'.
            qFilter.WhereClause = "QueryTag = '" & Replace(queryTag, "'", "''") & "'"
            cursor = sqlQueryTable.Search(qFilter, False)
            ' Only the first matching row is used, so duplicate tags resolve to whichever row the
            ' cursor returns first.
            row = cursor.NextRow
            If (Not row Is Nothing) Then
                value = row.Value(colIndex)
                ' A null QueryString yields Nothing, the same as a missing tag.
                If Not IsDBNull(value) Then
                    Return CType(value, String)
                End If
            End If
        Catch ex As System.Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, "GetSQLQuery")
        Finally
            ' The cursor is released in Finally so the table is not held open after each lookup,
            ' even on error.
            If Not cursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Classifies the values of FieldName in ClassifyLayer into NumClasses classes. It builds a
    ''' histogram of values and frequencies, then runs the chosen classifier and returns its
    ''' ClassBreaks array.
    ''' </summary>
    Public Function GetIntervalBreaks(ByVal ClassifyLayer As ITable, ByVal FieldName As String, _
                                 ByVal NumClasses As Long, ByVal classmethod As String) As Double()
        Try
            Dim tableHistogram As ITableHistogram
            Dim histogram As IHistogram
            Dim pClassify As IClassifyGEN

            tableHistogram = New TableHistogram
            tableHistogram.Table = ClassifyLayer
            tableHistogram.Field = FieldName
            histogram = CType(tableHistogram, IHistogram)
            Dim values As Object, frequencies As Object
            histogram.GetHistogram(values, frequencies)

            'Classify the data using the specified classification method.
            '  First, create an instance of the requested classification class.
            Select Case classmethod
                ' Only these four method names are recognised. Any other name leaves pClassify as
                ' Nothing, Classify then throws, and the function shows a message and returns
                ' Nothing.
                Case "Natural Breaks (Jenks)"
                    pClassify = New NaturalBreaks
                Case "Equal Interval"
                    pClassify = New EqualInterval
                Case "Quantile"
                    pClassify = New Quantile
                Case "Geometrical Interval"
                    pClassify = New GeometricalInterval
            End Select

            '  Use the instantiated classification class to create class breaks.
            pClassify.Classify(values, frequencies, NumClasses)

            ' The returned array is what SetClassBreaksRendererWithClassification reads, with
            ' element 0 as the minimum break and each later element as a class upper bound.
            GetIntervalBreaks = pClassify.ClassBreaks

        Catch ex As System.Exception
            ' On failure the result is Nothing, so a caller that indexes the array will raise its
            ' own error next.
            MsgBox("GetIntervalBreaks: " & ex.Message)
        End Try
    End Function

End Class

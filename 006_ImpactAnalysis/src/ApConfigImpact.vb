' Holds the string constants shared by the impact-analysis code: the configuration file name, the
' keys for parameters and XML nodes, layer names and field names. It also has one constructor that
' forwards to the ApConfig base class. The class adds no state of its own. Its values matter only
' as exact strings that callers look up or write elsewhere. Several constants share the same
' value, so different names can point to the same entry. The constructor always passes XML_CONFIG
' as the configuration file, so every instance is tied to that one file name.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' use this class to store the contants that across ArcHydro controls.
''' </summary>
''' <history>
''' Jan 2006 create this class
''' </history>
Partial Public Class ApConfigImpact
    Inherits ApConfig

    '----------------------------CONFIG XMLs---------------------------
    Public Const XML_CONFIG As String = "ArcHydroTools.xml" 'configurations file 

    ''' <summary>
    ''' Public Const values are copied into each calling assembly when it is compiled. If you change
    ''' a value here, every project that uses it must be rebuilt, or it will keep the old string.
    ''' </summary>
    Public Const K_XMLPATH As String = "XMLPATH"

    ''---------------------------xml configurations-------------------------------
    Public Const K_ApCatName As String = "ImpactAnalysis"
    ''' <summary>
    ''' In compiled HTML help, "::/" separates the .chm file from the path inside it. A topic file
    ''' name is appended after this prefix to open a page in the ARCHYDRO_rtf folder of the help
    ''' file.
    ''' </summary>
    Public Const K_CHMHelpTopicPrefix As String = _
    "::/ARCHYDRO_rtf/"

    Public Const K_XMLCONFIG As String = "XMLCONFIG"
    Public Const K_RETURNMSG As String = "RETURNMSG" 'this is my scratch area
    ''' <summary>
    ''' K_GLOBALPARAMETERS and K_RELATIONSHIPNAME have the same value, "RelationshipName". A lookup
    ''' through either constant reaches the same entry, and writing through one overwrites the
    ''' other.
    ''' </summary>
    Public Const K_GLOBALPARAMETERS As String = "RelationshipName"
    Public Const K_RELATIONSHIPNAME As String = "RelationshipName"
    Public Const K_DateTime As String = "DateTime"  'parameters passed in
    ''' <summary>
    ''' K_FROMPROJECTIONTEXT further down has the same value, "FromProjectionFileName", so both
    ''' constants address one parameter.
    ''' </summary>
    Public Const K_FROMPROJECTIONFILENAME As String = "FromProjectionFileName"
    Public Const K_SNAPTOLERANCENUMCELLS As String = "SnapToleranceNumCells"
    Public Const K_SEARCHTOLERANCENUMCELLS As String = "SearchToleranceNumCells"
    Public Const K_LINEARREFSEARCHTOLERANCENUMCELLS As String = "LinearRefSearchToleranceNumCells"
    Public Const K_CLEANUPTHRESHOLDNUMCELLS As String = "CleanupThresholdNumCells"
    Public Const K_ForWS As String = "ForWS"
    Public Const K_WSMsg As String = "WSMsg"
    Public Const K_ApWebLayers As String = "ApWebLayers"

    Public Const K_LINEARREFNETWORKNAME As String = "LinearRefNetworkName"
    Public Const K_OUTPUTTYPE As String = "OutputType"
    Public Const K_EXPORTDIR As String = "ExportDir"
    Public Const K_REPORTTEMPLATE As String = "ReportTemplate"
    Public Const K_MAPTEMPLATELOCATION As String = "MapTemplateLocation"
    '------------------------------------------------
    'layer names
    '------------------------------------------------
    Public Const LN_POINT As String = "Point"
    Public Const LN_CUPOLYGON As String = "CUPolygon"
    Public Const LN_HUCEDGE As String = "HUCEdge"
    Public Const LN_HUCJUNCTION As String = "HUCJunction"
    Public Const LN_EXCLUDEPOLY As String = "ExcludePoly"
    Public Const LN_CATCHMENT As String = "Catchment"
    Public Const LN_ADJOINTCATCHMENT As String = "AdjointCatchment"
    Public Const LN_GLOBALWATERSHED As String = "GlobalWatershed"
    Public Const LN_STREAMGRID As String = "StreamGrid"
    Public Const LN_SNAPSTREAMGRID As String = "SnapStreamGrid"
    Public Const LN_GLOBALWATERSHEDPOINT As String = "GlobalWatershedPoint"
    Public Const LN_IMPACTTRACE As String = "ImpactTrace"
    Public Const LN_TRACEPATHTABLE As String = "TracePath"
    Public Const LN_CUIMPACTTRACE As String = "CUImpactTrace"
    Public Const LN_CUTRACEPATHTABLE As String = "CUTracePath"
    Public Const LN_TRACEPATHDETAILSTABLE As String = "TracePathDetails"
    Public Const LN_NETWORKPOLY As String = "NetworkPoly"
    Public Const LN_LINEARREFLAYER As String = "LinearRefLayer"
    Public Const LN_FLOWDIRGRID As String = "FlowDirGrid"
    ''' <summary>
    ''' The constant is named LN_RAWDEM, but the layer name it supplies is just "DEM".
    ''' </summary>
    Public Const LN_RAWDEM As String = "DEM"
    ''' <summary>
    ''' Unlike the other layer names, this value is all uppercase. Any exact-match comparison must
    ''' use it as written.
    ''' </summary>
    Public Const LN_REPORTLAYER As String = "REPORTLAYER"

    'field names
    Public Const FN_HYDROID As String = "HYDROID"
    Public Const FN_BOUNDARYID As String = "BOUNDARYID"
    Public Const FN_FEATUREID As String = "FEATUREID"
    Public Const FN_SEQUENCEID As String = "SEQUENCEID"
    Public Const FN_COMID As String = "COMID"
    Public Const FN_REACHCODE As String = "REACHCODE"
    Public Const FN_DISTANCE As String = "DISTANCE"
    Public Const FN_CUMDIST As String = "CUMDIST"
    Public Const FN_LENGTHKM As String = "LENGTHKM"
    Public Const FN_GNISNAME As String = "GNIS_NAME"
    Public Const FN_GNISID As String = "GNIS_ID"

    Public Const FN_IMPACTID As String = "IMPACTID"
    Public Const FN_DRAINID As String = "DRAINID"
    Public Const FN_NAME As String = "NAME"
    Public Const FN_DESCRIPTION As String = "DESCRIPTION"
    Public Const FN_GLOBALWSHD As String = "GLOBALWSHD"
    Public Const FN_RELATEDOIDS As String = "RELATEDOIDS"
    ''' <summary>
    ''' FN_NAME, FN_CUNAME and FN_HUCFIELD all resolve to "NAME". They refer to the same field name,
    ''' even though they are used for different layers.
    ''' </summary>
    Public Const FN_CUNAME As String = "NAME"
    Public Const FN_PROJECTMANAGER As String = "PROJECTMGR"
    Public Const FN_LINEARREFCODEFIELD As String = "LINEARREFCODE"
    Public Const FN_HUCFIELD As String = "NAME"
    Public Const FN_FROMFIELD As String = "FROMFIELD"
    Public Const FN_TOFIELD As String = "TOFIELD"
    Public Const FN_VALUEFIELD As String = "VALUEFIELD"
    ''' <summary>
    ''' Same value as FN_DESCRIPTION above, "DESCRIPTION".
    ''' </summary>
    Public Const FN_DESC As String = "DESCRIPTION"
    Public Const FN_EDITED As String = "EDITED"
    Public Const FN_MEASURE As String = "MEASURE"
    Public Const FN_LAT As String = "LATITUDE"
    Public Const FN_LON As String = "LONGITUDE"
    Public Const FN_WARNINGMSG As String = "WARNINGMSG"
    Public Const FN_HUCIDFIELD As String = "HUCID"
    ''' <summary>
    ''' Same value as FN_GLOBALWSHD, "GLOBALWSHD". Either constant names the same field.
    ''' </summary>
    Public Const FN_GLOBALWSH As String = "GLOBALWSHD"

    'fields in polygon feature
    Public Const FN_WSHDEXCLUDECODEFIELD As String = "EXCLUDECODE"
    ''' <summary>
    ''' FN_WSHDEXCLUDECODEFIELD and FN_EXCLUDECODEFIELD both resolve to "EXCLUDECODE".
    ''' </summary>
    Public Const FN_EXCLUDECODEFIELD As String = "EXCLUDECODE"
    Public Const FN_EXCLUDEREASONFIELD As String = "EXCLUDEREASON"

    'node names
    Public Const K_POINTPARAMS As String = "PointParams"
    Public Const K_WSHPARAMS As String = "WshParams"
    
    Public Const K_GENERATEREPORT As String = "GenerateReport"
    Public Const K_EXPORTDATA As String = "ExportData"
    Public Const K_ACTIVENODE As String = "ActiveNode"
    ''' <summary>
    ''' The key stored is "COMPMETHOD", without the WSH part of the constant name.
    ''' </summary>
    Public Const K_WSHCOMPMETHOD As String = "COMPMETHOD"
    ''' <summary>
    ''' The constant name is spelled CUSSTYPE, but the stored key is "CUSTTYPE". Any reader of the
    ''' data sees only the value.
    ''' </summary>
    Public Const K_CUSSTYPE As String = "CUSTTYPE"
    Public Const K_CUSTOPNAME As String = "CUSTOPNAME"
    Public Const K_CAPFIELDS As String = "CAPFIELDS"
    Public Const K_PROGMGR As String = "PROGMGR"
    Public Const K_MAP As String = "MAP"
    Public Const K_PFEATURE As String = "PFEATURE"
    Public Const K_FORMAT As String = "FORMAT"
    Public Const K_CONVERSION As String = "CONVERSION"
    Public Const K_APLAYER As String = "APLAYER"

    'These are in Macro Compute Tool rather than being case in the old Delineation tab (Merge, Redefine, change)
    'for compute watershed tab (Derive stream network for area of interest, Batch process Global Watershed Delineationg)
    Public Const K_GLOBALDELINEATION As String = "GlobalPointDelineation"
    Public Const K_FROMPROJECTIONTEXT As String = "FromProjectionFileName"
    Public Const K_SearchTolScale As String = "SearchTolScale"
    Public Const K_SearchTolScaleGeo As String = "SearchTolScaleGeo"
    Public Const K_IMAGE As String = "IMAGE"
    Public Const K_SORT As String = "SORT"
    Public Const K_ASCENDING As String = "ASCENDING"
    ''' <summary>
    ''' Short forms "ASC" and "DESC" sit next to the full words. A sort setting may therefore appear
    ''' in either spelling, and code that reads it must match the one actually written.
    ''' </summary>
    Public Const K_ASC As String = "ASC"
    Public Const K_DESCENDING As String = "DESCENDING"
    Public Const K_DESC1 As String = "DESC"
    Public Const K_PREFIX As String = "PREFIX"
    Public Const K_SUFFIX As String = "SUFFIX"
    Public Const K_ORDER As String = "ORDER"
    Public Const K_WHERECLAUSE As String = "WHERECLAUSE"
    Public Const K_SHOWHEADER As String = "SHOWHEADER"
    Public Const K_MAPTEMPLATE As String = "MAPTEMPLATE"
    Public Const K_MAPRESOLUTION As String = "MAPRESOLUTION"
    Public Const K_MAPEXTENT As String = "MAPEXTENT"
    Public Const K_QUERYDEF As String = "QUERYDEF"
    Public Const K_LINEARREFLAYERNAME As String = "LinearRefLayerName"

    Public Const K_MFEATURE As String = "MFEATURE"
    Public Const K_OFEATURE As String = "OFEATURE"
    Public Const K_POURWSh As String = "POURWSH"
    Public Const K_POURPNT As String = "POURPNT"
    Public Const K_LAT As String = "LAT"
    Public Const K_LON As String = "LON"
    Public Const K_LATNAD27 As String = "LATNAD27"
    Public Const K_LONNAD27 As String = "LONNAD27"
    Public Const K_LOID As String = "LOID"
    Public Const K_MOID As String = "MOID"
    Public Const K_PNTOID As String = "PNTOID"
    Public Const KR_WARNINGDEL As String = "WARNINGDEL"
    Public Const K_USEINDEXLAYER As String = "USEINDEXLAYER"

    Public Const K_NHDTRACE As String = "NHDTrace"
    Public Const K_DATAPATH As String = "DataPath"
    Public Const K_PROJECTMGR As String = "ProjectMgr"
    Public Const K_DISTANCEUNIT As String = "DistanceUnit"
    Public Const K_GLOBALDATAPATH As String = "GlobalDataPath"
    Public Const K_NETWORKNAME As String = "NetworkName"
    Public Const K_NHDNETWORK As String = "NHDNetwork"

    Public Const k_CUSTOMFUNCTIONNODE As String = "CustomFunctionNode"

    'arguments in temp xml file for Unregistered ArcHydro
    Public Const K_NETFEATURES As String = "NETFEATURES"
    Public Const K_INTERSECTPOINT As String = "INTERSECTPOINT"
    Public Const K_REACHCODE As String = "REACHCODE"
    Public Const K_INTERSECTMEASURE As String = "INTERSECTMEASURE"
    Public Const K_LOIDS As String = "LOIDS"
    Public Const K_GLOBALLAYERS As String = "GLOBALLAYERS"
    ''' <summary>
    ''' These two keys keep their mixed case, "nIntervals" and "lPointElev", unlike the uppercase
    ''' keys around them.
    ''' </summary>
    Public Const K_nINTERVALS As String = "nIntervals"
    Public Const K_lPOINTELEV As String = "lPointElev"
    Public Const K_HUCINDEXES As String = "HUCINDEXES"
    Public Const k_TRACEPATH As String = "TRACEPATH"
    Public Const K_FIELDLIST As String = "FIELDLIST"
    ''' <summary>
    ''' Unlike the keys around it, this value is readable text containing a space.
    ''' </summary>
    Public Const K_UNNAMEDSTREAM As String = "Unnamed stream"
    Public Const K_DISTTONETWORK As String = "DISTTONETWORK"
    Public Const K_CUTRACEPATHCURSOR As String = "CUTRACEPATHCURSOR"
    ''' <summary>
    ''' Every parameter is optional. A caller can write New ApConfigImpact() and get no application,
    ''' logging turned on, and the log header "ApN".
    ''' </summary>
    Public Sub New(Optional ByVal m_app As ESRI.ArcGIS.Framework.IApplication = Nothing, _
Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "ApN")
        ' In a VB constructor, MyBase.New must be the first statement. It passes the application,
        ' the fixed XML_CONFIG file name, the log flag, the log header and an empty string to
        ' ApConfig.
        MyBase.New(m_app, ApConfigImpact.XML_CONFIG, bCreateLog, LogFileHd, "")
        If Not m_app Is Nothing Then
            m_app = m_app
        End If
    End Sub

End Class

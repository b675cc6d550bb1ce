' Holds the hydrology add-in's shared names and helper routines on top of ApConfig: constants for
' layer, field, tool map and help names that other code uses to find datasets and columns, shared
' form references, and instance methods. Several methods drive ArcToolbox geoprocessing tools the
' same way: get the toolbox extension from the application, fetch a tool by name, fill its
' parameter array by position, validate, execute, check the first message, then reopen the output
' by name in a workspace. The other methods work on geometry and rasters directly: interior points
' of inward-buffered polygons, grid cell indices from map coordinates, searches of neighbouring
' cells whose raster identify text is numeric, a map algebra merge and in-memory joins. The class
' keeps no instance fields of its own, so its methods do not depend on each other's call order;
' the geoprocessing ones report failure through a ByRef message string and their return value.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
''' <summary>
''' Extends ApConfig with hydrology constants and helpers; each instance is built with the XML
''' configuration name below.
''' </summary>
Public Class ApConfigHydro
    Inherits ApConfig

#Region "Const"

    ''' <summary>
    ''' Configuration file name that the constructor always hands to the base class, so every
    ''' instance of this class uses the same file.
    ''' </summary>
    Public Const XML_CONFIG As String = "ArcHydroTools.xml"

    ''' <summary>
    ''' Category name string for the add-in, kept as one constant so every use spells it the same
    ''' way.
    ''' </summary>
    Public Const K_ApCatName As String = "ArcHydroNet"

    ''' <summary>
    ''' Prefix for topics inside a compiled HTML help file, using the "::/" form that addresses a
    ''' path within the help file; a topic file name is appended after the trailing slash.
    ''' </summary>
    Public Const K_CHMHelpTopicPrefix As String = "::/ARCHYDRO_rtf/"


    'Geoprocessing Tool MapIDs
    '5.0 Geoprocessing
    Public Const K_MapID_BurnStreamSlope As Integer = 182
    ''' <summary>
    ''' Integer map IDs for the geoprocessing tools, one per tool; each value must stay unique
    ''' within this list because a single number identifies one tool.
    ''' </summary>
    Public Const K_MapID_BasinLength As Integer = 178
    Public Const K_MapID_BasinLengthPoints As Integer = 177
    Public Const K_MapID_FlowDirectionWithSinks As Integer = 197  '5.0 '4.0
    Public Const K_MapID_AdjustFlowDirectionInLakes As Integer = 201  '5.0
    Public Const K_MapID_DepressionEvaluation As Integer = 198
    Public Const K_MapID_AssignStreamSlope As Integer = 184 '5.0 '4.0
    Public Const K_MapID_ExportToDSS As Integer = 166
    Public Const K_MapID_ImportFromDSS As Integer = 229
    Public Const K_MapID_FlowDirectionWithStreams As Integer = 230
    Public Const K_MapID_CombineStreamLinkAndStreamLink As Integer = 221
    Public Const K_MapID_DrainageLineFromStream As Integer = 206  '5.0 '4.0
    Public Const K_MapID_MainFlowPath As Integer = 210  '5.0 '4.0
    Public Const K_MapID_DelineateFromMultipleInletsandOutlets As Integer = 173  '5.0
    Public Const K_MapID_BatchWatershedDelineationforPolygons As Integer = 172  '5.0
    Public Const K_MapID_PopulateDrainAreaforDrainageLine As Integer = 209  '5.0 '4.0
    Public Const K_MapID_LevelDEM As Integer = 187  '5.0
    Public Const K_MapID_SinkEvaluation As Integer = 185  '5.0
    Public Const K_MapID_SinkPrescreening As Integer = 196  '5.0
    Public Const K_MapID_SinkSelection As Integer = 186  '5.0

    'Forms
    Public Const K_MapID_StreamSegmentationfromDrainageLine As Integer = 207
    ''' <summary>
    ''' Shared form references, one per dialog type, held at class level so every instance sees the
    ''' same form object; each starts as Nothing until some code assigns it.
    ''' </summary>
    Public Shared FRM_SINKLSELECTION As frmSinkSelection
    Public Shared FRM_SINKBURN As frmSinkBurn
    Public Shared FRM_PRESCREEN As frmSinkPreScreen
    Public Shared FRM_MAINFLOWPATH As frmMainFlowPath
    Public Shared FRM_DSSEXPORT As frmDSSExport
    Public Shared FRM_DSSIMPORT As frmDSSImport

    'Custom functions
    Public Const K_FNode_BasinLength As String = "BasinLength"


    '5.0 Geoprocessing
    Public Const K_CostGridPower As String = "CostGridPower"
    ''' <summary>
    ''' Layer and class names used to find or create datasets by name. Two constants may carry
    ''' different names yet give the same text, and the constant name is not always the same as its
    ''' value: LN_SINKBURNDEM holds "LevelDEM", so anything looked up through it uses that name.
    ''' </summary>
    Public Const LN_PROJECTAREA As String = "ProjectArea"
    Public Const LN_PROJECTPOINT As String = "ProjectPoint"
    Public Const LN_BATCHPOLYGON As String = "BatchPolygon"
    Public Const LN_DEM As String = "DEM"
    Public Const LN_FILLDEM As String = "FillDEM" '5.0
    Public Const LN_PREFILLDEM As String = "PreFillDEM"
    Public Const LN_SINK As String = "Sink" '5.0
    Public Const LN_SINKLINK As String = "SinkLink" '5.0
    Public Const LN_SINKWATERSHED As String = "SinkWatershed"  '5.0
    Public Const LN_RAWDEM As String = "RawDEM"
    Public Const LN_BASINLENGTHGRID As String = "BasinLengthGrid"  '5.0
    Public Const LN_SINKBURNDEM As String = "LevelDEM"
    Public Const LN_HYDRODEM As String = "HydroDEM" '4.0
    Public Const LN_FLOWDIRGRID As String = "FlowDirGrid"
    Public Const LN_FLOWDIRRAWGRID As String = "RawFlowDir" '5.0
    Public Const LN_FLOWDIRFILLGRID As String = "FillFlowDir" '5.0
    Public Const LN_FLOWDIRBOWLGRID As String = "BowlFlowDir" '5.0
    Public Const LN_FLOWACCGRID As String = "FlowAccGrid"
    Public Const LN_STREAMGRID As String = "StreamGrid"
    Public Const LN_LINKGRID As String = "LinkGrid" '5.0
    Public Const LN_STREAMLINKGRID As String = "StreamLink"
    Public Const LN_CATCHMENTGRID As String = "CatchmentGrid"
    Public Const LN_RIVER As String = "River" '5.0
    Public Const LN_HYDRORIVER As String = "HydroRiver" '5.0
    Public Const LN_HYDROLINKGRID As String = "HydroLinkGrid" '5.0
    Public Const LN_STRSLPFDR As String = "StrSlpFdr" '5.0
    Public Const LN_Profile As String = "Line2Profile"
    Public Const LN_ROUTE_MUSK_CUNGE As String = "Route_MuskingumCunge"
    Public Const LN_BASINHEADER As String = "BasinHeader"
    Public Const LN_CATCHMENT As String = "Catchment"
    Public Const LN_ADJOINTCATCHMENT As String = "AdjointCatchment"
    Public Const LN_SUBBASINPOINT As String = "SubbasinPoint"
    Public Const LN_SUBBASIN As String = "Subbasin"
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_DRAINAGELINE As String = "DrainageLine" '5.0
    Public Const LN_WATERSHED As String = "Watershed"
    Public Const LN_WATERSHEDPOINT As String = "WatershedPoint"
    Public Const LN_DRAINAGELINE3D As String = "DrainageLine3D"
    Public Const LN_STREAM As String = "Stream" '5.0
    Public Const LN_LAKE As String = "Lake" '5.0
    Public Const LN_EDITPOINTS As String = "EditPoints" '5.0
    Public Const LN_STRSLPDEM As String = "StrSlpDEM" '5.0
    Public Const LN_HYDRORIVERPOINTS As String = "HydroRiverPoints" '5.0
    Public Const LN_MAINFLOWPATH As String = "MainFlowPath"
    Public Const LN_NHDFLOWLINE As String = "NHDFlowline" '5.0
    Public Const LN_NHDFLOW As String = "NHDFlow" '5.0
    Public Const LN_CENTROID As String = "Centroid"
    Public Const LN_LOGESTFLOWPATH As String = "LongestFlowpath"
    Public Const LN_CENTROIDALLOGESTFLOWPATH As String = "CentroidalLongestFlowpath"
    Public Const LN_TEMPPOLYGRID As String = "TempPolyGrid" '5.0
    Public Const LN_TEMPPOINT As String = "TempPoint" '5.0
    Public Const LN_HISTORYTABLE As String = "HMSHISTORY"
    Public Const LN_CNGRID As String = "CNGrid"
    Public Const LN_RAINFALL2YR As String = "Rainfall2Yr"
    Public Const LN_RAINFALLDESIGN As String = "RainfallDesign"
    Public Const LN_SLOPE As String = "Slope"
    Public Const LN_HMSJUNCTION As String = "HMSJunction"
    Public Const LN_HMSNODE As String = "HMSNode"
    Public Const LN_HMSLINK As String = "HMSLink"
    Public Const LN_CNLOOKUP As String = "CNLookup"
    Public Const LN_SOILLUPOLY As String = "SoilLUPoly"
    Public Const LN_STYPE_LUSE_CN As String = "SoilLUCNGrid" '5.0
    Public Const LN_CNSTAT As String = "CNStat"
    Public Const LN_FLOW_BREAKPOINTS As String = "FlowBreakPoints" '5.0
    Public Const LN_BATCHPOINT As String = "BatchPoint" '5.0
    Public Const LN_POINTSOURCE As String = "PointSource"
    Public Const LN_OUTLETPOINT As String = "OutletPoint"
    Public Const LN_FLOWLENGTH As String = "FlowLength"
    Public Const LN_FLOWPATH As String = "FlowPath"
    Public Const LN_FLOWLSPLIT As String = "FlowSplit" '5.0
    Public Const LN_HRAP As String = "HRAP_Alb"
    Public Const LN_SHG As String = "SHG_Layer"
    Public Const LN_MODCLARKINTERSECT As String = "ModClarkIntersect"
    Public Const LN_SUBBASINPROJ As String = "SubbasinProj"
    Public Const LN_NEXRAD As String = "NexradPoly" '5.0
    Public Const LN_BASINLENGTHPOINT As String = "BasinLengthPoint" '5.0
    ''' <summary>
    ''' Same text as K_FNode_BasinLength, so changing one of the two does not change the other.
    ''' </summary>
    Public Const LN_BASINLENGTH As String = "BasinLength" '5.0
    Public Const LN_SINKPOLY As String = "SinkPoly" '5.0
    Public Const LN_SINKPOINT As String = "SinkPoint" '5.0
    Public Const LN_DEPRDRAINAGEPOLY As String = "DepressionDArea" '5.0
    Public Const LN_SINKDRAINAGEPOLY As String = "SinkDArea" '5.0
    Public Const LN_DEPRPOLY As String = "Depression" '5.0
    Public Const LN_DERANGEDPOLYGON As String = "DerangedPoly" '5.0
    Public Const LN_EXTERNALWALLPOLY As String = "ExtWallPoly" '5.0

    'layer field names
    Public Const FN_ISHEAD As String = "ISHEAD"
    ''' <summary>
    ''' Attribute field names. FN_DESC and FN_DESCRIPT both hold "DESCRIPTION", and FN_DRAINAREA and
    ''' FN_DRAINAGEAREA both hold "DRAINAREA", so either constant of a pair addresses the same
    ''' column.
    ''' </summary>
    Public Const FN_ISDONE As String = "ISDONE"
    Public Const FN_NAME As String = "NAME"
    Public Const FN_TYPE As String = "TYPE"
    Public Const FN_ELEMTYPE As String = "HYELEMTYPE"
    Public Const FN_DESC As String = "DESCRIPTION"
    Public Const FN_HYDROID As String = "HYDROID"
    Public Const FN_JUNCTIONID As String = "JUNCTIONID"
    Public Const FN_LINKTYPE As String = "LINKTYPE"
    Public Const FN_SCHEMAROLE As String = "SCHEMAROLE"
    Public Const FN_FROMNODEID As String = "FROMNODEID"
    Public Const FN_TONODEID As String = "TONODEID"
    Public Const FN_FROMELEV As String = "FROMELEV"
    Public Const FN_TOELEV As String = "TOELEV"
    Public Const FN_ELEVOLD As String = "ELEVOLD"
    Public Const FN_ELEVNEW As String = "ELEVNEW"
    Public Const FN_SRCTYPE As String = "SRCTYPE"
    Public Const FN_FEATUREID As String = "FEATUREID"
    Public Const FN_CANVASX As String = "CANVASX"
    Public Const FN_CANVASY As String = "CANVASY"
    Public Const FN_FROMCANVASX As String = "FROMCANVASX"
    Public Const FN_FROMCANVASY As String = "FROMCANVASY"
    Public Const FN_PROJECTID As String = "PROJECTID"
    Public Const FN_ISREMOVED As String = "ISREMOVED" '5.0
    Public Const FN_ISINTERACTIVE As String = "ISINTERACTIVE" '5.0
    Public Const FN_RIVERLENGTH As String = "RIVLEN" '5.0
    Public Const FN_LENGTHINMILE As String = "LENGTHMI" '5.0
    Public Const FN_ENDPOINTS_SLOPE As String = "SLP" '5.0
    Public Const FN_USELEVATION As String = "ELEVUP" '5.0
    Public Const FN_DSELEVATION As String = "ELEVDS" '5.0
    Public Const FN_ELEVATION As String = "ELEVATION" '5.0
    Public Const FN_GRIDID As String = "GRIDID"
    Public Const FN_DRAINID As String = "DRAINID" '5.0
    Public Const FN_NEXTDOWNID As String = "NEXTDOWNID" '5.0
    Public Const FN_FROMNODE As String = "FROM_NODE" '5.0
    Public Const FN_TONODE As String = "TO_NODE" '5.0
    Public Const FN_DRAINAREA As String = "DRAINAREA" '5.0
    Public Const FN_LENGTHDOWN As String = "LENGTHDOWN" '5.0
    Public Const FN_RANK As String = "RANK" '5.0
    Public Const FN_LONGESTFLOWLENGTH As String = "LONGESTFL" '5.0
    Public Const FN_CENTROIDALFLOWLENGTH As String = "CENTROIDALFL" '5.0
    Public Const FN_HYDROIDORG As String = "HIDORG" '5.0
    Public Const FN_HYDROIDNEW As String = "HIDNEW" '5.0
    Public Const FN_STATUS As String = "STATUS" '5.0
    Public Const FN_DATETIME As String = "DATETIME" '5.0
    Public Const FN_CN As String = "BASINCN" '5.0
    Public Const FN_SOILCODE As String = "SOILCODE" '5.0
    Public Const FN_LANDUSE_SOIL As String = "LUSOIL" '5.0
    Public Const FN_DOWNELEMID As String = "DOWNELEMID"
    Public Const FN_RAINFALL2YR As String = "RAIN2YR"
    Public Const FN_RAINFALLDESIGN As String = "RAINDESIGN"
    Public Const FN_BASINSLOPE As String = "BASINSLOPE"
    Public Const FN_CHANNELSHAPE As String = "CHNSHAPE"
    Public Const FN_CHANNELSHAPEMUSK As String = "CHNSHAPEMUSK"
    Public Const FN_CHANNELSHAPEKINE As String = "CHNSHAPEKINE"
    Public Const FN_CHANNELWIDTH As String = "CHNWIDTH"
    Public Const FN_CHANNELSLOPE As String = "CHNSDSLP"
    Public Const FN_CHANNELN As String = "CHNMANN"
    Public Const FN_BASINLAG As String = "BASINLAG"
    Public Const FN_LAGMETHOD As String = "LAGMETHOD"
    Public Const FN_TC As String = "TC" '5.0
    Public Const FN_PCTIMP As String = "PCTIMP"
    Public Const FN_INITABST As String = "INITABST"
    Public Const FN_LOSSMET As String = "LOSSMET"
    Public Const FN_TRANSMET As String = "TRANSMET"
    Public Const FN_BASEFLOWTYPE As String = "BASEMET"
    Public Const FN_LASTDATE As String = "LASTDATE"
    Public Const FN_LASTTIME As String = "LASTTIME"
    Public Const FN_VERSION As String = "VERSION"
    Public Const FN_ROUTEMET As String = "ROUTEMET"
    Public Const FN_LANDUSE As String = "LANDUSE"
    Public Const FN_PCTA As String = "PCTA"
    Public Const FN_PCTB As String = "PCTB"
    Public Const FN_PCTC As String = "PCTC"
    Public Const FN_PCTD As String = "PCTD"
    ''' <summary>
    ''' Single-letter field names, one for each of A, B, C and D, next to the matching PCTA to PCTD
    ''' percentage fields above.
    ''' </summary>
    Public Const FN_A As String = "A"
    Public Const FN_B As String = "B"
    Public Const FN_C As String = "C"
    Public Const FN_D As String = "D"
    Public Const FN_VALUE As String = "LUVALUE"
    Public Const FN_CUM_AREA As String = "CUMAREA" '5.0
    Public Const FN_PCT_AREA As String = "PCTAREA" '5.0
    Public Const FN_SHEET_SLOPE As String = "SHSLP" '5.0
    Public Const FN_CONSHEET_SLOPE As String = "CONSHSLP" '5.0
    Public Const FN_CHANNEL_SLOPE As String = "CHSLP" '5.0
    Public Const FN_SHEET_LENGTH As String = "SHLENGTH" '5.0
    Public Const FN_CONSHEET_LENGTH As String = "CONSHLENGTH" '5.0
    Public Const FN_CHANNEL_LENGTH As String = "CHLENGTH" '5.0
    Public Const FN_BATCHDONE As String = "BATCHDONE"
    Public Const FN_SNAPON As String = "SNAPON" '5.0
    Public Const FN_DEF_TRANS As String = "DEFTRANSMET"
    Public Const FN_DEF_LOSS As String = "DEFLOSSMET"
    Public Const FN_DEF_BASEFLOW As String = "DEFBFLOWTYPE"
    Public Const FN_DEF_ROUTE As String = "DEFROUTEMET"
    Public Const FN_PROJ_UNIT As String = "PROJUNIT"
    Public Const FN_CELLX As String = "CELL_X" '5.0 
    Public Const FN_CELLY As String = "CELL_Y" '5.0
    Public Const FN_HRAPX As String = "HRAP_X" '5.0
    Public Const FN_HRAPY As String = "HRAP_Y" '5.0
    Public Const FN_CELLID As String = "CELL_ID" '5.0
    Public Const FN_CELLAREA As String = "CELL_AREA" '5.0
    Public Const FN_WSHSHGID As String = "WSHSHGID" '5.0
    Public Const FN_MODAREA As String = "MOD_AREA" '5.0
    Public Const FN_FLOWLENGTH As String = "FLOWLENGTH" '5.0
    ''' <summary>
    ''' Column names "VALUE" and "MEAN", as used in raster attribute and zonal statistics tables.
    ''' </summary>
    Public Const FN_GRIDVALUE As String = "VALUE" '5.0
    Public Const FN_GRIDMEAN As String = "MEAN" '5.0
    Public Const FN_ONRIVER As String = "ONRIVER" '5.0
    Public Const FN_DESCRIPT As String = "DESCRIPTION" '5.0
    Public Const FN_FILLDEPTH As String = "FILLDEPTH" '5.0
    Public Const FN_FILLAREA As String = "FILLAREA" '5.0
    Public Const FN_FILLVOLUME As String = "FILLVOLUME" '5.0
    Public Const FN_DRAINAGEAREA As String = "DRAINAREA" '5.0
    Public Const FN_ISSINK As String = "ISSINK" '5.0
    Public Const FN_BOTTOMELEV As String = "BOTTOMELEV" '5.0
    Public Const FN_FILLELEV As String = "FILLELEV" '5.0
    Public Const FN_LEVELELEV As String = "LEVELELEV" '5.0
    Public Const FN_SINKID As String = "SINKID" '5.0
    Public Const FN_DEPRID As String = "DEPRID" '5.0
    Public Const FN_LINKID As String = "LINKID" '5.0
    Public Const FN_COMID As String = "COMID" '5.0
    Public Const FN_GRIDCODE As String = "GRID_CODE" '5.0
    Public Const FN_FROMCOMID As String = "FROMCOMID" '5.0
    Public Const FN_TOCOMID As String = "TOCOMID" '5.0

    ''' <summary>
    ''' Held as the whole number 1609, so a length divided by it counts exactly 1609 m per mile; for
    ''' example 3218 m gives exactly 2.
    ''' </summary>
    Public Const K_METERSINMILE As Integer = 1609   '5.0

    ''' <summary>
    ''' Integer status codes so they can be stored in and compared with integer fields; Failed is
    ''' negative, so a test of greater than zero matches only Done.
    ''' </summary>
    Public Enum IsDone As Integer
        NotDone = 0
        Done = 1
        Failed = -1
    End Enum

    ''' <summary>
    ''' Point source kinds as integers: 0 marks an outlet and 1 an inlet.
    ''' </summary>
    Public Enum SrcType As Integer
        Outlet = 0
        Inlet = 1
    End Enum

    '5.0 Add New Fields from DSS_TS  and some new fields
    Public Const K_SNAPTOLERANCENUMCELLS As String = "SnapToleranceNumCells"

    ''' <summary>
    ''' Key name for delineation from several inlets and outlets, placed next to the snap tolerance
    ''' key above.
    ''' </summary>
    Public Const K_DELINEATEFROMMULTIPLEINLETSOUTLETS As String = "DelineatefromMultipleInletsOutlets"

    '4.0 fields for time series
    Public Const FN_OBJECTID As String = "OBJECTID"
    ''' <summary>
    ''' Time series field names. The six A_PART to F_PART fields each hold one part of the
    ''' catalogued path that FN_PATHNAME holds as a whole.
    ''' </summary>
    Public Const FN_TSTYPEID As String = "TSTYPEID"
    Public Const FN_TSDATETIME As String = "TSDATETIME"
    Public Const FN_TSVALUE As String = "TSVALUE"
    Public Const FN_HYDROCODE As String = "HYDROCODE"
    Public Const FN_PIXELID As String = "PIXELID"
    Public Const FN_TSDATETIMEDBL As String = "TSDATETIME_DBL"
    Public Const FN_DSSTSID As String = "DSSTSID"
    Public Const FN_PATHNAME As String = "PATHNAME"
    Public Const FN_DSSFILE As String = "DSSFILE"
    Public Const FN_A_PART As String = "A_PART"
    Public Const FN_B_PART As String = "B_PART"
    Public Const FN_C_PART As String = "C_PART"
    Public Const FN_D_PART As String = "D_PART"
    Public Const FN_E_PART As String = "E_PART"
    Public Const FN_F_PART As String = "F_PART"
    Public Const FN_SUNITS As String = "SUNITS"
    Public Const FN_STYPE As String = "STYPE"
    Public Const FN_SDTYPE As String = "SDTYPE"
    Public Const FN_SBTIME As String = "SBTIME"
    Public Const FN_FEATURECOD As String = "FEATURECOD"
    Public Const FN_VARIABLE As String = "VARIABLE"
    Public Const FN_UNITS As String = "UNITS"
    Public Const FN_ISREGULAR As String = "ISREGULAR"
    Public Const FN_TSINTERVAL As String = "TSINTERVAL"
    Public Const FN_DATATYPE As String = "DATATYPE"
    Public Const FN_ORIGIN As String = "ORIGIN"


    ' Poject class name
    Public Const LN_DSSTSCATALOG As String = "DSSTSCATALOG"
    ''' <summary>
    ''' Table and layer names for the time series catalogue, type information, values table and
    ''' layer.
    ''' </summary>
    Public Const LN_TSTYPEINFO As String = "TSTYPEINFO"
    Public Const LN_TIMESERIES As String = "TSTABLE"
    Public Const LN_TSLAYER As String = "TSLAYER"
#End Region


    ''' <summary>
    ''' All three arguments are optional, so the class can be built without an application; the log
    ''' file header defaults to "ApN" and no log is created unless bCreateLog is True.
    ''' </summary>
    Public Sub New(Optional ByVal m_app As IApplication = Nothing, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "ApN")
        ' Must be the first statement: it passes XML_CONFIG as the configuration file and an empty
        ' string as the last base argument before any other setup runs.
        MyBase.New(m_app, XML_CONFIG, bCreateLog, LogFileHd, "")
        If (m_app IsNot Nothing) Then
            m_app = m_app
        End If
    End Sub

    ''' <summary>
    ''' Reads the minimum and maximum of one numeric field over every feature in the class and
    ''' returns them through the ByRef arguments. On any exception, such as a missing field name,
    ''' the exception is caught and the caller's own fieldMin and fieldMax values are left as they
    ''' were, so callers should set them beforehand to values they can recognise.
    ''' </summary>
    Public Sub GetNumericFieldMinMax(ByVal featureClass As IFeatureClass, ByVal fieldName As String, ByRef fieldMin As Double, ByRef fieldMax As Double)
        Dim pStatsCursor As ICursor = Nothing
        Try
            ' DataStatistics reads every row from the cursor it is given, so the cursor has to be
            ' set before Statistics is read.
            Dim dataStats As IDataStatistics = New DataStatistics()
            ' A Nothing filter selects all features, and True asks for a recycling cursor, which
            ' is enough because the statistics object only reads each row once.
            pStatsCursor = featureClass.Search(Nothing, True)
            dataStats.Cursor = pStatsCursor
            dataStats.Field = fieldName
            dataStats.SimpleStats = True
            ' SimpleStats was set to True above, which is what supplies Minimum and Maximum here.
            Dim statsResult As IStatisticsResults = dataStats.Statistics

            fieldMin = statsResult.Minimum
            fieldMax = statsResult.Maximum
        Catch exp As Exception
        Finally
            ' The COM cursor is released in Finally so that it is freed whether the statistics
            ' succeed or throw.
            If pStatsCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStatsCursor)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns a point inside the polygon after it is shrunk by buffDist. It tries the centroid
    ''' first, then the nearest point on the shrunk outline, then the label point. Any exception is
    ''' caught and leaves the return value at its default Nothing, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Function GetCentroidWithinPoly(ByVal polyFeature As IFeature, ByVal buffDist As Double) As IPoint
        Try
            Dim bPartWholePointOK As Boolean
            ' ShapeCopy is used so that the buffer works on a copy and the feature's stored
            ' geometry stays unchanged.
            Dim pTopologicalOperator As ITopologicalOperator = polyFeature.ShapeCopy
            ' The distance is negated so that a positive buffDist shrinks the shape inward; for
            ' example buffDist 5 pulls every edge 5 map units toward the inside, and 0 leaves the
            ' outline as it is.
            Dim pGeom As IGeometry = pTopologicalOperator.Buffer(-buffDist)
            Dim pArea As IArea = pGeom
            Dim pPointGeom As IPoint = pArea.Centroid
            Dim pRelationalOperator As IRelationalOperator = pGeom
            ' A centroid can fall outside a concave or ring-shaped polygon, for example inside a
            ' crescent, so containment is tested before the centroid is accepted.
            If Not pRelationalOperator.Contains(pPointGeom) Then
                Dim pCurve As ICurve = pGeom
                Dim pMakePathGeom As IPoint = New Point()
                Dim distanceAlongCurve As Double
                Dim distanceFromCurve As Double
                Dim bRightSide As Boolean
                'find the closest point along the polycurve geometry from the input from pPointGeom
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointGeom, bPartWholePointOK, pMakePathGeom, distanceAlongCurve, distanceFromCurve, bRightSide)
                ' The query fills pMakePathGeom with the point on the shrunk outline nearest the
                ' centroid; the distance and side outputs are not used.
                pPointGeom = pMakePathGeom
                'if the close point is still outside, get the label point (a point inside the polygon layer)
                pRelationalOperator = pGeom
                If Not pRelationalOperator.Contains(pPointGeom) Then
                    ' The label point of the area is the final fallback, used when the outline
                    ' point also fails the Contains test.
                    pPointGeom = pArea.LabelPoint
                End If
            End If
            ' The result comes from the shrunk geometry, not the original polygon, so for a
            ' positive buffDist it lies at least about that distance from the original edge.
            GetCentroidWithinPoly = pPointGeom
        Catch exp As Exception
        End Try
    End Function

    ''' <summary>
    ''' Runs the Dissolve tool on sInputName in pWSTemp, writes sdissolveName in the same workspace
    ''' grouped by dissolveField, and returns a new layer on the output class. On failure the return
    ''' value is Nothing and sMsg may carry the first tool message.
    ''' </summary>
    Public Function DissolveFeaturesGP(ByVal pApp As IApplication, ByVal sInputName As String, ByVal sdissolveName As String, ByVal pWSTemp As IWorkspace, ByVal dissolveField As String, ByRef sMsg As String) As IFeatureLayer
        ' Unstructured error handling: any runtime error jumps to L0, which leaves the function
        ' without setting a result, so the return value is Nothing.
        On Error GoTo L0

        Dim lCnt As Long = 0
        sMsg = ""

        Dim pUID As New UID
        ' The ArcToolbox extension is found by its ProgID; every geoprocessing method in this
        ' class starts from it to get the toolbox and then the tool.
        pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

        lCnt = 1

        Dim pAToolBoxExt As IArcToolboxExtension
        pAToolBoxExt = pApp.FindExtensionByCLSID(pUID)

        lCnt = 2

        Dim pAtbx As IArcToolbox
        pAtbx = pAToolBoxExt.ArcToolbox

        lCnt = 3

        Dim pTool As IGPTool
        ' Tools are fetched by their toolbox name string; the parameters below are then filled by
        ' position, so their order must match this tool's parameter list: input, output, then
        ' dissolve field.
        pTool = pAtbx.GetToolbyNameString("Dissolve_management")

        lCnt = 4

        Dim pGPParams As IArray
        pGPParams = pTool.ParameterInfo
        'load the parameter values
        Dim pGPParam As IGPParameter
        pGPParam = pGPParams.Element(0) 'InputLayer
        Dim pGpEdit As IGPParameterEdit
        pGpEdit = pGPParam
        Dim pGPDateType As IGPDataType
        pGPDateType = pGPParam.DataType
        Dim pGPValue1 As IGPValue
        ' The input path is the workspace path, a backslash and the class name; for a workspace
        ' path W and input name N this gives W\N.
        Dim sInput As String = pWSTemp.PathName + "\" + sInputName
        pGpEdit.Value = pGPDateType.CreateValue(sInput)

        pGPParam = pGPParams.Element(1)
        pGpEdit = pGPParam
        pGPDateType = pGPParam.DataType
        ' The output is placed in the same workspace as the input, and it is reopened there by
        ' name after execution.
        pGPValue1 = pGPDateType.CreateValue(pWSTemp.PathName + "\" + sdissolveName)
        pGpEdit.Value = pGPValue1

        pGPParam = pGPParams.Element(2)
        pGpEdit = pGPParam
        pGPDateType = pGPParam.DataType
        ' A single field name string; the tool's data type turns it into the dissolve field value.
        pGPValue1 = pGPDateType.CreateValue(dissolveField)
        pGpEdit.Value = pGPValue1

        lCnt = 5

        Dim pVariantArray As IGPMessages
        ' Only the first validation message is checked; a non-zero ErrorCode on it stops the
        ' method before execution with sMsg set and the return value left at Nothing.
        pVariantArray = pTool.Validate(pGPParams, True, Nothing)
        Dim pGPMessage As IGPMessage
        pGPMessage = pVariantArray.GetMessage(0)
        If (pGPMessage IsNot Nothing) Then
            If (pGPMessage.ErrorCode <> 0) Then
                sMsg = "Could not dissolve the Polygon: " + pGPMessage.Description + "."
                Exit Function
            End If
        End If
        lCnt = 6
        ' Execute reuses the validation message object, so the messages read next are the ones
        ' written by the run.
        pTool.Execute(pGPParams, Nothing, Nothing, pVariantArray)

        lCnt = 7

        ' An error in the first run message fills sMsg; the method then carries on to open the
        ' output dataset.
        pGPMessage = pVariantArray.GetMessage(0)
        If (pGPMessage IsNot Nothing) Then
            If (pGPMessage.ErrorCode <> 0) Then
                sMsg = "Could not dissolve the Polygon: " + pGPMessage.Description + "."
            End If
        End If

        lCnt = 8

        Dim pGPUtils As ApFramework9.ApUtilsGen
        Dim pGeoDataset As IGeoDataset
        pGPUtils = New ApFramework9.ApUtilsGen()
        ' The output is located by its bare name and feature class type inside pWSTemp, not by the
        ' full path built for the tool.
        pGeoDataset = pGPUtils.GetDatasetByName(0, "", "", sdissolveName, esriDatasetType.esriDTFeatureClass, pWSTemp)

        ' A new FeatureLayer is made to hold the dissolved class; it is not added to any map here.
        DissolveFeaturesGP = New FeatureLayer()
        DissolveFeaturesGP.FeatureClass = CType(pGeoDataset, IFeatureClass)
        Exit Function

' Landing point for On Error: the function ends with whatever return value and sMsg were set
' before the error.
L0:
        Exit Function
    End Function


    ''' <summary>
    ''' Runs Zonal Statistics on a zone raster and zone field against a value raster, writes
    ''' sOutputRasterName into pWSTemp and returns that raster as a geodataset. sStatsType and
    ''' sNoDataValue are passed through as the tool's statistic type and NoData option strings. Any
    ''' validation, execution or lookup failure returns Nothing with sMsg set.
    ''' </summary>
    Public Function ZonalStatisticsGP(ByVal papp As IApplication, ByVal sZoneRasterName As String, ByVal sValueName As String, ByVal sValueRasterName As String, ByVal sOutputRasterName As String, ByVal sStatsType As String, ByVal sNoDataValue As String, ByVal pWSTemp As IWorkspace, ByRef sMsg As String) As IGeoDataset   ' to get Min element for depression

        ' Unlike the dissolve method this uses structured handling: an exception always sets the
        ' generic message and returns Nothing.
        Try
            Dim lCnt As Long = 0

            sMsg = ""
            Dim pUID As New UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            lCnt = 1

            Dim pAToolBoxExt As IArcToolboxExtension
            pAToolBoxExt = papp.FindExtensionByCLSID(pUID)

            lCnt = 2

            Dim pAtbx As IArcToolbox
            pAtbx = pAToolBoxExt.ArcToolbox

            lCnt = 3

            Dim pTool As IGPTool
            ' The Spatial Analyst zonal statistics tool; its six parameters are filled below by
            ' position, from 0 to 5.
            pTool = pAtbx.GetToolbyNameString("ZonalStatistics_sa")

            lCnt = 4

            ' The zone and value raster names are passed exactly as given, so they must be names
            ' or paths the tool can resolve; only the output is turned into a full workspace path.
            Dim pGPParams As IArray = pTool.ParameterInfo
            'load the parameter values

            'zone_raster
            Dim pGPParam As IGPParameter = pGPParams.Element(0)
            Dim pGpEdit As IGPParameterEdit = pGPParam
            Dim pGPDateType As IGPDataType = pGPParam.DataType
            Dim pGPValue1 As IGPValue = pGPDateType.CreateValue(sZoneRasterName)
            pGpEdit.Value = pGPValue1

            'zone_field
            pGPParam = pGPParams.Element(1)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            pGPValue1 = pGPDateType.CreateValue(sValueName)
            pGpEdit.Value = pGPValue1

            'in_value_raster
            pGPParam = pGPParams.Element(2)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            pGPValue1 = pGPDateType.CreateValue(sValueRasterName)
            pGpEdit.Value = pGPValue1

            'out_raster
            pGPParam = pGPParams.Element(3)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            ' The output path is the workspace path, a backslash and the output name, and the same
            ' name is used below to reopen the result.
            pGPValue1 = pGPDateType.CreateValue(pWSTemp.PathName & "\" & sOutputRasterName)
            pGpEdit.Value = pGPValue1

            'statistic_type
            pGPParam = pGPParams.Element(4)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            pGPValue1 = pGPDateType.CreateValue(sStatsType)
            pGpEdit.Value = pGPValue1

            'ignore feature holes in shape zones (ignore_nodata)
            pGPParam = pGPParams.Element(5)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            ' The sixth parameter controls whether NoData cells are ignored; the caller's string
            ' is used as given.
            pGPValue1 = pGPDateType.CreateValue(sNoDataValue)
            pGpEdit.Value = pGPValue1

            lCnt = 5

            ' Validation failure stops the method before the tool runs, leaving the result Nothing
            ' and sMsg holding the tool's first message.
            Dim pVariantArray As IGPMessages = pTool.Validate(pGPParams, True, Nothing)
            Dim pGPMessage As IGPMessage = pVariantArray.GetMessage(0)
            If (pGPMessage IsNot Nothing) Then
                If (pGPMessage.ErrorCode <> 0) Then
                    sMsg = "Could not perform Zonal Statistics: " + pGPMessage.Description + "."
                    Exit Function
                End If
            End If
            lCnt = 6
            ' After the run, a non-zero first message also ends the method with Nothing, so a
            ' returned dataset means both checks passed.
            pTool.Execute(pGPParams, Nothing, Nothing, pVariantArray)

            lCnt = 7

            ' Only message 0 is read; later warnings or errors in the collection are not looked
            ' at.
            pGPMessage = pVariantArray.GetMessage(0)
            If (pGPMessage IsNot Nothing) Then
                If (pGPMessage.ErrorCode <> 0) Then
                    sMsg = "Could not perform Zonal Statistics: " + pGPMessage.Description + "."
                    Exit Function
                End If
            End If

            lCnt = 8

            Dim pGPUtils As New ApFramework9.ApUtilsGen()
            ' The raster is reopened from pWSTemp by its bare name as a raster dataset.
            Dim pGeoDataset As IGeoDataset = pGPUtils.GetDatasetByName(0, "", "", sOutputRasterName, esriDatasetType.esriDTRasterDataset, pWSTemp)

            ZonalStatisticsGP = CType(pGeoDataset, IGeoDataset)
            Exit Function
        Catch exp As Exception
            ' Replaces any message set earlier with a generic one that has no tool detail.
            sMsg = "Could not perform Zonal Statistics."
            ZonalStatisticsGP = Nothing
            Exit Function
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Runs Zonal Fill with a zone raster and a value raster, writes sOutputRasterName into pWSTemp
    ''' and returns it. The flow, message checks and failure results follow the zonal statistics
    ''' method, with three parameters instead of six.
    ''' </summary>
    Public Function ZonalFillGP(ByVal papp As IApplication, ByVal sZoneRasterName As String, ByVal sValueRasterName As String, ByVal sOutputRasterName As String, ByVal pWSTemp As IWorkspace, ByRef sMsg As String) As IGeoDataset   ' to get Min element for depression

        Try

            Dim lCnt As Long = 0

            sMsg = ""
            Dim pUID As New UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            lCnt = 1

            Dim pAToolBoxExt As IArcToolboxExtension
            pAToolBoxExt = papp.FindExtensionByCLSID(pUID)

            lCnt = 2

            Dim pAtbx As IArcToolbox
            pAtbx = pAToolBoxExt.ArcToolbox

            lCnt = 3

            Dim pTool As IGPTool
            ' Tool parameters by position: 0 zone raster, 1 value raster, 2 output path.
            pTool = pAtbx.GetToolbyNameString("ZonalFill_sa")

            lCnt = 4

            Dim pGPParams As IArray = pTool.ParameterInfo
            'load the parameter values

            'zone_raster
            Dim pGPParam As IGPParameter = pGPParams.Element(0)
            Dim pGpEdit As IGPParameterEdit = pGPParam
            Dim pGPDateType As IGPDataType = pGPParam.DataType
            Dim pGPValue1 As IGPValue = pGPDateType.CreateValue(sZoneRasterName)
            pGpEdit.Value = pGPValue1

            'in_value_raster
            pGPParam = pGPParams.Element(1)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            pGPValue1 = pGPDateType.CreateValue(sValueRasterName)
            pGpEdit.Value = pGPValue1

            'out_raster
            pGPParam = pGPParams.Element(2)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            ' The output path is the workspace path, a backslash and the output name; the bare
            ' name is reused for the lookup after the run.
            pGPValue1 = pGPDateType.CreateValue(pWSTemp.PathName & "\" & sOutputRasterName)
            pGpEdit.Value = pGPValue1

            lCnt = 5

            ' Validation and run messages share one object; only the first entry is checked each
            ' time.
            Dim pVariantArray As IGPMessages = pTool.Validate(pGPParams, True, Nothing)

            Dim pGPMessage As IGPMessage = pVariantArray.GetMessage(0)
            If (pGPMessage IsNot Nothing) Then
                If (pGPMessage.ErrorCode <> 0) Then
                    sMsg = "Could not perform Zonal Fill: " + pGPMessage.Description + "."
                    Exit Function
                End If
            End If

            lCnt = 6
            ' After execution, an error code on the first message returns Nothing with the tool's
            ' description in sMsg.
            pTool.Execute(pGPParams, Nothing, Nothing, pVariantArray)

            lCnt = 7
            pGPMessage = pVariantArray.GetMessage(0)
            If (pGPMessage IsNot Nothing) Then
                If (pGPMessage.ErrorCode <> 0) Then
                    sMsg = "Could not perform Zonal Fill: " + pGPMessage.Description + "."
                    Exit Function
                End If
            End If

            lCnt = 8

            Dim pGPUtils As New ApFramework9.ApUtilsGen()
            ' The result is reopened as a raster dataset by its bare name inside pWSTemp.
            Dim pGeoDataset As IGeoDataset = pGPUtils.GetDatasetByName(0, "", "", sOutputRasterName, esriDatasetType.esriDTRasterDataset, pWSTemp)

            Return CType(pGeoDataset, IGeoDataset)
        Catch exp As Exception
            ' Any exception yields this generic message and a Nothing result.
            sMsg = "Could not perform Zonal Fill."
            ZonalFillGP = Nothing
            Exit Function
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the value attribute table of a raster by running a one-line map algebra expression
    ''' through the multi-output map algebra tool. Returns True only when validation, execution and
    ''' both message checks succeed; otherwise False with sMsg set.
    ''' </summary>
    Public Function BuildVATGP(ByVal papp As IApplication, ByVal sRasterName As String, ByRef sMsg As String) As Boolean

        Try
            Dim lCnt As Long = 0
            sMsg = ""
            Dim pUID As New UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            lCnt = 1

            Dim pAToolBoxExt As IArcToolboxExtension
            pAToolBoxExt = papp.FindExtensionByCLSID(pUID)

            lCnt = 2

            Dim pAtbx As IArcToolbox
            pAtbx = pAToolBoxExt.ArcToolbox

            lCnt = 3

            Dim pTool As IGPTool
            ' The tool takes a single expression parameter, so the whole command goes into
            ' parameter 0.
            pTool = pAtbx.GetToolbyNameString("MultiOutputMapAlgebra_sa")

            lCnt = 4

            Dim pGPParams As IArray
            pGPParams = pTool.ParameterInfo
            'load the parameter values

            'expression
            Dim pGPParam As IGPParameter = pGPParams.Element(0)
            Dim pGpEdit As IGPParameterEdit = pGPParam
            Dim pGPDateType As IGPDataType = pGPParam.DataType
            ' The raster name is placed between the command and its option; for a raster named fdr
            ' the expression is "BuildVat fdr REBUILD_STA".
            Dim pGPValue1 As IGPValue = pGPDateType.CreateValue("BuildVat " + sRasterName + " REBUILD_STA")
            pGpEdit.Value = pGPValue1

            lCnt = 5

            ' A validation error returns False at once, before execution.
            Dim pVariantArray As IGPMessages = pTool.Validate(pGPParams, True, Nothing)
            Dim pGPMessage As IGPMessage = pVariantArray.GetMessage(0)
            If (pGPMessage IsNot Nothing) Then
                If (pGPMessage.ErrorCode <> 0) Then
                    sMsg = "Could not BuildVAT: " + pGPMessage.Description + "."
                    Return False
                End If
            End If
            lCnt = 6
            pTool.Execute(pGPParams, Nothing, Nothing, pVariantArray)

            lCnt = 7

            ' The first execution message decides the result: a non-zero error code gives False.
            pGPMessage = pVariantArray.GetMessage(0)
            If (pGPMessage IsNot Nothing) Then
                If (pGPMessage.ErrorCode <> 0) Then
                    sMsg = "Could not perform BuildVAT: " + pGPMessage.Description + "."
                    BuildVATGP = False
                    Exit Function
                End If
            End If

            lCnt = 8
            ' True is set only after both checks, so reaching this line means the tool ran and
            ' reported no error on its first message.
            BuildVATGP = True
            Exit Function
        Catch exp As Exception
            ' Any exception gives False with a generic message.
            sMsg = "Could not perform BuildVAT."
            BuildVATGP = False
            Exit Function
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Appends the features of sSourceFCName into sTargetFCName with the NO_TEST schema option,
    ''' then returns a new layer on the target class found by sTargetBaseName in pWS. sTargetFCName
    ''' goes to the tool and sTargetBaseName is used for the lookup, so the two must refer to the
    ''' same class. Failure returns Nothing with sMsg set.
    ''' </summary>
    Public Function AppendFeaturesGP(ByVal papp As IApplication, ByVal sSourceFCName As String, ByVal sTargetFCName As String, ByVal sTargetBaseName As String, ByVal pWS As IWorkspace, ByRef sMsg As String) As IFeatureLayer

        Try

            Dim lCnt As Long = 0
            sMsg = ""
            Dim pUID As New UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            lCnt = 1

            Dim pAToolBoxExt As IArcToolboxExtension
            pAToolBoxExt = papp.FindExtensionByCLSID(pUID)

            lCnt = 2

            Dim pAtbx As IArcToolbox
            pAtbx = pAToolBoxExt.ArcToolbox

            lCnt = 3

            Dim pTool As IGPTool
            ' Parameters by position: 0 input, 1 target, 2 schema type.
            pTool = pAtbx.GetToolbyNameString("Append_management")

            lCnt = 4

            Dim pGPParams As IArray
            pGPParams = pTool.ParameterInfo
            'load the parameter values

            Dim pGPParam As IGPParameter = pGPParams.Element(0)
            Dim pGpEdit As IGPParameterEdit = pGPParam
            Dim pGPDateType As IGPDataType = pGPParam.DataType

            ' Source and target names are handed to the tool as given, with no workspace path
            ' added.
            Dim pGPValue1 As IGPValue = pGPDateType.CreateValue(sSourceFCName)
            pGpEdit.Value = pGPValue1

            pGPParam = pGPParams.Element(1)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType

            pGPValue1 = pGPDateType.CreateValue(sTargetFCName)
            pGpEdit.Value = pGPValue1

            pGPParam = pGPParams.Element(2)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType

            ' NO_TEST lets the tool append without first checking that the source and target
            ' schemas match.
            pGPValue1 = pGPDateType.CreateValue("NO_TEST")
            pGpEdit.Value = pGPValue1

            lCnt = 5

            Dim pVariantArray As IGPMessages
            ' A validation error on the first message ends the method with Nothing and the tool's
            ' description in sMsg.
            pVariantArray = pTool.Validate(pGPParams, True, Nothing)
            Dim pGPMessage As IGPMessage
            pGPMessage = pVariantArray.GetMessage(0)
            If (pGPMessage IsNot Nothing) Then
                If (pGPMessage.ErrorCode <> 0) Then
                    sMsg = "Could not append features: " + pGPMessage.Description + "."
                    Exit Function
                End If
            End If
            lCnt = 6
            pTool.Execute(pGPParams, Nothing, Nothing, pVariantArray)

            lCnt = 7

            pGPMessage = pVariantArray.GetMessage(0)
            If (pGPMessage IsNot Nothing) Then
                If (pGPMessage.ErrorCode <> 0) Then
                    sMsg = "Could not append features: " + pGPMessage.Description + "."
                    Exit Function
                End If
            End If

            lCnt = 8

            Dim pGPUtils As New ApFramework9.ApUtilsGen()
            ' The target class is reopened by its base name as a feature class within pWS.
            Dim pGeoDataset As IGeoDataset = pGPUtils.GetDatasetByName(0, "", "", sTargetBaseName, esriDatasetType.esriDTFeatureClass, pWS)

            AppendFeaturesGP = New FeatureLayer()
            AppendFeaturesGP.FeatureClass = CType(pGeoDataset, IFeatureClass)

            Exit Function
        Catch exp As Exception
            ' Any exception gives a generic message and a Nothing layer.
            sMsg = "Could not append features."
            AppendFeaturesGP = Nothing
            Exit Function
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Runs Select Layer By Location on the layer named sInputName, using overlapType as the
    ''' relationship and sSelectLayerName as the selecting layer. Returns False on a validation
    ''' error or exception; otherwise True, with msg describing any error found on the first
    ''' execution message.
    ''' </summary>
    Public Function SelectFeaturesByLocationGP(ByVal pApp As IApplication, ByVal sInputName As String, ByVal sSelectLayerName As String, ByVal overlapType As String, ByRef msg As String) As Boolean
        Try
            msg = ""
            Dim pUID As UID = New UID()
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            Dim pAToolBoxExt As IArcToolboxExtension = pApp.FindExtensionByCLSID(pUID)

            Dim pAtbx As IArcToolbox = pAToolBoxExt.ArcToolbox

            ' Parameters by position: 0 layer to select from, 1 overlap type, 2 selecting layer.
            Dim pTool As IGPTool = pAtbx.GetToolbyNameString("SelectLayerByLocation_management")

            Dim pGPParams As IArray = pTool.ParameterInfo

            'select layer
            Dim pGPParam As IGPParameter = pGPParams.Element(0)
            ' The layer names are passed as given, so they must match layers the tool can resolve
            ' by name.
            Dim pGpEdit As IGPParameterEdit = pGPParam
            Dim pGPDateType As IGPDataType = pGPParam.DataType
            Dim sInputTarget As String = sInputName
            Dim pGPValue1 As IGPValue = pGPDateType.CreateValue(sInputTarget)
            pGpEdit.Value = pGPValue1

            ' overlap type
            pGPParam = pGPParams.Element(1)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            ' The overlap type string is passed as given and must be one the tool accepts;
            ' validation checks it before the tool runs.
            pGPValue1 = pGPDateType.CreateValue(overlapType)
            pGpEdit.Value = pGPValue1

            pGPParam = pGPParams.Element(2)
            pGpEdit = pGPParam
            pGPDateType = pGPParam.DataType
            Dim subbasinLayer As String = sSelectLayerName
            pGPValue1 = pGPDateType.CreateValue(subbasinLayer)
            pGpEdit.Value = pGPValue1

            ' Only the first validation message is read, and an error there returns False before
            ' anything is selected.
            Dim variantArray As IGPMessages = pTool.Validate(pGPParams, True, Nothing)
            Dim gpMessage As IGPMessage = variantArray.GetMessage(0)
            If (gpMessage IsNot Nothing) Then
                If (gpMessage.ErrorCode <> 0) Then
                    msg = "Could not validate inputs: " + gpMessage.Description + "."
                    Return False
                End If
            End If

            ' The selection is made by the tool itself, so there is no output dataset to reopen
            ' afterwards.
            pTool.Execute(pGPParams, Nothing, Nothing, variantArray)

            ' An execution error only fills msg; the return value below stays True, so callers
            ' must also check msg to detect this case.
            gpMessage = variantArray.GetMessage(0)
            If (gpMessage IsNot Nothing) Then
                If (gpMessage.ErrorCode <> 0) Then
                    msg = "Could not execute the selection: " + gpMessage.Description + "."
                End If
            End If

            ' True means validation passed and Execute returned without throwing.
            Return True
        Catch exp As Exception
            ' Exceptions return False and leave msg empty, because msg was cleared at the start
            ' and is not set here.
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Merges two rasters with map algebra: where R1 has a value it is kept, and only R1's NoData
    ''' cells take R2's value. There is no Try block, so map algebra errors reach the caller.
    ''' </summary>
    Public Function Merge2Rasters(ByVal pRaster1 As IRaster, ByVal pRaster2 As IRaster) As IRaster
        Dim pMapAlgebraOp As IMapAlgebraOp
        Dim pRasterOutput As IRaster
        ' A new map algebra operator is made for each call, so the R1 and R2 bindings do not carry
        ' over from one call to the next.
        pMapAlgebraOp = New RasterMapAlgebraOp()
        pMapAlgebraOp.BindRaster(CType(pRaster1, IGeoDataset), "R1")
        pMapAlgebraOp.BindRaster(CType(pRaster2, IGeoDataset), "R2")
        ' The bound names in the expression must match the names given to BindRaster exactly,
        ' including the square brackets.
        pRasterOutput = pMapAlgebraOp.Execute("merge([R1], [R2])")
        Return pRasterOutput
    End Function


    ''' <summary>
    ''' Makes an in-memory relationship from the layer's display table to foreignClass on originPK
    ''' and originFK, and shows it as a left outer join on the layer. Returns the relationship
    ''' class, or Nothing on any exception.
    ''' </summary>
    Public Function JoinLayerAndTable(ByRef primaryLayer As IFeatureLayer _
        , ByVal foreignClass As IObjectClass _
        , ByVal cardinality As esriRelCardinality _
        , ByVal originPK As String _
        , ByVal originFK As String) As IRelationshipClass

        Try
            'create a memory relationship factory for joining
            Dim geoFeatureLayer As IGeoFeatureLayer = primaryLayer
            ' The display table is used, rather than the feature class, so that the join is built
            ' on top of whatever is already shown in the layer.
            Dim pDisplayTable As IDisplayTable = primaryLayer
            Dim workingTable As ITable = pDisplayTable.DisplayTable
            ' The factory creates a relationship in memory only; nothing is written to the
            ' geodatabase.
            Dim relationshipFactory As IMemoryRelationshipClassFactory = New MemoryRelationshipClassFactoryClass()
            ' "Join" names the relationship, and "forward" and "backward" label its two
            ' directions; cardinality is passed through from the caller.
            Dim relClass As IRelationshipClass = relationshipFactory.Open("Join", workingTable, originPK, foreignClass, originFK, "forward", "backward", cardinality)
            Dim displayJoin As IDisplayRelationshipClass = primaryLayer
            ' A left outer join keeps every layer row, including rows with no matching foreign
            ' record, whose joined fields then read as null.
            displayJoin.DisplayRelationshipClass(relClass, esriJoinType.esriLeftOuterJoin)
            Return (relClass)
        Catch exp As Exception
            ' On failure the layer may still have been changed if the exception came after the
            ' join was applied; the caller gets Nothing either way.
            JoinLayerAndTable = Nothing
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Clears the joins on a layer by setting a Nothing relationship. Returns True if the call
    ''' succeeds and False if it throws.
    ''' </summary>
    Public Function RemoveAllJoinsLayer(ByVal featureLayer As IFeatureLayer) As Boolean
        Try
            Dim displayJoin As IDisplayRelationshipClass = featureLayer
            ' Passing Nothing as the relationship class is what removes the joined tables from the
            ' layer's display.
            displayJoin.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

            Return (True)
        Catch exp As Exception
            ' A False result can therefore also mean there was simply no join to remove.
            RemoveAllJoinsLayer = False 'Remove all the joins just fails when there is no join in place
            Exit Function
        End Try

    End Function

    Public Function RasterPixelTypeSupported(ByVal pRasProps As IRasterProps) As Boolean
        ' Pixel types DOUBLE, FLOAT, LONG, SHORT and ULONG give True, and the eight other listed
        ' types give False. A type not listed falls through and also returns False, because that
        ' is a Boolean function's default value.
        Select Case pRasProps.PixelType
            Case rstPixelType.PT_CHAR
                RasterPixelTypeSupported = False
            Case rstPixelType.PT_COMPLEX
                RasterPixelTypeSupported = False
            Case rstPixelType.PT_DCOMPLEX
                RasterPixelTypeSupported = False
            Case rstPixelType.PT_DOUBLE
                RasterPixelTypeSupported = True
            Case rstPixelType.PT_FLOAT
                RasterPixelTypeSupported = True
            Case rstPixelType.PT_LONG
                RasterPixelTypeSupported = True
            Case rstPixelType.PT_SHORT
                RasterPixelTypeSupported = True
            Case rstPixelType.PT_U1
                RasterPixelTypeSupported = False
            Case rstPixelType.PT_U2
                RasterPixelTypeSupported = False
            Case rstPixelType.PT_U4
                RasterPixelTypeSupported = False
            Case rstPixelType.PT_UCHAR
                RasterPixelTypeSupported = False
            Case rstPixelType.PT_ULONG
                RasterPixelTypeSupported = True
            Case rstPixelType.PT_USHORT
                RasterPixelTypeSupported = False
        End Select
    End Function
    ''' <summary>
    ''' Tells whether two points fall in the same grid cell by comparing truncated column and row
    ''' indices measured from the raster's left edge (dXMin) and top edge (dYMax). Example: dXMin
    ''' 100, dYMax 500, cell size 10, points (115, 487) and (119.9, 481) both give column 1 and row
    ''' 1, so the result is True.
    ''' </summary>
    Public Function CheckSameCell(ByVal dXMin As Double, ByVal dYMax As Double, ByVal pPoint1 As IPoint, ByVal pPoint2 As IPoint, _
                         ByVal dCellSize As Double) As Boolean
        Dim lIndex1 As Long
        ' Fix truncates toward zero, and Abs makes the distance positive whichever side of the
        ' edge the point is on; so x = 95 and x = 105 both give column 0.
        lIndex1 = Fix(Math.Abs((pPoint1.X - dXMin) / dCellSize))
        Dim lIndex2 As Long
        Dim lJndex1 As Long
        ' Rows are counted downward from the top edge, so a smaller Y gives a larger row index.
        lJndex1 = Fix(Math.Abs((pPoint1.Y - dYMax) / dCellSize))
        Dim lJndex2 As Long
        lIndex2 = Fix(Math.Abs((pPoint2.X - dXMin) / dCellSize))
        lJndex2 = Fix(Math.Abs((pPoint2.Y - dYMax) / dCellSize))
        ' Both the column and the row must match; the non-short-circuit And evaluates both
        ' comparisons.
        If lIndex1 = lIndex2 And lJndex1 = lJndex2 Then
            CheckSameCell = True
        Else
            CheckSameCell = False
        End If

    End Function

    ''' <summary>
    ''' Computes the column i and row j of a point with the same formula as CheckSameCell and
    ''' returns them through the ByRef arguments. The returned string is set only when an exception
    ''' occurs, to its text; on success it is Nothing, so Nothing means the indices are valid.
    ''' Example: dXMin 100, dYMax 500, cell 10, point (123, 467) gives i = 2 and j = 3.
    ''' </summary>
    Public Function ReturnIJofPixelBlock(ByVal dXMin As Double, ByVal dYMax As Double, ByVal pPoint As IPoint, ByVal dCellSize As Double, ByRef i As Long, ByRef j As Long) As String
        Try
            'Here assume X index starts at 0 and increase from left to right, Y index starts with 0 and increase 
            i = Fix(Math.Abs((pPoint.X - dXMin) / dCellSize))
            ' Y is measured from the top edge, so rows grow downward; |467 - 500| / 10 = 3.3
            ' truncates to 3.
            j = Fix(Math.Abs((pPoint.Y - dYMax) / dCellSize))
        Catch ex As Exception
            ' On an exception, for example a Nothing point, i and j keep whatever values the
            ' caller passed.
            ReturnIJofPixelBlock = ex.ToString
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Looks at the eight cells around snapPoint, one cell size away, and moves snapPoint to a
    ''' neighbour whose raster identify text is numeric; if several qualify, the one nearest
    ''' curvePoint wins. The centre cell is not tested. Returns True when at least one neighbour
    ''' qualifies, and False with snapPoint unchanged when none does or an exception occurs.
    ''' </summary>
    Public Function SnapToClosestCellWithinPoly(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean

        Dim pResultArray As IArray
        Dim pGlobalPolyIdentify As IIdentify
        Dim i As Long
        Dim pGeoPoint As IPoint
        Dim pCellPoint As IPoint
        Dim pMPCell As IPointCollection
        Dim pMPGeoDem As IPointCollection
        Dim lCount As Integer
        Dim dX As Double, dY As Double
        Dim pRasIDobj As IRasterIdentifyObj
        Dim sVal As String

        Try
            ' pMPCell holds the candidate neighbours and pMPGeoDem holds the ones that have a
            ' raster value.
            pMPCell = New Multipoint
            pMPGeoDem = New Multipoint
            lCount = 0
            dX = snapPoint.X
            dY = snapPoint.Y
            ' Neighbours are added in this order of cell offsets: (0,+1), (0,-1), (-1,0), (-1,-1),
            ' (-1,+1), (+1,0), (+1,-1), (+1,+1); when two candidates are equally near curvePoint,
            ' the earlier one in this order is kept.
            pCellPoint = New Point()
            pCellPoint.X = dX
            pCellPoint.Y = dY + cellSize
            pMPCell.AddPoint(pCellPoint)

            pCellPoint = New Point()
            pCellPoint.X = dX
            pCellPoint.Y = dY - cellSize
            pMPCell.AddPoint(pCellPoint)

            pCellPoint = New Point()
            pCellPoint.X = dX - cellSize
            pCellPoint.Y = dY
            pMPCell.AddPoint(pCellPoint)

            pCellPoint = New Point()
            pCellPoint.X = dX - cellSize
            pCellPoint.Y = dY - cellSize
            pMPCell.AddPoint(pCellPoint)

            pCellPoint = New Point()
            pCellPoint.X = dX - cellSize
            pCellPoint.Y = dY + cellSize
            pMPCell.AddPoint(pCellPoint)

            pCellPoint = New Point()
            pCellPoint.X = dX + cellSize
            pCellPoint.Y = dY
            pMPCell.AddPoint(pCellPoint)

            pCellPoint = New Point()
            pCellPoint.X = dX + cellSize
            pCellPoint.Y = dY - cellSize
            pMPCell.AddPoint(pCellPoint)

            pCellPoint = New Point
            pCellPoint.X = dX + cellSize
            pCellPoint.Y = dY + cellSize
            pMPCell.AddPoint(pCellPoint)

            i = 0
            ' The raster layer is queried through IIdentify, so only cells the layer can identify
            ' at these map points take part.
            pGlobalPolyIdentify = geoDEMCutLayer

            ' Runs once for each of the eight neighbours, indexed from 0.
            While i <> pMPCell.PointCount
                pGeoPoint = pMPCell.Point(i)
                ' An identify at a point off the raster can return Nothing, and that point is then
                ' skipped.
                pResultArray = pGlobalPolyIdentify.Identify(CType(pGeoPoint, IGeometry))

                ' Only the first element of the result is read, as a raster identify object.
                If pResultArray IsNot Nothing Then
                    pRasIDobj = pResultArray.Element(0)
                    sVal = pRasIDobj.MapTip

                    ' A cell counts as having a value when its map tip text is numeric, so a cell
                    ' whose text is not a number, such as NoData, is not a candidate.
                    If IsNumeric(sVal) = True Then
                        pMPGeoDem.AddPoint(pGeoPoint)
                        ' Each hit overwrites snapPoint, so with a single hit snapPoint already
                        ' holds the answer and the distance loop below is skipped.
                        snapPoint = pGeoPoint
                    End If
                End If
                i = i + 1
            End While
            Dim sqrDis As Double = 0.0
            Dim MinsqrDis As Double

            ' With two or more hits the nearest to curvePoint is chosen by squared distance; the
            ' square root is not needed because it keeps the same order.
            If pMPGeoDem.PointCount > 1 Then
                i = 0
                While i <> pMPGeoDem.PointCount
                    pGeoPoint = pMPGeoDem.Point(i)
                    ' Example with snapPoint (50,50), cell 10 and curvePoint (58,52): (60,50)
                    ' gives 4+4 = 8, (60,60) gives 4+64 = 68 and (50,60) gives 64+64 = 128, so
                    ' (60,50) is chosen.
                    sqrDis = (curvePoint.X - pGeoPoint.X) * (curvePoint.X - pGeoPoint.X) + (curvePoint.Y - pGeoPoint.Y) * (curvePoint.Y - pGeoPoint.Y)

                    ' The first candidate sets the starting minimum.
                    If i = 0 Then
                        MinsqrDis = sqrDis
                        snapPoint = pGeoPoint
                    Else
                        ' Strict less-than keeps the earlier candidate when two distances are
                        ' equal.
                        If sqrDis < MinsqrDis Then
                            MinsqrDis = sqrDis
                            snapPoint = pGeoPoint
                        End If
                    End If
                    i = i + 1
                End While
            End If

            ' An empty hit list means snapPoint was never reassigned, so the caller still holds
            ' the original point.
            If pMPGeoDem.PointCount = 0 Then
                SnapToClosestCellWithinPoly = False
                Exit Function
            Else
                SnapToClosestCellWithinPoly = True
            End If

        Catch exception As Exception
            ' An exception returns False, but snapPoint may already have been moved by the loops
            ' above.
            SnapToClosestCellWithinPoly = False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Widens the search ring by ring, from 1 to 9 cells around snapPoint, testing the full square
    ''' of each size including snapPoint's own cell. It stops at the first size with any cell whose
    ''' identify text is numeric and snaps to the one nearest curvePoint. Returns False with
    ''' snapPoint unchanged when nothing is found within 9 cells.
    ''' </summary>
    Function SnapToClosestCellWithinPoly1(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
        Dim pResultArray As IArray
        Dim pGlobalPolyIdentify As IIdentify
        Dim i As Long, m, n As Long
        Dim pGeoPoint As IPoint
        Dim pCellPoint As IPoint
        Dim pMPCell As IPointCollection
        Dim pMPGeoDem As IPointCollection
        Dim lCount As Integer
        Dim dX As Double, dY As Double
        Dim pRasIDobj As IRasterIdentifyObj
        Dim sVal As String

        Try
            pMPCell = New Multipoint
            pMPGeoDem = New Multipoint

            dX = snapPoint.X
            dY = snapPoint.Y

            ' Each pass rebuilds the whole (2n+1) by (2n+1) square, so inner cells are tested
            ' again: 9 points at n = 1, 25 at n = 2, up to 361 at n = 9, at most 1329 identify
            ' calls in all.
            For n = 1 To 9
                pMPCell = New Multipoint
                ' m steps the X offset and i the Y offset, each from -n to n cell sizes; m = 0 and
                ' i = 0 is snapPoint's own cell, which is included here.
                For m = -n To n
                    For i = -n To n

                        pCellPoint = New Point()
                        pCellPoint.X = dX + m * cellSize
                        pCellPoint.Y = dY + i * cellSize
                        pMPCell.AddPoint(pCellPoint)
                    Next
                Next

                ' i is reused as the point index after serving as the Y offset above, so it is
                ' reset to 0 here.
                i = 0
                pGlobalPolyIdentify = geoDEMCutLayer

                While i <> pMPCell.PointCount
                    pGeoPoint = pMPCell.Point(i)
                    pResultArray = pGlobalPolyIdentify.Identify(CType(pGeoPoint, IGeometry))

                    If pResultArray IsNot Nothing Then
                        pRasIDobj = pResultArray.Element(0)
                        sVal = pRasIDobj.MapTip

                        ' Cells with numeric identify text are collected; pMPGeoDem is not cleared
                        ' between passes, but a later pass is reached only while it is still
                        ' empty.
                        If IsNumeric(sVal) = True Then
                            pMPGeoDem.AddPoint(pGeoPoint)
                            snapPoint = pGeoPoint
                        End If
                    End If
                    i = i + 1
                End While
                Dim sqrDis As Double = 0.0
                Dim MinsqrDis As Double

                ' The nearest-to-curvePoint selection is the same as in the eight-neighbour
                ' version, so ties keep the first hit in scan order, which moves by X offset and
                ' then by Y offset.
                If pMPGeoDem.PointCount > 1 Then
                    i = 0
                    While i <> pMPGeoDem.PointCount
                        pGeoPoint = pMPGeoDem.Point(i)
                        sqrDis = (curvePoint.X - pGeoPoint.X) * (curvePoint.X - pGeoPoint.X) + (curvePoint.Y - pGeoPoint.Y) * (curvePoint.Y - pGeoPoint.Y)

                        If i = 0 Then
                            MinsqrDis = sqrDis
                            snapPoint = pGeoPoint
                        Else
                            If sqrDis < MinsqrDis Then
                                MinsqrDis = sqrDis
                                snapPoint = pGeoPoint
                            End If

                        End If
                        i = i + 1
                    End While
                End If
                ' Stops widening once any cell in the current square has a value, so the result
                ' always comes from the smallest square that has one.
                If pMPGeoDem.PointCount > 0 Then
                    Exit For
                End If

            Next
            ' No hit in any square up to 9 cells out gives False, and snapPoint is left as passed.
            If pMPGeoDem.PointCount = 0 Then
                SnapToClosestCellWithinPoly1 = False
                Exit Function
            Else
                SnapToClosestCellWithinPoly1 = True
            End If

        Catch exception As Exception
            SnapToClosestCellWithinPoly1 = False

        Finally

        End Try

    End Function

    '5.0
    Public Function CheckClosestCells(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
        ' CheckClosestCells tests the 3 by 3 block centred on snapPoint, including the centre, and
        ' counts the cells with numeric identify text. It returns False when exactly one of the
        ' nine has a value, and True for a count of 0 or of 2 or more. It does not move snapPoint,
        ' and an exception gives False.
        Dim pResultArray As IArray
        Dim pGlobalPolyIdentify As IIdentify
        Dim i As Long, m, n As Long
        Dim pGeoPoint As IPoint
        Dim pCellPoint As IPoint
        Dim pMPCell As IPointCollection
        Dim pMPGeoDem As IPointCollection
        Dim lCount As Integer
        Dim dX As Double, dY As Double
        Dim pRasIDobj As IRasterIdentifyObj
        Dim sVal As String

        Try
            pMPCell = New Multipoint
            pMPGeoDem = New Multipoint

            dX = snapPoint.X
            dY = snapPoint.Y

            ' The loop runs only once, with n = 1, so exactly nine points are tested.
            For n = 1 To 1
                pMPCell = New Multipoint
                For m = -n To n
                    For i = -n To n

                        pCellPoint = New Point()
                        pCellPoint.X = dX + m * cellSize
                        pCellPoint.Y = dY + i * cellSize
                        pMPCell.AddPoint(pCellPoint)
                    Next
                Next

                i = 0
                pGlobalPolyIdentify = geoDEMCutLayer

                ' Each of the nine points is identified; results that are Nothing are skipped.
                While i <> pMPCell.PointCount
                    pGeoPoint = pMPCell.Point(i)
                    pResultArray = pGlobalPolyIdentify.Identify(CType(pGeoPoint, IGeometry))

                    If pResultArray IsNot Nothing Then
                        pRasIDobj = pResultArray.Element(0)
                        sVal = pRasIDobj.MapTip

                        ' Hits are only counted here; snapPoint is not reassigned.
                        If IsNumeric(sVal) = True Then
                            pMPGeoDem.AddPoint(pGeoPoint)
                        End If
                    End If
                    i = i + 1
                End While
                ' The decision rests only on the count: one hit gives False, and any other count,
                ' including zero, gives True.
                If pMPGeoDem.PointCount = 1 Then
                    CheckClosestCells = False
                    Exit Function
                Else
                    CheckClosestCells = True
                End If
            Next

        Catch exception As Exception
            ' An exception returns False, the same as the exactly-one-hit case, so the two cannot
            ' be told apart from the result alone.
            CheckClosestCells = False
        End Try
    End Function

    ''' <summary>
    ''' Works like the ring search above, but leaves out snapPoint's own cell, so a success always
    ''' moves snapPoint at least one cell size away. Each square of size n tests (2n+1)² - 1 cells:
    ''' 8 at n = 1 and 360 at n = 9. Returns False with snapPoint unchanged if no other cell within
    ''' 9 cells has a value.
    ''' </summary>
    Function SnapToClosestOtherCellWithinPoly1(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
        'loop here until snapPoint is not the same as curvePoint

        Dim pResultArray As IArray
        Dim pGlobalPolyIdentify As IIdentify
        Dim i As Long, m, n As Long
        Dim pGeoPoint As IPoint
        Dim pCellPoint As IPoint
        Dim pMPCell As IPointCollection
        Dim pMPGeoDem As IPointCollection
        Dim lCount As Integer
        Dim dX As Double, dY As Double
        Dim pRasIDobj As IRasterIdentifyObj
        Dim sVal As String

        Try
            pMPCell = New Multipoint
            pMPGeoDem = New Multipoint

            dX = snapPoint.X
            dY = snapPoint.Y

            ' Squares grow from 1 to 9 cells out, and the search stops at the first size with any
            ' hit.
            For n = 1 To 9
                pMPCell = New Multipoint
                For m = -n To n
                    For i = -n To n

                        'Do not consider the current cell
                        If i = 0 And m = 0 Then
                        Else
                            ' Only offsets other than (0,0) reach this point, because the centre
                            ' is skipped by the empty If branch above.
                            pCellPoint = New Point()
                            pCellPoint.X = dX + m * cellSize
                            pCellPoint.Y = dY + i * cellSize
                            pMPCell.AddPoint(pCellPoint)
                        End If
                    Next
                Next

                i = 0
                pGlobalPolyIdentify = geoDEMCutLayer

                While i <> pMPCell.PointCount
                    pGeoPoint = pMPCell.Point(i)
                    pResultArray = pGlobalPolyIdentify.Identify(CType(pGeoPoint, IGeometry))

                    If pResultArray IsNot Nothing Then
                        pRasIDobj = pResultArray.Element(0)
                        sVal = pRasIDobj.MapTip

                        ' Every hit overwrites snapPoint, so a single hit is already the answer.
                        If IsNumeric(sVal) = True Then
                            pMPGeoDem.AddPoint(pGeoPoint)
                            snapPoint = pGeoPoint
                        End If
                    End If
                    i = i + 1
                End While
                Dim sqrDis As Double = 0.0
                Dim MinsqrDis As Double

                ' With several hits, the one with the smallest squared distance to curvePoint is
                ' chosen, and the earlier hit in scan order wins a tie.
                If pMPGeoDem.PointCount > 1 Then
                    i = 0
                    While i <> pMPGeoDem.PointCount
                        pGeoPoint = pMPGeoDem.Point(i)
                        sqrDis = (curvePoint.X - pGeoPoint.X) * (curvePoint.X - pGeoPoint.X) + (curvePoint.Y - pGeoPoint.Y) * (curvePoint.Y - pGeoPoint.Y)

                        If i = 0 Then
                            MinsqrDis = sqrDis
                            snapPoint = pGeoPoint
                        Else
                            If sqrDis < MinsqrDis Then
                                MinsqrDis = sqrDis
                                snapPoint = pGeoPoint
                            End If

                        End If
                        i = i + 1
                    End While
                End If
                ' Ends the widening at the first square that gave any hit.
                If pMPGeoDem.PointCount > 0 Then
                    Exit For
                End If

            Next
            ' Zero hits leave snapPoint as passed; an exception, however, can occur after
            ' snapPoint has already been moved.
            If pMPGeoDem.PointCount = 0 Then
                SnapToClosestOtherCellWithinPoly1 = False
                Exit Function
            Else
                SnapToClosestOtherCellWithinPoly1 = True
            End If

        Catch exception As Exception
            SnapToClosestOtherCellWithinPoly1 = False

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Shared, so it can be called without an instance. Joins every message of a geoprocessor
    ''' result into one string, putting a line break before each one.
    ''' </summary>
    Public Shared Function ReturnGPMessages(ByVal gpResult As IGeoProcessorResult) As String
        ' Collect any messages created by the GP tool into one string

        Dim i As Long = 0
        ' Starts as Nothing; the & operator treats Nothing as empty, so the first message can be
        ' appended directly.
        Dim MsgString As String
        ' Runs from 0 to MessageCount - 1; with no messages the body never runs.
        While i <= gpResult.MessageCount - 1
            MsgString = MsgString & vbCrLf & gpResult.GetMessage(i)
            i = i + 1

        End While

        ' Two messages "A" and "B" give a line break, "A", a line break, "B", so the result begins
        ' with a line break; with zero messages it returns Nothing rather than an empty string.
        Return MsgString
    End Function

End Class

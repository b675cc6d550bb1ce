' Holds the LANVANEX category's configuration. The constructor hands the fixed XML file name and
' the logging options to ApConfig. The rest of the class is string constants naming layers and
' fields, plus shared slots for forms and two bridge flags that every instance sees.
Option Strict Off
Option Explicit On


Imports System.IO

''' <summary>
''' Configuration for the LANVANEX category: layer names (LN_) and field names (FN_).
''' </summary>
Public Class ApConfigLANVANEX

    Inherits ApConfig

    ''' <summary>
    ''' Every parameter is optional, so the class can be built without an application; LogFileHd
    ''' defaults to "ApN", and logging stays off unless bCreateLog is True.
    ''' </summary>
    Public Sub New(Optional ByVal App As ESRI.ArcGIS.Framework.IApplication = Nothing, Optional ByVal bCreateLog As Boolean = False, _
         Optional ByVal LogFileHd As String = "ApN")
        ' The base constructor always receives XML_CONFIG, so every instance uses the same
        ' configuration file name whatever the caller passes.
        MyBase.New(App, XML_CONFIG, bCreateLog, LogFileHd)
        ' m_App is overwritten only when App is not Nothing; with Nothing it keeps whatever value
        ' the base constructor left.
        If App IsNot Nothing Then m_App = App
    End Sub

    '********** Properties ************

    '********** configuration file

    Public Const XML_CONFIG As String = "ArcHydroTools.xml"
    Public Const K_CHMHelpTopicPrefix As String = "::/ARCHYDRO_rtf/"
    Public Const K_ApCatName As String = "LANVANEX"

    ''' <summary>
    ''' Layer names (LN_) are declared Const, so their values are embedded in callers at compile
    ''' time, and changing one means recompiling every assembly that uses it.
    ''' </summary>
    Public Const LN_HEP As String = "HYDRAULIC_ELEMENT_POINT"
    Public Const LN_GENERAL_POINTS As String = "GENERAL_POINTS"
    Public Const LN_HEPLINE As String = "HEP_LINE"
    Public Const LN_PIPEBARREL As String = "PIPE_BARREL"
    Public Const LN_HYDROJUNCTION As String = "HydroJunction"
    Public Const LN_HYDROEDGE As String = "HydroEdge"
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_DRAINAGEBOUNDARY As String = "DrainageBoundary"
    Public Const LN_DRAINCONN As String = "DrainConn"
    Public Const LN_EDGEJUNCTIONCONN As String = "EdgeJnConn"
    Public Const LN_CATJUNCTIONCONN As String = "DAJnConn"
    Public Const LN_BOUNDARYDRAINAGELINE As String = "BoundaryDrainageLine"
    Public Const LN_RAWDEM As String = "RawDEM"
    Public Const LN_CATCHMENT As String = "Catchment"
    Public Const LN_FLOWDIR As String = "FlowDirGrid"

    ''' <summary>
    ''' Field names (FN_) follow the same Const rule; FN_SUBELEMENTINDEXCNT maps to the value
    ''' SUBELEMENT_INDEX_CNT, not to its own spelling.
    ''' </summary>
    Public Const FN_HYDROID As String = "HYDROID"
    Public Const FN_GRIDID As String = "GRIDID"
    Public Const FN_DRAINID As String = "DRAINID"
    Public Const FN_LINKID As String = "LINKID"
    Public Const FN_HYDROCODE As String = "HYDROCODE"
    Public Const FN_SUBELEMENT_TYPE As String = "SUBELEMENT_TYPE"
    Public Const FN_POINT_TYPE_DESC As String = "POINT_TYPE_DESC"
    Public Const FN_ELEMENTZ As String = "ELEMENTZ"
    Public Const FN_SUBELEMENTINDEXCNT As String = "SUBELEMENT_INDEX_CNT"
    Public Const FN_SUBELEMENTID As String = "SUBELEMENTID"
    Public Const FN_JUNCTIONID As String = "JUNCTIONID"
    Public Const FN_HYDROEDGEID As String = "HYDROEDGEID"
    Public Const FN_HYDRAULIC_TYPE_DESC As String = "HYDRAULIC_TYPE_DESC"
    Public Const FN_INCLUDECONNECT_DESC As String = "INCLUDECONNECT_DESC"
    Public Const FN_JUNCTION_PLACEMENT_DESC As String = "JUNCTION_PLACEMENT_DESC"

    Public Const FN_CONNECT_DONE As String = "CONNECTDONE"
    Public Const FN_FEATUREID As String = "FEATUREID"
    Public Const FN_FEATUREID1 As String = "FEATUREID1"
    Public Const FN_FEATUREID2 As String = "FEATUREID2"
    Public Const FN_FROMJNID As String = "FROMJNID"
    Public Const FN_TOJNID As String = "TOJNID"
    Public Const FN_CONNECTTYPE As String = "CONNECTTYPE"
    Public Const FN_FLOWDIR As String = "FLOWDIR"
    Public Const FN_FTYPE As String = "FTYPE"
    Public Const FN_EDGETYPE As String = "EDGETYPE"
    Public Const FN_ENABLED As String = "ENABLED"

    Public Const FN_ISINCLUDED As String = "ISINCLUDED"
    Public Const FN_ISDONE As String = "ISDONE"
    Public Const FN_ISPREFERRED As String = "ISPREFERRED"
    Public Const K_DATAMGTCONNECTIVITY As String = "DataMgtConnectivity"

    ''' <summary>
    ''' These Shared fields hold one reference for the whole process rather than one per instance,
    ''' and each is Nothing until assigned; the two frmEditAttributes fields are separate slots of
    ''' the same form type.
    ''' </summary>
    Public Shared FRM_HELPLIST As frmHEPList
    Public Shared FRM_HEP_EDITATTRIBUTES As frmEditAttributes
    Public Shared FRM_SUBELEM_EDITATTRIBUTES As frmEditAttributes
    Public Shared FRM_HEID As frmHydraulicElementID
    Public Shared FRM_SNAP As frmSnap
    ''' <summary>
    ''' Both flags start False and are shared by all instances, so a value set by one caller stays
    ''' visible to the next until it is reset.
    ''' </summary>
    Public Shared BOOL_BRIDGE_FINISH As Boolean
    Public Shared BOOL_BRIDGE_CANCEL As Boolean

    Public Const K_ATTRIBUTE_NAME As String = "ATTRIBUTE NAME"
    Public Const K_ATTRIBUTE_VALUE As String = "ATTRIBUTE VALUE"
End Class

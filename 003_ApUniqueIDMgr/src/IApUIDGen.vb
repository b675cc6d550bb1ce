''' <summary>
''' Declares the contract for an ID generator, with no implementation here. The GetNextID overloads
''' return an Integer and take an ArcGIS geodatabase workspace, a connection string with a factory
''' type name, or neither. GetUniqueID and GetUniqueIDs return Double values for an ITable. The
''' other members take a layer key table, a connection string or a DbConnection to produce an ID
''' name or check flags, return a UniqueIDs set, accept a log message with optional time arguments,
''' and return a path string. Within each group the overloads differ only in how many inputs they
''' take, and each ByRef array parameter lets an implementation replace the caller's array.
''' </summary>
Public Interface IApUIDGen
    Function GetNextID(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace) As Integer
    Function GetNextID(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal IDName As String) As Integer
    Function GetNextID(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal IDName As String, ByVal Increment As Integer) As Integer
    Function GetNextID(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal IDName As String, ByVal Increment As Integer, ByRef IDs() As Integer) As Integer
    Function GetNextID() As Integer
    Function GetNextID(ByVal IDName As String) As Integer
    Function GetNextID(ByVal IDName As String, ByVal Increment As Integer) As Integer
    Function GetNextID(ByVal IDName As String, ByVal Increment As Integer, ByVal sConn As String, ByVal sDBFactoryType As String) As Integer
    ''' <summary>
    ''' The connection arguments are optional and default to empty strings, so the array can be
    ''' requested without naming a data source.
    ''' </summary>
    Function GetNextID(ByVal IDName As String, ByVal Increment As Integer, ByRef IDs() As Integer, Optional ByVal sConn As String = "", Optional ByVal sDBFactoryType As String = "") As Integer

    Function GetUniqueID(ByVal LayerName As String, ByVal IDFLDName As String, ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, Optional ByVal nRecs As Integer = 1, Optional ByVal sDBConn As String = "", Optional ByVal sDBFactory As String = "") As Double
    Function GetUniqueID(ByVal LayerName As String, ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, Optional ByVal nRecs As Integer = 1, Optional ByVal sDBConn As String = "", Optional ByVal sDBFactory As String = "") As Double
    ''' <summary>
    ''' When IDFldName is omitted it defaults to "HYDROID"; dArray is ByRef, so the implementation
    ''' may hand back a new array.
    ''' </summary>
    Function GetUniqueIDs(ByVal LayerName As String, ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal nRecs As Integer, ByRef dArray() As Double, Optional ByVal IDFldName As String = "HYDROID", Optional ByVal sDBConn As String = "", Optional ByVal sDBFactory As String = "") As Double

    Function GetIDName(ByVal pLayerKeyTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal strLayerName As String, ByVal IDFLDName As String) As String
    Function GetIDName(ByVal sConn As String, ByVal sFactoryType As String, ByVal strLayerName As String, ByVal IDFLDName As String) As String
    Function GetIDName(ByVal DBConn As System.Data.Common.DbConnection, ByVal strLayerName As String, ByVal IDFLDName As String) As String

    ''' <summary>
    ''' Returns the UniqueIDs table defined alongside this interface, which can be filled from XML;
    ''' the file name argument is optional.
    ''' </summary>
    Function GetSupportedUIDs(Optional ByVal XMLFileName As String = "") As UniqueIDs

    Function Write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1, Optional ByVal bTimeBeforeMsg As Boolean = True) As Long
    Function GetExePath() As String

    ''' <summary>
    ''' Besides the Boolean result, the two ByRef Boolean parameters let an implementation pass back
    ''' two more flags.
    ''' </summary>
    Function CheckLayerKeyTable(ByVal sConn As String, ByVal sFactoryType As String, ByRef LKTableExist As Boolean, ByRef IDFLDNameExist As Boolean) As Boolean
    Function CheckLayerKeyTable(ByVal DBConn As System.Data.Common.DbConnection, ByRef LKTableExist As Boolean, ByRef IDFLDNameExist As Boolean) As Boolean
End Interface

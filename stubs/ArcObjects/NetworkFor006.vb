' Stand-in for the geometric network and network tracing of ESRI.ArcGIS.Geodatabase and
' ESRI.ArcGIS.NetworkAnalysis, part of the ArcObjects stand-in for the ArcMap host (README: stubs).
' Network tracing is not rebuilt: no workspace holds a geometric network, and a solver finds no
' elements.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geodatabase
    Public Enum esriFlowMethod
        esriFMConnected = 0
        esriFMDownstream = 1
        esriFMUpstream = 2
    End Enum
    Public Enum esriFlowElements
        esriFEJunctions = 0
        esriFEEdges = 1
        esriFEJunctionsAndEdges = 2
        esriFENone = 3
    End Enum
    Public Enum esriElementType
        esriETNone = 0
        esriETJunction = 1
        esriETEdge = 2
        esriETTurn = 3
    End Enum
    Public Enum esriWeightFilterType
        esriWFNone = 0
        esriWFRange = 1
        esriWFBitgate = 2
    End Enum
    Public Interface IEnumNetEID
        ReadOnly Property Count As Integer
        Function [Next]() As Integer
        Sub Reset()
    End Interface
    ''' <summary>A list of element IDs (a solver's result).</summary>
    Public Class EnumNetEID
        Implements IEnumNetEID
        Public ReadOnly Items As New List(Of Integer)
        Private mPos As Integer
        Public ReadOnly Property Count As Integer Implements IEnumNetEID.Count
            Get
                Return Items.Count
            End Get
        End Property
        Public Function [Next]() As Integer Implements IEnumNetEID.Next
            If mPos >= Items.Count Then Return 0
            mPos += 1
            Return Items(mPos - 1)
        End Function
        Public Sub Reset() Implements IEnumNetEID.Reset
            mPos = 0
        End Sub
    End Class
    Public Interface IEnumFeatureClass
        Function [Next]() As IFeatureClass
        Sub Reset()
    End Interface
    Public Interface INetwork
    End Interface
    Public Interface INetElements
        Function GetEID(ByVal UserClassID As Integer, ByVal UserID As Integer, ByVal UserSubID As Integer, ByVal ElementType As esriElementType) As Integer
        Sub QueryIDs(ByVal EID As Integer, ByVal ElementType As esriElementType, ByRef UserClassID As Integer, ByRef UserID As Integer, ByRef UserSubID As Integer)
    End Interface
    Public Interface INetWeight
        ReadOnly Property WeightName As String
    End Interface
    Public Interface INetSchema
        ReadOnly Property WeightCount As Integer
        ReadOnly Property Weight(ByVal WeightID As Integer) As INetWeight
        ReadOnly Property WeightByName(ByVal WeightName As String) As INetWeight
    End Interface
    Public Interface IGeometricNetwork
        ReadOnly Property Network As INetwork
        ReadOnly Property ClassesByType(ByVal FeatureType As esriFeatureType) As IEnumFeatureClass
        ReadOnly Property JunctionElement(ByVal Point As IPoint) As Integer
    End Interface
    Public Interface INetworkFeature
        ReadOnly Property GeometricNetwork As IGeometricNetwork
    End Interface
End Namespace

Namespace ESRI.ArcGIS.NetworkAnalysis
    Public Enum esriShortestPathObjFn
        esriSPObjFnMinSum = 0
        esriSPObjFnMinMax = 1
    End Enum
    Public Interface INetFlag
        Property UserClassID As Integer
        Property UserID As Integer
        Property UserSubID As Integer
        Property Label As String
    End Interface
    Public Interface IJunctionFlag
        Inherits INetFlag
    End Interface
    Public Interface IEdgeFlag
        Inherits INetFlag
    End Interface
    Public Interface INetSolver
        Property SourceNetwork As INetwork
    End Interface
    Public Interface INetSolverWeightsGEN
        Property FromToEdgeFilterWeight As INetWeight
        Property ToFromEdgeFilterWeight As INetWeight
        Sub SetFilterType(ByVal ElementType As esriElementType, ByVal FilterType As esriWeightFilterType, ByVal applyNot As Boolean)
        Sub SetFilterRanges(ByVal ElementType As esriElementType, ByRef fromValues As Object, ByRef toValues As Object)
    End Interface
    Public Interface ITraceFlowSolver
        Sub PutEdgeOrigins(ByVal Count As Integer, ByRef EdgeOrigins As IEdgeFlag)
        Sub PutJunctionOrigins(ByVal Count As Integer, ByRef JunctionOrigins As IJunctionFlag)
        Sub FindFlowElements(ByVal FlowMethod As esriFlowMethod, ByVal FlowElements As esriFlowElements, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID)
        Sub FindFlowEndElements(ByVal FlowMethod As esriFlowMethod, ByVal FlowElements As esriFlowElements, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID)
    End Interface
    Public Interface ITraceFlowSolverGEN
        Sub PutJunctionOrigins(ByRef JunctionOrigins As IJunctionFlag())
        Sub FindPath(ByVal FlowMethod As esriFlowMethod, ByVal ShortestPathObjFn As esriShortestPathObjFn, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID, ByVal Count As Integer, ByRef segmentCosts As Object)
    End Interface
    Public Interface IPointToEID
        Property SourceMap As IMap
        Property GeometricNetwork As IGeometricNetwork
        Property SnapTolerance As Double
        Sub GetNearestJunction(ByVal Location As IPoint, ByRef NearestJunctionEID As Integer, ByRef NearestLocation As IPoint)
        Sub GetNearestEdge(ByVal Location As IPoint, ByRef NearestEdgeEID As Integer, ByRef NearestLocation As IPoint, ByRef Percent As Double)
    End Interface

    ''' <summary>Network tracing is not rebuilt: every search finds no elements.</summary>
    Public Class TraceFlowSolver
        Implements ITraceFlowSolver, ITraceFlowSolverGEN, INetSolver, INetSolverWeightsGEN
        Public Property SourceNetwork As INetwork Implements INetSolver.SourceNetwork
        Public Property FromToEdgeFilterWeight As INetWeight Implements INetSolverWeightsGEN.FromToEdgeFilterWeight
        Public Property ToFromEdgeFilterWeight As INetWeight Implements INetSolverWeightsGEN.ToFromEdgeFilterWeight
        Public Sub SetFilterType(ByVal ElementType As esriElementType, ByVal FilterType As esriWeightFilterType, ByVal applyNot As Boolean) Implements INetSolverWeightsGEN.SetFilterType
        End Sub
        Public Sub SetFilterRanges(ByVal ElementType As esriElementType, ByRef fromValues As Object, ByRef toValues As Object) Implements INetSolverWeightsGEN.SetFilterRanges
        End Sub
        Public Sub PutEdgeOrigins(ByVal Count As Integer, ByRef EdgeOrigins As IEdgeFlag) Implements ITraceFlowSolver.PutEdgeOrigins
        End Sub
        Public Sub PutJunctionOrigins(ByVal Count As Integer, ByRef JunctionOrigins As IJunctionFlag) Implements ITraceFlowSolver.PutJunctionOrigins
        End Sub
        Public Sub PutJunctionOriginsGEN(ByRef JunctionOrigins As IJunctionFlag()) Implements ITraceFlowSolverGEN.PutJunctionOrigins
        End Sub
        Public Sub FindFlowElements(ByVal FlowMethod As esriFlowMethod, ByVal FlowElements As esriFlowElements, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID) Implements ITraceFlowSolver.FindFlowElements, ITraceFlowSolver.FindFlowEndElements
            JunctionEIDs = New EnumNetEID
            EdgeEIDs = New EnumNetEID
        End Sub
        Public Sub FindPath(ByVal FlowMethod As esriFlowMethod, ByVal ShortestPathObjFn As esriShortestPathObjFn, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID, ByVal Count As Integer, ByRef segmentCosts As Object) Implements ITraceFlowSolverGEN.FindPath
            JunctionEIDs = New EnumNetEID
            EdgeEIDs = New EnumNetEID
        End Sub
    End Class
    Public MustInherit Class NetFlag
        Implements INetFlag
        Public Property UserClassID As Integer Implements INetFlag.UserClassID
        Public Property UserID As Integer Implements INetFlag.UserID
        Public Property UserSubID As Integer Implements INetFlag.UserSubID
        Public Property Label As String Implements INetFlag.Label
    End Class
    Public Class JunctionFlag
        Inherits NetFlag
        Implements IJunctionFlag
    End Class
    Public Class EdgeFlag
        Inherits NetFlag
        Implements IEdgeFlag
    End Class
    ''' <summary>Finds no network element: there is no geometric network here.</summary>
    Public Class PointToEID
        Implements IPointToEID
        Public Property SourceMap As IMap Implements IPointToEID.SourceMap
        Public Property GeometricNetwork As IGeometricNetwork Implements IPointToEID.GeometricNetwork
        Public Property SnapTolerance As Double Implements IPointToEID.SnapTolerance
        Public Sub GetNearestJunction(ByVal Location As IPoint, ByRef NearestJunctionEID As Integer, ByRef NearestLocation As IPoint) Implements IPointToEID.GetNearestJunction
            NearestJunctionEID = 0
            NearestLocation = Nothing
        End Sub
        Public Sub GetNearestEdge(ByVal Location As IPoint, ByRef NearestEdgeEID As Integer, ByRef NearestLocation As IPoint, ByRef Percent As Double) Implements IPointToEID.GetNearestEdge
            NearestEdgeEID = 0
            NearestLocation = Nothing
        End Sub
    End Class
End Namespace

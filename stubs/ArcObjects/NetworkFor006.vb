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

Namespace ESRI.ArcGIS.Geodatabase
    Partial Public Class MemWorkspace
        Friend ReadOnly Networks As New List(Of MemGeometricNetwork)
        ''' <summary>The stand-in's way to build a geometric network (ArcMap's network loader is not
        ''' rebuilt): the edges are the features of the given line classes.</summary>
        Public Function CreateGeometricNetwork(ByVal sName As String, ByVal edgeClasses As IFeatureClass()) As IGeometricNetwork
            Dim n As New MemGeometricNetwork(Me, sName, edgeClasses)
            Networks.Add(n)
            WriteDatabaseMeta()
            Return n
        End Function
    End Class

    Public Class FeatureClassEnum
        Implements IEnumFeatureClass
        Private ReadOnly mItems As List(Of IFeatureClass)
        Private mPos As Integer
        Public Sub New(ByVal items As IEnumerable(Of IFeatureClass))
            mItems = items.ToList()
        End Sub
        Public Function [Next]() As IFeatureClass Implements IEnumFeatureClass.Next
            If mPos >= mItems.Count Then Return Nothing
            mPos += 1
            Return mItems(mPos - 1)
        End Function
        Public Sub Reset() Implements IEnumFeatureClass.Reset
            mPos = 0
        End Sub
    End Class

    ''' <summary>
    ''' A geometric network: each feature of its edge classes is an edge (element ids from 1 in
    ''' class and object id order), each distinct end point of an edge a junction (ids from 1).
    ''' It has no weights. Tracing on it is not rebuilt: the solvers find no elements.
    ''' </summary>
    Public Class MemGeometricNetwork
        Implements IGeometricNetwork, INetwork, INetElements, INetSchema, IDataset
        Private ReadOnly mWorkspace As MemWorkspace
        Private ReadOnly mName As String
        Private ReadOnly mClasses As IFeatureClass()
        Private ReadOnly mEdges As New List(Of Integer())         ' {class id, object id}
        Private ReadOnly mJunctions As New List(Of IPoint)

        Friend Sub New(ByVal ws As MemWorkspace, ByVal sName As String, ByVal classes As IFeatureClass())
            mWorkspace = ws : mName = sName : mClasses = classes
            For Each fc As IFeatureClass In classes
                Dim cur As IFeatureCursor = fc.Search(Nothing, False)
                Dim f As IFeature = cur.NextFeature
                Do Until f Is Nothing
                    mEdges.Add({fc.ObjectClassID, f.OID})
                    Dim c As ICurve = CType(f.Shape, ICurve)
                    For Each p As IPoint In {c.FromPoint, c.ToPoint}
                        If JunctionAt(p) = 0 Then mJunctions.Add(p)
                    Next
                    f = cur.NextFeature
                Loop
            Next
        End Sub

        Private Function JunctionAt(ByVal p As IPoint) As Integer
            Return mJunctions.FindIndex(Function(j) Math.Abs(j.X - p.X) < 0.000000001 AndAlso Math.Abs(j.Y - p.Y) < 0.000000001) + 1
        End Function

        Public ReadOnly Property Network As INetwork Implements IGeometricNetwork.Network
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property ClassesByType(ByVal FeatureType As esriFeatureType) As IEnumFeatureClass Implements IGeometricNetwork.ClassesByType
            Get
                Return New FeatureClassEnum(If(FeatureType = esriFeatureType.esriFTSimpleEdge, mClasses, New IFeatureClass() {}))
            End Get
        End Property
        ''' <summary>The junction at the point; 0 when there is none.</summary>
        Public ReadOnly Property JunctionElement(ByVal Point As IPoint) As Integer Implements IGeometricNetwork.JunctionElement
            Get
                Return JunctionAt(Point)
            End Get
        End Property
        Public Function GetEID(ByVal UserClassID As Integer, ByVal UserID As Integer, ByVal UserSubID As Integer, ByVal ElementType As esriElementType) As Integer Implements INetElements.GetEID
            If ElementType <> esriElementType.esriETEdge Then Return 0
            Return mEdges.FindIndex(Function(e) e(0) = UserClassID AndAlso e(1) = UserID) + 1
        End Function
        ''' <summary>The class and object id of an edge; junctions belong to no feature here.</summary>
        Public Sub QueryIDs(ByVal EID As Integer, ByVal ElementType As esriElementType, ByRef UserClassID As Integer, ByRef UserID As Integer, ByRef UserSubID As Integer) Implements INetElements.QueryIDs
            UserClassID = 0 : UserID = 0 : UserSubID = 0
            If ElementType = esriElementType.esriETEdge AndAlso EID >= 1 AndAlso EID <= mEdges.Count Then
                UserClassID = mEdges(EID - 1)(0) : UserID = mEdges(EID - 1)(1)
            End If
        End Sub
        Public ReadOnly Property WeightCount As Integer Implements INetSchema.WeightCount
            Get
                Return 0
            End Get
        End Property
        Public ReadOnly Property Weight(ByVal WeightID As Integer) As INetWeight Implements INetSchema.Weight
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property WeightByName(ByVal WeightName As String) As INetWeight Implements INetSchema.WeightByName
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IDataset.Name, IDataset.BrowseName
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTGeometricNetwork
            End Get
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "Geometric Network"
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return mWorkspace
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function
        Public Sub Delete() Implements IDataset.Delete
            mWorkspace.Networks.Remove(Me)
        End Sub
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New DatasetEnum(mClasses.Cast(Of IDataset)())
            End Get
        End Property
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return New DatasetFullName(DataSource.PathOf(Me))
            End Get
        End Property
    End Class
End Namespace

' Stand-in for the geometric network and network tracing of ESRI.ArcGIS.Geodatabase and
' ESRI.ArcGIS.NetworkAnalysis, part of the ArcObjects stand-in for the ArcMap host (README: stubs).
' A network is built from its edge classes (MemWorkspace.CreateGeometricNetwork) and traced in
' memory by TraceFlowSolver.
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

    ''' <summary>Traces on the stand-in's geometric network (MemGeometricNetwork): from the flags
    ''' given (kept as element ids), along the edges in the flow method asked (upstream against the
    ''' digitized direction, downstream with it, connected either way), over the edges that the edge
    ''' filter lets through.</summary>
    Public Class TraceFlowSolver
        Implements ITraceFlowSolver, ITraceFlowSolverGEN, INetSolver, INetSolverWeightsGEN
        Private mEdgeOrigins As New List(Of Integer)
        Private mJunctionOrigins As New List(Of Integer)
        Private mFilterType As esriWeightFilterType
        Private mApplyNot As Boolean
        Private mFromValues As Object, mToValues As Object
        Public Property SourceNetwork As INetwork Implements INetSolver.SourceNetwork
        Public Property FromToEdgeFilterWeight As INetWeight Implements INetSolverWeightsGEN.FromToEdgeFilterWeight
        Public Property ToFromEdgeFilterWeight As INetWeight Implements INetSolverWeightsGEN.ToFromEdgeFilterWeight
        Private ReadOnly Property Net As MemGeometricNetwork
            Get
                Return CType(SourceNetwork, MemGeometricNetwork)
            End Get
        End Property
        Public Sub SetFilterType(ByVal ElementType As esriElementType, ByVal FilterType As esriWeightFilterType, ByVal applyNot As Boolean) Implements INetSolverWeightsGEN.SetFilterType
            ' Only an edge filter is kept. A junction filter type or range is dropped, whereas
            ' ArcObjects applies it to the junctions it traces over.
            If ElementType = esriElementType.esriETEdge Then mFilterType = FilterType : mApplyNot = applyNot
        End Sub
        Public Sub SetFilterRanges(ByVal ElementType As esriElementType, ByRef fromValues As Object, ByRef toValues As Object) Implements INetSolverWeightsGEN.SetFilterRanges
            If ElementType = esriElementType.esriETEdge Then mFromValues = fromValues : mToValues = toValues
        End Sub
        ''' <summary>Whether a step may pass the edge: with a range filter on the weight of the step's
        ''' direction, the edge's value lies in one of the ranges (in none with applyNot).</summary>
        Private Function Passes(ByVal e As Integer, ByVal against As Boolean) As Boolean
            Dim w As INetWeight = If(against, ToFromEdgeFilterWeight, FromToEdgeFilterWeight)
            ' A bitgate filter lets every edge through here, unlike ArcObjects, which tests the
            ' edge's weight bits against the gate.
            If w Is Nothing OrElse mFilterType <> esriWeightFilterType.esriWFRange OrElse mFromValues Is Nothing Then Return True
            Dim v As Double = Net.Edges(e - 1).Weight
            Dim inRange As Boolean = False
            For i As Integer = 0 To UBound(mFromValues)
                If v >= CDbl(mFromValues(i)) AndAlso v <= CDbl(mToValues(i)) Then inRange = True
            Next
            Return inRange <> mApplyNot
        End Function
        Private Function EIDOf(ByVal f As INetFlag, ByVal t As esriElementType) As Integer
            Return Net.GetEID(f.UserClassID, f.UserID, f.UserSubID, t)
        End Function
        ''' <summary>
        ''' Count is ignored, and only the one flag passed becomes an edge origin; ArcObjects reads
        ''' Count edge flags, starting with this one.
        ''' </summary>
        Public Sub PutEdgeOrigins(ByVal Count As Integer, ByRef EdgeOrigins As IEdgeFlag) Implements ITraceFlowSolver.PutEdgeOrigins
            mEdgeOrigins = New List(Of Integer) From {EIDOf(EdgeOrigins, esriElementType.esriETEdge)}
        End Sub
        Public Sub PutJunctionOrigins(ByVal Count As Integer, ByRef JunctionOrigins As IJunctionFlag) Implements ITraceFlowSolver.PutJunctionOrigins
            ' Count is ignored here too, so only the one junction flag passed becomes an origin,
            ' unlike ArcObjects, which reads Count flags.
            mJunctionOrigins = New List(Of Integer) From {EIDOf(JunctionOrigins, esriElementType.esriETJunction)}
        End Sub
        Public Sub PutJunctionOriginsGEN(ByRef JunctionOrigins As IJunctionFlag()) Implements ITraceFlowSolverGEN.PutJunctionOrigins
            mJunctionOrigins = JunctionOrigins.Where(Function(f) f IsNot Nothing).Select(Function(f) EIDOf(f, esriElementType.esriETJunction)).ToList()
        End Sub

        ''' <summary>Walks from the flags in the flow method: the junctions and edges reached, in the
        ''' order met, and the ends, the junctions it can go no further from with the edges that
        ''' reach them.</summary>
        Private Sub Walk(ByVal method As esriFlowMethod, ByVal junctions As EnumNetEID, ByVal edges As EnumNetEID, ByVal endJunctions As EnumNetEID, ByVal endEdges As EnumNetEID)
            Dim queue As New Queue(Of Integer())          ' {junction, edge it was reached by}
            For Each e As Integer In mEdgeOrigins.Where(Function(x) x > 0)
                edges.Items.Add(e)
                If method <> esriFlowMethod.esriFMDownstream Then queue.Enqueue({Net.Edges(e - 1).FromJ, e})
                If method <> esriFlowMethod.esriFMUpstream Then queue.Enqueue({Net.Edges(e - 1).ToJ, e})
            Next
            For Each j As Integer In mJunctionOrigins.Where(Function(x) x > 0)
                queue.Enqueue({j, 0})
            Next
            Do While queue.Count > 0
                Dim at As Integer() = queue.Dequeue()
                If junctions.Items.Contains(at(0)) Then Continue Do
                junctions.Items.Add(at(0))
                Dim steps As List(Of Integer()) = Net.StepsFrom(at(0), method).Where(Function(s) s(0) <> at(1) AndAlso Passes(s(0), s(2) = 1)).ToList()
                If steps.Count = 0 Then
                    endJunctions.Items.Add(at(0))
                    If at(1) > 0 Then endEdges.Items.Add(at(1))
                End If
                For Each s As Integer() In steps.Where(Function(x) Not edges.Items.Contains(x(0)))
                    edges.Items.Add(s(0))
                    queue.Enqueue({s(1), s(0)})
                Next
            Loop
        End Sub
        Public Sub FindFlowElements(ByVal FlowMethod As esriFlowMethod, ByVal FlowElements As esriFlowElements, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID) Implements ITraceFlowSolver.FindFlowElements
            Dim j As New EnumNetEID, e As New EnumNetEID
            Walk(FlowMethod, j, e, New EnumNetEID, New EnumNetEID)
            Keep(FlowElements, j, e, JunctionEIDs, EdgeEIDs)
        End Sub
        Public Sub FindFlowEndElements(ByVal FlowMethod As esriFlowMethod, ByVal FlowElements As esriFlowElements, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID) Implements ITraceFlowSolver.FindFlowEndElements
            Dim j As New EnumNetEID, e As New EnumNetEID
            Walk(FlowMethod, New EnumNetEID, New EnumNetEID, j, e)
            Keep(FlowElements, j, e, JunctionEIDs, EdgeEIDs)
        End Sub
        ''' <summary>The junctions, the edges or both, as the flow elements ask.</summary>
        Private Shared Sub Keep(ByVal elements As esriFlowElements, ByVal j As EnumNetEID, ByVal e As EnumNetEID, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID)
            JunctionEIDs = If(elements = esriFlowElements.esriFEJunctions OrElse elements = esriFlowElements.esriFEJunctionsAndEdges, j, New EnumNetEID)
            EdgeEIDs = If(elements = esriFlowElements.esriFEEdges OrElse elements = esriFlowElements.esriFEJunctionsAndEdges, e, New EnumNetEID)
        End Sub
        ''' <summary>The path with the fewest edges from each junction flag to the next in the flow
        ''' method; nothing when one of them can't be reached.</summary>
        Public Sub FindPath(ByVal FlowMethod As esriFlowMethod, ByVal ShortestPathObjFn As esriShortestPathObjFn, ByRef JunctionEIDs As IEnumNetEID, ByRef EdgeEIDs As IEnumNetEID, ByVal Count As Integer, ByRef segmentCosts As Object) Implements ITraceFlowSolverGEN.FindPath
            ' ShortestPathObjFn and Count are ignored, and segmentCosts is left as given;
            ' ArcObjects fills segmentCosts with a cost for each pair of consecutive flags.
            Dim j As New EnumNetEID, e As New EnumNetEID
            JunctionEIDs = j : EdgeEIDs = e
            For k As Integer = 0 To mJunctionOrigins.Count - 2
                ' came(x) = {junction before x, edge between}, from a breadth-first walk out of flag k
                Dim came As New Dictionary(Of Integer, Integer()) From {{mJunctionOrigins(k), {0, 0}}}
                Dim queue As New Queue(Of Integer)({mJunctionOrigins(k)})
                Do While queue.Count > 0 AndAlso Not came.ContainsKey(mJunctionOrigins(k + 1))
                    Dim at As Integer = queue.Dequeue()
                    For Each s As Integer() In Net.StepsFrom(at, FlowMethod).Where(Function(st) Not came.ContainsKey(st(1)) AndAlso Passes(st(0), st(2) = 1))
                        came(s(1)) = {at, s(0)}
                        queue.Enqueue(s(1))
                    Next
                Loop
                If Not came.ContainsKey(mJunctionOrigins(k + 1)) Then
                    JunctionEIDs = New EnumNetEID : EdgeEIDs = New EnumNetEID
                    Return
                End If
                Dim pathJ As New List(Of Integer), pathE As New List(Of Integer)
                Dim x As Integer = mJunctionOrigins(k + 1)
                Do While x <> mJunctionOrigins(k)
                    pathJ.Insert(0, x) : pathE.Insert(0, came(x)(1))
                    x = came(x)(0)
                Loop
                If j.Items.Count = 0 Then j.Items.Add(x)
                j.Items.AddRange(pathJ) : e.Items.AddRange(pathE)
            Next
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
    ''' <summary>The network element nearest to a point, within the snap tolerance.</summary>
    Public Class PointToEID
        Implements IPointToEID
        Public Property SourceMap As IMap Implements IPointToEID.SourceMap
        Public Property GeometricNetwork As IGeometricNetwork Implements IPointToEID.GeometricNetwork
        Public Property SnapTolerance As Double Implements IPointToEID.SnapTolerance
        Public Sub GetNearestJunction(ByVal Location As IPoint, ByRef NearestJunctionEID As Integer, ByRef NearestLocation As IPoint) Implements IPointToEID.GetNearestJunction
            NearestJunctionEID = CType(GeometricNetwork, MemGeometricNetwork).NearestJunction(Location, SnapTolerance)
            NearestLocation = If(NearestJunctionEID = 0, Nothing, CType(GeometricNetwork, MemGeometricNetwork).JunctionPoint(NearestJunctionEID))
        End Sub
        Public Sub GetNearestEdge(ByVal Location As IPoint, ByRef NearestEdgeEID As Integer, ByRef NearestLocation As IPoint, ByRef Percent As Double) Implements IPointToEID.GetNearestEdge
            NearestLocation = New Point
            NearestEdgeEID = CType(GeometricNetwork, MemGeometricNetwork).NearestEdge(Location, SnapTolerance, NearestLocation, Percent)
            If NearestEdgeEID = 0 Then NearestLocation = Nothing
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
    ''' class and object id order) from the junction at its first point to the one at its last, in
    ''' digitized direction; each distinct end point is a junction (ids from 1), a point of the
    ''' network's junction class <c>name_Junctions</c> (held by the network, not a dataset of the
    ''' workspace). Its one weight, DivergenceFlag, is each edge's DIVERGENCE value (0 where its
    ''' class has no such field); TraceFlowSolver traces on it.
    ''' </summary>
    Public Class MemGeometricNetwork
        Implements IGeometricNetwork, INetwork, INetElements, INetSchema, IDataset
        Friend Class NetEdge
            Friend ClassID, OID, FromJ, ToJ As Integer
            Friend Weight As Double
        End Class
        Private ReadOnly mWorkspace As MemWorkspace
        Private ReadOnly mName As String
        Private ReadOnly mClasses As IFeatureClass()
        Friend ReadOnly Edges As New List(Of NetEdge)
        Private ReadOnly mJunctions As New List(Of IPoint)
        Private ReadOnly mJunctionClass As MemFeatureClass
        Private ReadOnly mJunctionOIDs As New List(Of Integer)
        Private ReadOnly mWeight As New NetWeight

        Friend Sub New(ByVal ws As MemWorkspace, ByVal sName As String, ByVal classes As IFeatureClass())
            mWorkspace = ws : mName = sName : mClasses = classes
            For Each fc As IFeatureClass In classes
                Dim iDiv As Integer = fc.FindField("DIVERGENCE")
                Dim cur As IFeatureCursor = fc.Search(Nothing, False)
                Dim f As IFeature = cur.NextFeature
                Do Until f Is Nothing
                    Dim c As ICurve = CType(f.Shape, ICurve)
                    Dim w As Object = If(iDiv >= 0, f.Value(iDiv), Nothing)
                    Edges.Add(New NetEdge With {.ClassID = fc.ObjectClassID, .OID = f.OID, .FromJ = Junction(c.FromPoint), .ToJ = Junction(c.ToPoint),
                                                .Weight = If(IsNumeric(w), CDbl(w), 0)})
                    f = cur.NextFeature
                Loop
            Next
            Dim flds As IFieldsEdit = New Fields
            Dim g As IFieldEdit = New Field
            Dim gd As IGeometryDefEdit = New GeometryDef
            gd.GeometryType_2 = esriGeometryType.esriGeometryPoint
            g.Name_2 = "SHAPE" : g.Type_2 = esriFieldType.esriFieldTypeGeometry : g.GeometryDef_2 = gd
            flds.AddField(g)
            mJunctionClass = New MemFeatureClass(ws, sName & "_Junctions", flds, "SHAPE", esriFeatureType.esriFTSimpleJunction)
            For Each p As IPoint In mJunctions
                Dim jf As IFeature = mJunctionClass.CreateFeature()
                jf.Shape = p
                jf.Store()
                mJunctionOIDs.Add(jf.OID)
            Next
        End Sub

        Private Function JunctionAt(ByVal p As IPoint) As Integer
            Return mJunctions.FindIndex(Function(j) Math.Abs(j.X - p.X) < 0.000000001 AndAlso Math.Abs(j.Y - p.Y) < 0.000000001) + 1
        End Function
        ''' <summary>The junction at the point, made when there is none yet.</summary>
        Private Function Junction(ByVal p As IPoint) As Integer
            If JunctionAt(p) = 0 Then mJunctions.Add(p)
            Return JunctionAt(p)
        End Function
        Friend Function JunctionPoint(ByVal EID As Integer) As IPoint
            Return mJunctions(EID - 1)
        End Function

        ''' <summary>The steps out of junction j in the flow method: {edge id, next junction, 1 when the
        ''' step runs against the edge's digitized direction}.</summary>
        Friend Function StepsFrom(ByVal j As Integer, ByVal method As esriFlowMethod) As List(Of Integer())
            Dim steps As New List(Of Integer())
            For e As Integer = 1 To Edges.Count
                If Edges(e - 1).ToJ = j AndAlso method <> esriFlowMethod.esriFMDownstream Then steps.Add({e, Edges(e - 1).FromJ, 1})
                If Edges(e - 1).FromJ = j AndAlso method <> esriFlowMethod.esriFMUpstream Then steps.Add({e, Edges(e - 1).ToJ, 0})
            Next
            Return steps
        End Function

        ''' <summary>The junction nearest to the point within the tolerance; 0 when there is none.</summary>
        Friend Function NearestJunction(ByVal p As IPoint, ByVal tolerance As Double) As Integer
            Dim best As Integer = 0, dBest As Double = tolerance
            For j As Integer = 1 To mJunctions.Count
                Dim d As Double = Math.Sqrt((mJunctions(j - 1).X - p.X) ^ 2 + (mJunctions(j - 1).Y - p.Y) ^ 2)
                If d <= dBest Then best = j : dBest = d
            Next
            Return best
        End Function
        ''' <summary>The edge nearest to the point within the tolerance (0 when there is none), with
        ''' the nearest point on it and how far along it that lies (0 to 1).</summary>
        Friend Function NearestEdge(ByVal p As IPoint, ByVal tolerance As Double, ByVal nearest As IPoint, ByRef percent As Double) As Integer
            Dim best As Integer = 0, dBest As Double = tolerance
            For e As Integer = 1 To Edges.Count
                Dim fc As IFeatureClass = mClasses.First(Function(c) c.ObjectClassID = Edges(e - 1).ClassID)
                Dim onEdge As New Point, along, d As Double, right As Boolean
                CType(fc.GetFeature(Edges(e - 1).OID).Shape, ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, p, True, onEdge, along, d, right)
                If d <= dBest Then
                    best = e : dBest = d : percent = along
                    nearest.PutCoords(onEdge.X, onEdge.Y)
                End If
            Next
            Return best
        End Function

        Public ReadOnly Property Network As INetwork Implements IGeometricNetwork.Network
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property ClassesByType(ByVal FeatureType As esriFeatureType) As IEnumFeatureClass Implements IGeometricNetwork.ClassesByType
            Get
                Select Case FeatureType
                    Case esriFeatureType.esriFTSimpleEdge : Return New FeatureClassEnum(mClasses)
                    Case esriFeatureType.esriFTSimpleJunction : Return New FeatureClassEnum({mJunctionClass})
                    Case Else : Return New FeatureClassEnum(New IFeatureClass() {})
                End Select
            End Get
        End Property
        ''' <summary>The junction at the point; 0 when there is none.</summary>
        Public ReadOnly Property JunctionElement(ByVal Point As IPoint) As Integer Implements IGeometricNetwork.JunctionElement
            Get
                Return JunctionAt(Point)
            End Get
        End Property
        Public Function GetEID(ByVal UserClassID As Integer, ByVal UserID As Integer, ByVal UserSubID As Integer, ByVal ElementType As esriElementType) As Integer Implements INetElements.GetEID
            If ElementType = esriElementType.esriETJunction Then
                Return If(UserClassID = mJunctionClass.ObjectClassID, mJunctionOIDs.IndexOf(UserID) + 1, 0)
            End If
            Return Edges.FindIndex(Function(e) e.ClassID = UserClassID AndAlso e.OID = UserID) + 1
        End Function
        ''' <summary>The class and object id of an edge's feature, or of a junction's point.</summary>
        Public Sub QueryIDs(ByVal EID As Integer, ByVal ElementType As esriElementType, ByRef UserClassID As Integer, ByRef UserID As Integer, ByRef UserSubID As Integer) Implements INetElements.QueryIDs
            UserClassID = 0 : UserID = 0 : UserSubID = 0
            If ElementType = esriElementType.esriETEdge AndAlso EID >= 1 AndAlso EID <= Edges.Count Then
                UserClassID = Edges(EID - 1).ClassID : UserID = Edges(EID - 1).OID
            ElseIf ElementType = esriElementType.esriETJunction AndAlso EID >= 1 AndAlso EID <= mJunctions.Count Then
                UserClassID = mJunctionClass.ObjectClassID : UserID = mJunctionOIDs(EID - 1)
            End If
        End Sub
        Public ReadOnly Property WeightCount As Integer Implements INetSchema.WeightCount
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property Weight(ByVal WeightID As Integer) As INetWeight Implements INetSchema.Weight
            Get
                Return If(WeightID = 0, mWeight, Nothing)
            End Get
        End Property
        Public ReadOnly Property WeightByName(ByVal WeightName As String) As INetWeight Implements INetSchema.WeightByName
            Get
                Return If(String.Equals(WeightName, mWeight.WeightName, StringComparison.OrdinalIgnoreCase), mWeight, Nothing)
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
    ''' <summary>The network's one weight, DivergenceFlag (its values are held by the network's edges).</summary>
    Public Class NetWeight
        Implements INetWeight
        Public ReadOnly Property WeightName As String Implements INetWeight.WeightName
            Get
                Return "DivergenceFlag"
            End Get
        End Property
    End Class
End Namespace

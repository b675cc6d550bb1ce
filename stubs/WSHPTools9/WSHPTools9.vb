' Stand-in for the WSHPTools9 parameter library, which can't be had here (README: stubs): WshParam
' hands a parameter field to its operator, and the operators (made by CreateObject from the ProgID
' the configuration names in CUSTOPNAME) compute the value from the point feature and its layers.
' The supporting data holds the point feature under "PFEATURE"; the value goes to the field's Value.
Imports System.Runtime.InteropServices
Imports ApFramework9
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace WSHPTools9
    Public Interface IWshParamOp
        ''' <summary>The value of parameter p for the feature in dSupportingData("PFEATURE").</summary>
        Function Evaluate(ByVal p As WshParam, ByVal cApFields As ApFields, ByVal dSupportingData As dCollection) As String
    End Interface

    ''' <summary>A parameter: its field name (sKeys), its computation method and its operator.</summary>
    Public Class WshParam
        Public sKeys As String = ""
        Public sCompMethod As String = ""
        Public pOperator As IWshParamOp
        Public Sub init(ByVal sName As String, ByVal sCompMethod As String)
            sKeys = sName
            Me.sCompMethod = If(sCompMethod, "")
        End Sub
        ''' <summary>Computes the value, stores it in the field named sKeys and returns it.</summary>
        Public Function Evaluate(ByVal pGeometry As Object, ByVal cApFields As ApFields, ByVal bSilent As Boolean, ByVal sMsg As String,
                                 ByVal dSupportingData As dCollection, ByVal pOther As Object) As String
            Dim s As String = pOperator.Evaluate(Me, cApFields, dSupportingData)
            Dim f As ApField = Field(cApFields)
            If f IsNot Nothing Then f.Value = s
            Return s
        End Function
        ''' <summary>The field this parameter computes.</summary>
        Public Function Field(ByVal cApFields As ApFields) As ApField
            Return cApFields.GetApFieldByName(sKeys)
        End Function
    End Class

    ''' <summary>Kept by the callers for the library's extraction settings; it holds none here.</summary>
    Public Class ExtractParams
    End Class

    ''' <summary>The point's X or Y (COMPMETHOD X or Y).</summary>
    <ProgId("WSHPTools9.PointCoordinate")>
    Public Class PointCoordinate
        Implements IWshParamOp
        Public Function Evaluate(ByVal p As WshParam, ByVal cApFields As ApFields, ByVal dSupportingData As dCollection) As String Implements IWshParamOp.Evaluate
            Dim pt As IPoint = CType(CType(dSupportingData.GetValue("PFEATURE"), IFeature).ShapeCopy, IPoint)
            Select Case UCase(p.sCompMethod)
                Case "X" : Return CStr(pt.X)
                Case "Y" : Return CStr(pt.Y)
            End Select
            Throw New COMException("Unknown method " & p.sCompMethod & " for " & p.sKeys)
        End Function
    End Class

    ''' <summary>The value of field COMPMETHOD of the first feature of the parameter's layer that
    ''' contains (or, for lines and points, lies nearest to) the point; "" when there is none.</summary>
    <ProgId("WSHPTools9.LayerValueAtPoint")>
    Public Class LayerValueAtPoint
        Implements IWshParamOp
        Public Function Evaluate(ByVal p As WshParam, ByVal cApFields As ApFields, ByVal dSupportingData As dCollection) As String Implements IWshParamOp.Evaluate
            Dim pt As IPoint = CType(CType(dSupportingData.GetValue("PFEATURE"), IFeature).ShapeCopy, IPoint)
            Dim f As ApField = p.Field(cApFields)
            If f Is Nothing OrElse f.ApLayers Is Nothing OrElse f.ApLayers.Count = 0 Then Throw New COMException("No layer for " & p.sKeys)
            Dim lyr As ApLayer = f.ApLayers.Cast(Of ApLayer)().First()
            Dim fc As IFeatureClass = CType(lyr.pLayer, IFeatureLayer).FeatureClass
            Dim iFld As Integer = fc.FindField(p.sCompMethod)
            If iFld < 0 Then Throw New COMException("Field " & p.sCompMethod & " not found in " & lyr.Name)
            Dim best As IFeature = Nothing, dBest As Double = Double.MaxValue
            Dim cur As IFeatureCursor = fc.Search(Nothing, False)
            Dim feat As IFeature = cur.NextFeature
            Do Until feat Is Nothing
                Dim d As Double = CType(feat.Shape, IProximityOperator).ReturnDistance(pt)
                If d < dBest Then best = feat : dBest = d
                feat = cur.NextFeature
            Loop
            If best Is Nothing OrElse (fc.ShapeType = esriGeometryType.esriGeometryPolygon AndAlso dBest > 0) Then Return ""
            Return CStr(best.Value(iFld))
        End Function
    End Class
End Namespace

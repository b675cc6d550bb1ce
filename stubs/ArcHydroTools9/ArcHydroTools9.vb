' Stand-in for the ArcHydroTools9 library, which can't be had here (README: stubs):
' clsGlobalParameter.GlobalParameterWk computes the watershed parameters the configuration names
' (each field's COMPMETHOD: AREA, PERIMETER, CENTROIDX, CENTROIDY) for the watershed polygons.
Imports System.Runtime.InteropServices
Imports ApFramework9
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ArcHydroTools9
    Public Class clsGlobalParameter
        ''' <summary>Writes each parameter field of cApFields for the selected watershed polygons
        ''' (all of them when none is selected) of the first polygon layer of apLayers; returns the
        ''' number of polygons written.</summary>
        Public Function GlobalParameterWk(ByVal pProgMgr As Object, ByVal apLayers As ApLayers, ByVal sConfigName As String, ByVal sTitle As String,
                                          ByVal bForExecute As Boolean, ByVal pTrack As Object, ByVal cApFields As ApFields, ByVal sDataPath As String,
                                          ByVal pMap As IMap, ByVal pApp As Object, ByVal sFunction As String, ByVal bSilent As Boolean) As Integer
            Dim lyr As IFeatureLayer = apLayers.Cast(Of ApLayer)().Select(Function(l) TryCast(l.pLayer, IFeatureLayer)).FirstOrDefault(
                Function(l) l IsNot Nothing AndAlso l.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon)
            If lyr Is Nothing Then Throw New COMException("No watershed polygon layer given.")
            Dim sel As ISelectionSet = CType(lyr, IFeatureSelection).SelectionSet
            Dim cur As ICursor = Nothing
            If sel IsNot Nothing AndAlso sel.Count > 0 Then sel.Search(Nothing, False, cur) Else cur = CType(lyr.FeatureClass, ITable).Search(Nothing, False)
            Dim n As Integer = 0
            Dim feat As IFeature = CType(cur.NextRow, IFeature)
            Do Until feat Is Nothing
                For Each f As ApField In cApFields
                    Dim i As Integer = feat.Fields.FindField(f.Name)
                    If i < 0 Then Continue For
                    Dim area As IArea = CType(feat.Shape, IArea)
                    Select Case UCase(f.GetAdditionalParams().GetValueString("COMPMETHOD"))
                        Case "AREA" : feat.Value(i) = area.Area
                        Case "PERIMETER" : feat.Value(i) = CType(feat.Shape, ICurve).Length
                        Case "CENTROIDX" : feat.Value(i) = area.Centroid.X
                        Case "CENTROIDY" : feat.Value(i) = area.Centroid.Y
                    End Select
                Next
                feat.Store()
                n += 1
                feat = CType(cur.NextRow, IFeature)
            Loop
            Return n
        End Function
    End Class
End Namespace

' The host's Select Features tool, ArcMap's plain way to select: a click selects the features of the
' map's feature layers under it (within a few pixels), a box dragged on the map those it touches.
Public Class SelectFeaturesTool
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseTool
    ''' <summary>How near a feature must be to a click, in pixels.</summary>
    Private Const Tolerance As Integer = 3
    Private mApp As ESRI.ArcGIS.Framework.IApplication
    Private mX, mY As Integer

    Public Overrides Sub OnCreate(ByVal hook As Object)
        mApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        m_caption = "Select Features"
        m_name = m_caption
        m_category = "ArcMap"
        m_toolTip = "Select Features: click a feature, or drag a box"
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        mX = X : mY = Y
    End Sub

    ''' <summary>A new selection in each feature layer: the features that touch the box from the press
    ''' to here, or, for a click, the few pixels around it.</summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        If Button <> 1 Then Return
        Dim map As ESRI.ArcGIS.Carto.IMap = CType(mApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim t As ESRI.ArcGIS.Display.IDisplayTransformation = CType(map, ESRI.ArcGIS.Carto.IActiveView).ScreenDisplay.DisplayTransformation
        Dim d As Integer = If(Math.Abs(X - mX) <= Tolerance AndAlso Math.Abs(Y - mY) <= Tolerance, Tolerance, 0)
        Dim a As ESRI.ArcGIS.Geometry.IPoint = t.ToMapPoint(Math.Min(X, mX) - d, Math.Min(Y, mY) - d)
        Dim b As ESRI.ArcGIS.Geometry.IPoint = t.ToMapPoint(Math.Max(X, mX) + d, Math.Max(Y, mY) + d)
        Dim box As New ESRI.ArcGIS.Geometry.Envelope
        box.PutCoords(a.X, a.Y, b.X, b.Y)
        Dim filter As New ESRI.ArcGIS.Geodatabase.SpatialFilter With {.Geometry = box, .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects}
        For i As Integer = 0 To map.LayerCount - 1
            Dim fl As ESRI.ArcGIS.Carto.IFeatureLayer = TryCast(map.Layer(i), ESRI.ArcGIS.Carto.IFeatureLayer)
            If fl Is Nothing OrElse fl.FeatureClass Is Nothing OrElse Not TypeOf fl Is ESRI.ArcGIS.Carto.IFeatureSelection Then Continue For
            CType(fl, ESRI.ArcGIS.Carto.IFeatureSelection).SelectFeatures(filter, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
        Next
    End Sub
End Class

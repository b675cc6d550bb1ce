' Stand-in for the ApHydro helper library (ESRI.APWR.ApHydro), part of the stand-ins for the host
' (README: stubs): raster environment and statistics, domain and subtype codes, unit factors, and
' the delineation operators as the commands call them. Every member reports a failure through its
' ByRef message, as the callers read it. What needs Spatial Analyst or a geoprocessing tool
' (value attribute tables, field calculation, watershed delineation) is refused here with a
' message that says so.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst

Namespace ESRI.APWR.ApHydro

    Friend Module Refusals
        Friend Const NoSpatialAnalyst As String = "The Spatial Analyst licence is not available: raster analysis can't run here."
        Friend Const NoTool As String = "The geoprocessing tool is not available here."

        ''' <summary>The in-memory raster behind a raster, raster dataset or raster layer; Nothing for anything else.</summary>
        Friend Function RasterOf(ByVal o As Object) As MemRaster
            If TypeOf o Is IRasterLayer Then o = CType(o, IRasterLayer).Raster
            Return TryCast(o, MemRaster)
        End Function
    End Module

    Public Class RasterHelper
        ''' <summary>A new default analysis environment with the raster's cell size and extent; Nothing and a message when it is not a raster.</summary>
        Public Shared Function SetNewDefaultEnvironment(ByVal pGeoDataset As Object, ByRef sMsg As String) As IRasterAnalysisEnvironment
            Dim r As MemRaster = RasterOf(pGeoDataset)
            If r Is Nothing Then
                sMsg = "SetNewDefaultEnvironment: the input is not a raster."
                Return Nothing
            End If
            Return New ApFramework9.ApUtilsGen().SetAnalysisEnvironment(r)
        End Function

        ''' <summary>The raster's cell size; 0 and a message when it is not a raster.</summary>
        Public Shared Function GetMeanCellSize(ByVal pRaster As Object, ByRef sMsg As String) As Double
            Dim r As MemRaster = RasterOf(pRaster)
            If r Is Nothing Then
                sMsg = "GetMeanCellSize: the input is not a raster."
                Return 0
            End If
            Return r.CellSize
        End Function

        Public Shared Function GetRasterStatistics(ByVal pRaster As Object, ByRef sMsg As String) As IRasterStatistics
            Dim r As MemRaster = RasterOf(pRaster)
            If r Is Nothing Then
                sMsg = "GetRasterStatistics: the input is not a raster."
                Return Nothing
            End If
            Return New RasterStatistics(r)
        End Function

        ''' <summary>The value of the layer's raster at the point as text; "" and a message outside or on NoData.</summary>
        Public Shared Function GetCellValue(ByVal pPoint As IPoint, ByVal pRasterLayer As Object, ByRef sMsg As String) As String
            Dim r As MemRaster = RasterOf(pRasterLayer)
            Dim v As Double = If(r Is Nothing, Double.NaN, r.ValueAt(pPoint.X, pPoint.Y))
            If Double.IsNaN(v) Then
                sMsg = "No raster value at the point."
                Return ""
            End If
            Return CStr(v)
        End Function

        ''' <summary>A value attribute table is built by Spatial Analyst: refused here.</summary>
        Public Shared Function BuildVAT(ByVal sRasterPath As String, ByRef sMsg As String) As Boolean
            sMsg = NoSpatialAnalyst
            Return False
        End Function

        Public Shared Function MakePermanentGrid(ByVal pRaster As Object, ByVal sPath As String, ByVal sName As String, ByVal bOverwrite As Boolean, ByRef sMsg As String) As IRasterDataset
            Try
                Return New ApFramework9.ApUtilsGen().MakePermanentGrid(pRaster, sPath, sName)
            Catch ex As Exception
                sMsg = ex.Message
                Return Nothing
            End Try
        End Function
    End Class

    Public Class GDBHelper
        ''' <summary>Attribute indexes change nothing in memory: the field only has to exist.</summary>
        Public Shared Function AddFieldIndex(ByVal pTable As ITable, ByVal sField As String, ByRef sMsg As String) As Boolean
            If pTable.FindField(sField) < 0 Then
                sMsg = "AddFieldIndex: no field " & sField
                Return False
            End If
            Return True
        End Function

        ''' <summary>The CalculateField geoprocessing tool: refused here.</summary>
        Public Shared Function CalculateFieldGP(ByVal apLayer As ApFramework9.ApLayer, ByVal sTarget As String, ByVal sSource As String, ByRef sMsg As String) As Boolean
            sMsg = NoTool & " (CalculateField " & sTarget & " = " & sSource & ")"
            Return False
        End Function

        ''' <summary>The code whose name (or code) is sName; Nothing and a message when there is none.</summary>
        Public Shared Function ReturnCodedValueDomainCode(ByVal pDomain As ICodedValueDomain, ByVal sName As String, ByRef sMsg As String) As Object
            For i As Integer = 0 To pDomain.CodeCount - 1
                If String.Equals(pDomain.Name(i), sName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(pDomain.Value(i)), sName, StringComparison.OrdinalIgnoreCase) Then Return pDomain.Value(i)
            Next
            sMsg = "No code for " & sName & " in domain " & CType(pDomain, IDomain).Name
            Return Nothing
        End Function

        ''' <summary>The subtype code whose name is sName; -1 and a message when there is none.</summary>
        Public Shared Function ReturnSubTypeCode(ByVal pSubtypes As ISubtypes, ByVal sName As String, ByRef sMsg As String) As Integer
            Dim e As IEnumSubtype = pSubtypes.Subtypes
            e.Reset()
            Dim code As Integer
            Dim s As String = e.Next(code)
            While s IsNot Nothing
                If String.Equals(s, sName, StringComparison.OrdinalIgnoreCase) Then Return code
                s = e.Next(code)
            End While
            sMsg = "No subtype " & sName
            Return -1
        End Function

        Public Shared Function ReturnGPMessages(ByVal pResult As IGeoProcessorResult) As String
            If pResult Is Nothing Then Return ""
            Return String.Join(vbCrLf, Enumerable.Range(0, pResult.MessageCount).Select(Function(i) pResult.GetMessage(i)))
        End Function

        ''' <summary>Meters per unit of the dataset's coordinate system; 1 when it has no linear unit.</summary>
        Public Shared Function ReturnMetersPerLinearUnit(ByVal pDataset As Object, ByRef sMsg As String) As Double
            Dim gds As IGeoDataset = TryCast(pDataset, IGeoDataset)
            Dim pcs As IProjectedCoordinateSystem = If(gds Is Nothing, Nothing, TryCast(gds.SpatialReference, IProjectedCoordinateSystem))
            If pcs Is Nothing OrElse pcs.CoordinateUnit Is Nothing Then Return 1
            Return pcs.CoordinateUnit.MetersPerUnit
        End Function

        ''' <summary>The same factor: the dataset's linear unit in meters (the map is not needed here).</summary>
        Public Shared Function ReturnLinearUnitFactor(ByVal pDataset As Object, ByVal pMap As IMap, ByRef sMsg As String) As Double
            Return ReturnMetersPerLinearUnit(pDataset, sMsg)
        End Function

        ''' <summary>Meters per z unit of the dataset's spatial reference; 1 and a message when it has no z unit.</summary>
        Public Shared Function ReturnZUnitFactor(ByVal pDataset As Object, ByVal pMap As IMap, ByRef sMsg As String) As Double
            Dim gds As IGeoDataset = TryCast(pDataset, IGeoDataset)
            Dim sr As ISpatialReference = If(gds Is Nothing, Nothing, gds.SpatialReference)
            If sr Is Nothing OrElse sr.ZCoordinateUnit Is Nothing Then
                sMsg = "The spatial reference has no z unit."
                Return 1
            End If
            Return sr.ZCoordinateUnit.MetersPerUnit
        End Function
    End Class

    ''' <summary>Watershed delineation runs on Spatial Analyst: refused here with the licence message.</summary>
    Public Class ArcHydroOp
        Public Function WatershedDelineateForPoints(ByVal pWorkspace As IWorkspace, ByVal pPoints As Object, ByVal pFlowDir As Object, ByRef sMsg As String) As IGeometry
            sMsg = NoSpatialAnalyst
            Return Nothing
        End Function
        Public Function WatershedDelineateForPolygons(ByVal pWorkspace As IWorkspace, ByVal pPolygons As Object, ByVal pFlowDir As Object, ByRef sMsg As String) As IGeometry
            sMsg = NoSpatialAnalyst
            Return Nothing
        End Function
        Public Shared Function WshDelineateFromSourceGeo(ByVal pWorkspace As IWorkspace, ByVal pFlowDir As Object, ByVal pSource As Object, ByRef sMsg As String) As IGeometry
            sMsg = NoSpatialAnalyst
            Return Nothing
        End Function
    End Class

End Namespace

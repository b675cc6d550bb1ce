' Stand-in for ESRI.ArcGIS.Geoprocessing, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs): GPUtilities opens datasets from their path strings.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing
    Public Interface IGPUtilities
        Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass
        Function OpenRasterDatasetFromString(ByVal catalogPath As String) As IRasterDataset
    End Interface

    Public Class GPUtilities
        Implements IGPUtilities
        Public Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass Implements IGPUtilities.OpenFeatureClassFromString
            Dim ds As IDataset = DataSource.Open(catalogPath, True)
            If Not TypeOf ds Is IFeatureClass Then Throw New Runtime.InteropServices.COMException("Not a feature class: " & catalogPath)
            Return CType(ds, IFeatureClass)
        End Function
        Public Function OpenRasterDatasetFromString(ByVal catalogPath As String) As IRasterDataset Implements IGPUtilities.OpenRasterDatasetFromString
            Dim ds As IDataset = DataSource.Open(catalogPath, True)
            If Not TypeOf ds Is IRasterDataset Then Throw New Runtime.InteropServices.COMException("Not a raster dataset: " & catalogPath)
            Return CType(ds, IRasterDataset)
        End Function
    End Class
    Public Class GPUtilitiesClass : Inherits GPUtilities
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Interface IRaster
    End Interface
    Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
    End Interface
End Namespace

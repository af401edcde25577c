' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.DataSourcesRaster のインターフェース (このプロジェクトのコードが呼ぶものだけ)
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Interface IRasterWorkspace
        Function OpenRasterDataset(ByVal name As String) As IRasterDataset
    End Interface

    Public Interface IRasterWorkspace2
        Inherits IRasterWorkspace
        Function CreateRasterDataset(ByVal name As String, ByVal format As String, ByVal origin As IPoint, ByVal columnCount As Integer, ByVal rowCount As Integer, ByVal cellSizeX As Double, ByVal cellSizeY As Double, ByVal numBands As Integer, ByVal pixelType As rstPixelType, ByVal spatialReference As ISpatialReference, ByVal permanent As Boolean) As IRasterDataset
    End Interface

End Namespace

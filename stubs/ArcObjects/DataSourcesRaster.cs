// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.DataSourcesRaster (ラスタ フォルダのファクトリと DblPnt)
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesFile;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    /// <summary>
    /// Like the shapefile factory here, this opens any folder and reads workspace.json, not raster
    /// files as ArcGIS does.
    /// </summary>
    public class RasterWorkspaceFactoryClass : ShapefileWorkspaceFactoryClass { }
    public class RasterWorkspaceFactory : RasterWorkspaceFactoryClass { }

    public class DblPntClass : PntClass { }
    public class DblPnt : DblPntClass { }
}

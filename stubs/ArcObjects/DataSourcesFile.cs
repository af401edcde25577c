// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.DataSourcesFile のワークスペース ファクトリ (フォルダ。中身は workspace.json)
using System;
using System.IO;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesFile
{
    public class ShapefileWorkspaceFactoryClass : WorkspaceFactoryBase
    {
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriFileSystemWorkspace; } }
        internal override string DataFile(string path) { return Path.Combine(path, "workspace.json"); }
        public override bool IsWorkspace(string fileName) { return Directory.Exists(fileName); }
        public override IWorkspace OpenFromFile(string fileName, int hWnd)
        {
            if (!IsWorkspace(fileName)) throw new System.Runtime.InteropServices.COMException("フォルダがありません: " + fileName);
            // Any existing folder opens, and its datasets come from its workspace.json rather than
            // from shapefiles in the folder, unlike ArcGIS.
            return new WorkspaceClass(this, Path.GetFullPath(fileName), DataFile(fileName), WorkspaceType, null, true);
        }
    }
    public class ShapefileWorkspaceFactory : ShapefileWorkspaceFactoryClass { }

    public class TinWorkspaceFactoryClass : ShapefileWorkspaceFactoryClass { }
    public class TinWorkspaceFactory : TinWorkspaceFactoryClass { }
}

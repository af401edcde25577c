// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.DataSourcesGDB のワークスペース ファクトリ
// ファイル ジオデータベース: .gdb フォルダ (中身は workspace.json)、パーソナル ジオデータベース: .mdb ファイル (中身の JSON)、
// SDE: 接続プロパティ (DATABASE、なければ INSTANCE) が指すローカル フォルダ (中身は workspace.json)
using System;
using System.IO;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    public class FileGDBWorkspaceFactoryClass : WorkspaceFactoryBase
    {
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriLocalDatabaseWorkspace; } }
        internal override string NewPath(string parentDirectory, string name) { return Path.Combine(parentDirectory, name.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) ? name : name + ".gdb"); }
        internal override string DataFile(string path) { return Path.Combine(path, "workspace.json"); }
        public override bool IsWorkspace(string fileName) { return fileName.TrimEnd('/', '\\').EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) && Directory.Exists(fileName); }
    }
    public class FileGDBWorkspaceFactory : FileGDBWorkspaceFactoryClass { }

    public class AccessWorkspaceFactoryClass : WorkspaceFactoryBase
    {
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriLocalDatabaseWorkspace; } }
        internal override bool IsFolder { get { return false; } }
        internal override string NewPath(string parentDirectory, string name) { return Path.Combine(parentDirectory, name.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) ? name : name + ".mdb"); }
        internal override string DataFile(string path) { return path; }
        public override bool IsWorkspace(string fileName) { return fileName.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) && File.Exists(fileName); }
    }
    public class AccessWorkspaceFactory : AccessWorkspaceFactoryClass { }

    public class SdeWorkspaceFactoryClass : WorkspaceFactoryBase
    {
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriRemoteDatabaseWorkspace; } }
        internal override string DataFile(string path) { return Path.Combine(path, "workspace.json"); }
        /// <summary>接続ファイル (.sde) はその中に書かれたフォルダを指す</summary>
        internal static string Folder(string fileName) { return File.Exists(fileName) ? File.ReadAllText(fileName).Trim() : fileName; }
        public override IWorkspace OpenFromFile(string fileName, int hWnd)
        {
            string folder = Folder(fileName);
            return new WorkspaceClass(this, Path.GetFullPath(folder), DataFile(folder), WorkspaceType, null, true);
        }
        /// <summary>
        /// DATABASE, or INSTANCE when DATABASE is missing, is taken as a local folder path. ArcGIS
        /// connects to a database server instead.
        /// </summary>
        public override IWorkspace Open(IPropertySet connectionProperties, int hWnd)
        {
            string folder;
            try { folder = Convert.ToString(connectionProperties.GetProperty("DATABASE")); }
            catch (System.Runtime.InteropServices.COMException) { folder = Convert.ToString(connectionProperties.GetProperty("INSTANCE")); }
            return new WorkspaceClass(this, Path.GetFullPath(folder), DataFile(folder), WorkspaceType, connectionProperties, true);
        }
    }
    public class SdeWorkspaceFactory : SdeWorkspaceFactoryClass { }
}

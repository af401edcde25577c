// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Geodatabase のクラス。ワークスペース、フィーチャ データセット、フィーチャクラス、
// テーブル、フィールド、行、カーソル、クエリ フィルタ (コードが書く where 句)、空間フィルタ、インデックス、ラスタ、TIN。
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.DataSourcesFile;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>ワークスペース (ファイル / パーソナル / SDE ジオデータベース、フォルダ)</summary>
    public class WorkspaceClass : IWorkspace2, IFeatureWorkspace, IWorkspaceEdit, IDataset, IRasterWorkspaceEx, IRasterWorkspace2, ITinWorkspace
    {
        internal readonly WorkspaceData Data;
        internal readonly string Path_;
        internal readonly IWorkspaceFactory Factory;
        internal readonly esriWorkspaceType WsType;
        private readonly IPropertySet m_Props;
        private bool m_Editing;

        internal WorkspaceClass(IWorkspaceFactory factory, string path, string dataFile, esriWorkspaceType type, IPropertySet props, bool create)
        {
            Factory = factory;
            Path_ = path;
            WsType = type;
            m_Props = props;
            Data = WorkspaceData.Load(dataFile, factory.GetType().Name, create);
        }

        internal void Changed() { Data.Dirty = true; }
        internal void Save() { Data.Save(); }

        public string PathName { get { return Path_; } }
        public esriWorkspaceType Type { get { return WsType; } }
        esriDatasetType IDataset.Type { get { return esriDatasetType.esriDTAny; } }
        public IWorkspaceFactory WorkspaceFactory { get { return Factory; } }
        public IPropertySet ConnectionProperties { get { return m_Props; } }
        /// <summary>
        /// Always returns true, even if the folder or file has since been removed; ArcGIS reports
        /// whether the workspace still exists.
        /// </summary>
        public bool Exists() { return true; }

        public IEnumDatasetName get_DatasetNames(esriDatasetType datasetType)
        {
            return new EnumDatasetNameClass(TopLevel(datasetType).Select(d => (IDatasetName)new DatasetNameClass(this, d.Name, d.Type)));
        }
        public IEnumDataset get_Datasets(esriDatasetType datasetType)
        {
            return new EnumDatasetClass(TopLevel(datasetType).Select(d => OpenDataset(d)));
        }
        private IEnumerable<DatasetData> TopLevel(esriDatasetType t)
        {
            return Data.Datasets.Where(d => d.FeatureDataset == null && (t == esriDatasetType.esriDTAny || d.Type == t));
        }
        internal IDataset OpenDataset(DatasetData d)
        {
            switch (d.Type)
            {
                case esriDatasetType.esriDTFeatureDataset: return new FeatureDatasetClass(this, d);
                case esriDatasetType.esriDTRasterDataset: return new RasterDatasetClass(this, d);
                default: return new TableClass(this, d);
            }
        }
        public bool get_NameExists(esriDatasetType type, string name)
        {
            DatasetData d = Data.Find(name);
            return d != null && (type == esriDatasetType.esriDTAny || d.Type == type);
        }

        private DatasetData Need(string name, params esriDatasetType[] types)
        {
            DatasetData d = Data.Find(name);
            if (d == null || (types.Length > 0 && !types.Contains(d.Type)))
                throw new System.Runtime.InteropServices.COMException("データセットが見つかりません: " + name);
            return d;
        }
        public ITable OpenTable(string name) { return new TableClass(this, Need(name, esriDatasetType.esriDTTable, esriDatasetType.esriDTFeatureClass)); }
        public IFeatureClass OpenFeatureClass(string name) { return new TableClass(this, Need(name, esriDatasetType.esriDTFeatureClass)); }
        public IFeatureDataset OpenFeatureDataset(string name) { return new FeatureDatasetClass(this, Need(name, esriDatasetType.esriDTFeatureDataset)); }

        private void CheckNew(string name)
        {
            if (string.IsNullOrEmpty(name) || Data.Find(name) != null)
                throw new System.Runtime.InteropServices.COMException("同じ名前のデータセットが既にあります: " + name);
        }

        public ITable CreateTable(string name, IFields fields, UID CLSID, UID EXTCLSID, string configKeyword)
        {
            CheckNew(name);
            DatasetData d = new DatasetData { Name = name, Type = esriDatasetType.esriDTTable, AliasName = name };
            TableClass.SetFields(d, fields, null);
            Data.Datasets.Add(d);
            Save();
            return new TableClass(this, d);
        }

        public IFeatureClass CreateFeatureClass(string name, IFields fields, UID CLSID, UID EXTCLSID, esriFeatureType featureType, string shapeFieldName, string configKeyword)
        {
            return CreateFeatureClassIn(null, name, fields, featureType, shapeFieldName);
        }

        internal IFeatureClass CreateFeatureClassIn(DatasetData fds, string name, IFields fields, esriFeatureType featureType, string shapeFieldName)
        {
            CheckNew(name);
            DatasetData d = new DatasetData { Name = name, Type = esriDatasetType.esriDTFeatureClass, AliasName = name, FeatureType = featureType, FeatureDataset = fds == null ? null : fds.Name };
            TableClass.SetFields(d, fields, shapeFieldName);
            FieldData shape = d.Fields.FirstOrDefault(f => f.Type == esriFieldType.esriFieldTypeGeometry);
            if (shape == null) throw new System.Runtime.InteropServices.COMException("ジオメトリ フィールドがありません: " + name);
            d.ShapeFieldName = shape.Name;
            d.ShapeType = shape.GeometryDef.GeometryType;
            d.SpatialReference = shape.GeometryDef.SpatialReference ?? (fds == null ? null : fds.SpatialReference);
            if (shape.GeometryDef.SpatialReference == null) shape.GeometryDef.SpatialReference = d.SpatialReference;
            Data.Datasets.Add(d);
            Save();
            return new TableClass(this, d);
        }

        public IFeatureDataset CreateFeatureDataset(string name, ISpatialReference spatialReference)
        {
            CheckNew(name);
            DatasetData d = new DatasetData { Name = name, Type = esriDatasetType.esriDTFeatureDataset, SpatialReference = SpatialReferenceClass.ToData(spatialReference) };
            Data.Datasets.Add(d);
            Save();
            return new FeatureDatasetClass(this, d);
        }

        public void StopEditOperation() { Save(); }
        /// <summary>
        /// Saves even when saveEdits is false, whereas ArcGIS discards the session's edits in that
        /// case.
        /// </summary>
        public void StopEditing(bool saveEdits) { m_Editing = false; Save(); }

        // IDataset (ワークスペース自身)
        public string Name { get { return System.IO.Path.GetFileName(Path_ ?? ""); } }
        public IWorkspace Workspace { get { return this; } }
        public IName FullName { get { return new WorkspaceNameClass { PathName = Path_, WorkspaceFactoryProgID = FactoryProgID(Factory), ConnectionProperties = m_Props }; } }
        public bool CanDelete() { return true; }
        /// <summary>ワークスペースの中身を消す</summary>
        public void Delete() { Data.Datasets.Clear(); Save(); }

        internal static string FactoryProgID(IWorkspaceFactory f)
        {
            string n = f.GetType().Name;
            if (n.EndsWith("Class")) n = n.Substring(0, n.Length - 5);
            string ns = f.GetType().Namespace.Replace("ESRI.ArcGIS.", "esri");
            return ns + "." + n + ".1";
        }

        // ラスタ
        public IRasterDataset CreateRasterDataset(string name, int numBands, rstPixelType pixelType, IRasterStorageDef storageDef, string keywords, IRasterDef rasterDef, IGeometryDef geometryDef)
        {
            CheckNew(name);
            RasterStorageDefClass sd = storageDef as RasterStorageDefClass;
            DatasetData d = new DatasetData
            {
                Name = name, Type = esriDatasetType.esriDTRasterDataset,
                SpatialReference = SpatialReferenceClass.ToData(rasterDef != null ? rasterDef.SpatialReference : null),
                Raster = new RasterData { Bands = numBands, PixelType = pixelType, Format = "FGDBR" }
            };
            if (sd != null && sd.CellSize != null) { d.Raster.CellX = sd.CellSize.X; d.Raster.CellY = sd.CellSize.Y; }
            if (sd != null && sd.Origin != null) { d.Raster.OriginX = sd.Origin.X; d.Raster.OriginY = sd.Origin.Y; }
            Data.Datasets.Add(d);
            Save();
            return new RasterDatasetClass(this, d);
        }
        /// <summary>
        /// The permanent flag is ignored and the dataset is always saved into the workspace data,
        /// whereas ArcGIS makes a temporary dataset when it is false.
        /// </summary>
        public IRasterDataset CreateRasterDataset(string name, string format, IPoint origin, int columnCount, int rowCount, double cellSizeX, double cellSizeY, int numBands, rstPixelType pixelType, ISpatialReference spatialReference, bool permanent)
        {
            CheckNew(name);
            RasterData r = new RasterData
            {
                Width = columnCount, Height = rowCount, Bands = numBands, PixelType = pixelType, Format = format,
                CellX = cellSizeX, CellY = cellSizeY, OriginX = origin.X, OriginY = origin.Y + rowCount * cellSizeY
            };
            r.Values.AddRange(Enumerable.Repeat<double?>(null, columnCount * rowCount * numBands));
            DatasetData d = new DatasetData { Name = name, Type = esriDatasetType.esriDTRasterDataset, SpatialReference = SpatialReferenceClass.ToData(spatialReference), Raster = r };
            Data.Datasets.Add(d);
            Save();
            return new RasterDatasetClass(this, d);
        }
        public IRasterDataset OpenRasterDataset(string name) { return new RasterDatasetClass(this, Need(name, esriDatasetType.esriDTRasterDataset)); }
        // 名前はデータセット名か、CompleteName (ワークスペースのパス + 名前)
        public void DeleteRasterDataset(string name) { if (System.IO.Path.GetDirectoryName(name) == Path_) name = System.IO.Path.GetFileName(name); Data.Datasets.Remove(Need(name, esriDatasetType.esriDTRasterDataset)); Save(); }

        // TIN (フォルダの中の TIN)
        public ITin OpenTin(string name) { return TinClass.Load(System.IO.Path.Combine(Path_, name)); }
    }

    public class DatasetNameClass : IDatasetName, IName
    {
        private readonly WorkspaceClass m_Ws;
        internal DatasetNameClass(WorkspaceClass ws, string name, esriDatasetType type) { m_Ws = ws; Name = name; Type = type; WorkspaceName = (IWorkspaceName)((IDataset)ws).FullName; }
        public string Name { get; set; }
        public IWorkspaceName WorkspaceName { get; set; }
        public esriDatasetType Type { get; private set; }
        public object Open() { return m_Ws.OpenDataset(m_Ws.Data.Find(Name)); }
    }

    public class EnumDatasetNameClass : IEnumDatasetName
    {
        private readonly List<IDatasetName> m_Items; private int m_Pos;
        internal EnumDatasetNameClass(IEnumerable<IDatasetName> items) { m_Items = items.ToList(); }
        public IDatasetName Next() { return m_Pos < m_Items.Count ? m_Items[m_Pos++] : null; }
        public void Reset() { m_Pos = 0; }
    }

    public class EnumDatasetClass : IEnumDataset
    {
        private readonly List<IDataset> m_Items; private int m_Pos;
        internal EnumDatasetClass(IEnumerable<IDataset> items) { m_Items = items.ToList(); }
        public IDataset Next() { return m_Pos < m_Items.Count ? m_Items[m_Pos++] : null; }
        public void Reset() { m_Pos = 0; }
    }

    /// <summary>ワークスペース名 (接続先を表し、Open でワークスペースを開く)</summary>
    public class WorkspaceNameClass : IWorkspaceName, IName
    {
        public string PathName { get; set; }
        public string WorkspaceFactoryProgID { get; set; }
        public IPropertySet ConnectionProperties { get; set; }
        public esriWorkspaceType Type { get { return WorkspaceFactoryBase.ByProgID(WorkspaceFactoryProgID).WorkspaceType; } }
        public object Open()
        {
            IWorkspaceFactory f = WorkspaceFactoryBase.ByProgID(WorkspaceFactoryProgID);
            return string.IsNullOrEmpty(PathName) ? f.Open(ConnectionProperties, 0) : f.OpenFromFile(PathName, 0);
        }
    }
    public class WorkspaceName : WorkspaceNameClass { }

    /// <summary>ワークスペース ファクトリの共通部分</summary>
    public abstract class WorkspaceFactoryBase : IWorkspaceFactory
    {
        public abstract esriWorkspaceType WorkspaceType { get; }
        /// <summary>ワークスペースの中身を書くファイル</summary>
        internal abstract string DataFile(string path);
        internal virtual string NewPath(string parentDirectory, string name) { return Path.Combine(parentDirectory, name); }
        internal virtual bool IsFolder { get { return true; } }

        /// <summary>
        /// An existing workspace at that path is emptied and rewritten, whereas ArcGIS fails when
        /// the target already exists.
        /// </summary>
        public IWorkspaceName Create(string parentDirectory, string name, IPropertySet connectionProperties, int hWnd)
        {
            string path = NewPath(parentDirectory, name);
            if (IsFolder) Directory.CreateDirectory(path);
            WorkspaceData.Forget(DataFile(path));
            if (File.Exists(DataFile(path))) File.Delete(DataFile(path));
            new WorkspaceClass(this, path, DataFile(path), WorkspaceType, connectionProperties, true).Save();
            return new WorkspaceNameClass { PathName = path, WorkspaceFactoryProgID = WorkspaceClass.FactoryProgID(this), ConnectionProperties = connectionProperties };
        }
        public virtual IWorkspace OpenFromFile(string fileName, int hWnd)
        {
            if (!IsWorkspace(fileName)) throw new System.Runtime.InteropServices.COMException("ワークスペースを開けません: " + fileName);
            return new WorkspaceClass(this, Path.GetFullPath(fileName), DataFile(fileName), WorkspaceType, null, IsFolder);
        }
        public virtual IWorkspace Open(IPropertySet connectionProperties, int hWnd)
        {
            object db;
            try { db = connectionProperties.GetProperty("DATABASE"); }
            catch (System.Runtime.InteropServices.COMException) { throw new System.Runtime.InteropServices.COMException("接続プロパティに DATABASE がありません"); }
            return OpenFromFile(Convert.ToString(db), hWnd);
        }
        public virtual bool IsWorkspace(string fileName) { return File.Exists(DataFile(fileName)); }

        internal static IWorkspaceFactory ByProgID(string progID)
        {
            // Only the second dot-separated part is compared, so
            // "esriDataSourcesGDB.FileGDBWorkspaceFactory.1" gives "FileGDBWorkspaceFactory", and
            // a bare class name without dots also matches. Only the six names below are known;
            // ArcGIS resolves any registered ProgID.
            string n = (progID ?? "").Split('.').Length > 1 ? progID.Split('.')[1] : progID;
            switch (n)
            {
                case "AccessWorkspaceFactory": return new DataSourcesGDB.AccessWorkspaceFactoryClass();
                case "FileGDBWorkspaceFactory": return new DataSourcesGDB.FileGDBWorkspaceFactoryClass();
                case "SdeWorkspaceFactory": return new DataSourcesGDB.SdeWorkspaceFactoryClass();
                case "ShapefileWorkspaceFactory": return new ShapefileWorkspaceFactoryClass();
                case "RasterWorkspaceFactory": return new RasterWorkspaceFactoryClass();
                case "TinWorkspaceFactory": return new TinWorkspaceFactoryClass();
            }
            throw new System.Runtime.InteropServices.COMException("ワークスペース ファクトリがありません: " + progID);
        }
    }

    public class FeatureDatasetClass : IFeatureDataset, IGeoDataset, IFeatureClassContainer
    {
        internal readonly WorkspaceClass Ws; internal readonly DatasetData D;
        internal FeatureDatasetClass(WorkspaceClass ws, DatasetData d) { Ws = ws; D = d; }
        public string Name { get { return D.Name; } }
        public esriDatasetType Type { get { return D.Type; } }
        public IWorkspace Workspace { get { return Ws; } }
        public IName FullName { get { return new DatasetNameClass(Ws, D.Name, D.Type); } }
        private IEnumerable<DatasetData> Children { get { return Ws.Data.Datasets.Where(x => x.FeatureDataset == D.Name); } }
        public bool CanDelete() { return true; }
        public void Delete()
        {
            Ws.Data.Datasets.RemoveAll(x => x == D || x.FeatureDataset == D.Name);
            Ws.Save();
        }
        public IFeatureClass CreateFeatureClass(string name, IFields fields, UID CLSID, UID EXTCLSID, esriFeatureType featureType, string shapeFieldName, string configKeyword)
        {
            return Ws.CreateFeatureClassIn(D, name, fields, featureType, shapeFieldName);
        }
        public ISpatialReference SpatialReference { get { return SpatialReferenceClass.FromData(D.SpatialReference); } }
        public IEnvelope Extent { get { EnvelopeClass e = new EnvelopeClass(); foreach (DatasetData c in Children) e.Union(new TableClass(Ws, c).Extent); return e; } }
        public IFeatureClass get_Class(int index) { return new TableClass(Ws, Children.Where(c => c.Type == esriDatasetType.esriDTFeatureClass).ElementAt(index)); }
        public IEnumFeatureClass Classes { get { return new EnumFeatureClassClass(Children.Where(c => c.Type == esriDatasetType.esriDTFeatureClass).Select(c => (IFeatureClass)new TableClass(Ws, c))); } }
    }

    public class EnumFeatureClassClass : IEnumFeatureClass
    {
        private readonly List<IFeatureClass> m_Items; private int m_Pos;
        internal EnumFeatureClassClass(IEnumerable<IFeatureClass> items) { m_Items = items.ToList(); }
        public IFeatureClass Next() { return m_Pos < m_Items.Count ? m_Items[m_Pos++] : null; }
        public void Reset() { m_Pos = 0; }
    }
}

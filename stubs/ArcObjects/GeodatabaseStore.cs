// ArcGIS (ArcObjects) の代用: ジオデータベースの中身の保存形式。ワークスペースの中身は読める JSON として
// ワークスペースのパス (ファイル ジオデータベース・フォルダはその中の workspace.json、パーソナル ジオデータベースは .mdb そのもの、
// SDE は接続プロパティが指すローカル フォルダ) に書かれ、後の実行・テスト・人が読める。
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>
    /// Workspace contents are kept as one indented JSON file per workspace. A real file geodatabase
    /// or personal geodatabase instead stores its tables in its own binary or Access database
    /// format.
    /// </summary>
    internal class WorkspaceData
    {
        public string Kind;
        public List<DatasetData> Datasets = new List<DatasetData>();
        [JsonIgnore] public string File;
        [JsonIgnore] public DateTime Stamp;
        [JsonIgnore] public bool Dirty;

        public DatasetData Find(string name)
        {
            return Datasets.FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        private static readonly Dictionary<string, WorkspaceData> s_Cache = new Dictionary<string, WorkspaceData>(StringComparer.OrdinalIgnoreCase);

        static WorkspaceData()
        {
            AppDomain.CurrentDomain.ProcessExit += (s, e) => SaveAll();
        }

        /// <summary>書き込み待ちのものをすべて保存する</summary>
        public static void SaveAll()
        {
            lock (s_Cache) foreach (WorkspaceData d in s_Cache.Values.ToList()) if (d.Dirty) d.Save();
        }

        /// <summary>保存ファイルを読む (同じプロセスではキャッシュを共有し、ファイルが外で変わったら読み直す)。
        /// ないときに作るものは、最初の変更で書かれる。</summary>
        public static WorkspaceData Load(string file, string kind, bool createIfMissing)
        {
            lock (s_Cache)
            {
                file = Path.GetFullPath(file);
                WorkspaceData d;
                bool exists = System.IO.File.Exists(file);
                if (s_Cache.TryGetValue(file, out d) && (d.Dirty || !exists || System.IO.File.GetLastWriteTimeUtc(file) == d.Stamp))
                    return d;
                if (exists)
                    d = JsonConvert.DeserializeObject<WorkspaceData>(System.IO.File.ReadAllText(file), Settings) ?? new WorkspaceData();
                else if (createIfMissing)
                    d = new WorkspaceData { Kind = kind };
                else
                    throw new System.Runtime.InteropServices.COMException("ワークスペースがありません: " + file);
                d.Kind = kind;
                d.File = file;
                d.Stamp = exists ? System.IO.File.GetLastWriteTimeUtc(file) : DateTime.MinValue;
                s_Cache[file] = d;
                return d;
            }
        }

        public static void Forget(string file)
        {
            lock (s_Cache) s_Cache.Remove(Path.GetFullPath(file));
        }

        public static readonly JsonSerializerSettings Settings = new JsonSerializerSettings
        {
            NullValueHandling = NullValueHandling.Ignore,
            DateTimeZoneHandling = DateTimeZoneHandling.Unspecified,
        };

        /// <summary>
        /// In this stub, changes reach the disk only when Save or SaveAll runs, including SaveAll
        /// at process exit. A real geodatabase writes its edits to its own storage as they are
        /// stored.
        /// </summary>
        public void Save()
        {
            lock (s_Cache)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(File));
                System.IO.File.WriteAllText(File, JsonConvert.SerializeObject(this, Formatting.Indented, Settings));
                Stamp = System.IO.File.GetLastWriteTimeUtc(File);
                Dirty = false;
            }
        }
    }

    internal class DatasetData
    {
        public string Name;
        public esriDatasetType Type;
        public string FeatureDataset;
        public string AliasName;
        public esriGeometryType ShapeType;
        public string ShapeFieldName;
        public esriFeatureType FeatureType = esriFeatureType.esriFTSimple;
        public SpatialReferenceData SpatialReference;
        public List<FieldData> Fields = new List<FieldData>();
        public List<IndexData> Indexes = new List<IndexData>();
        public int NextOid = 1;
        public List<RowData> Rows = new List<RowData>();
        public RasterData Raster;
        public TinData Tin;
        public List<SymbolData> Symbols;
        public string OidFieldName { get { FieldData f = Fields.FirstOrDefault(x => x.Type == esriFieldType.esriFieldTypeOID); return f == null ? null : f.Name; } }
    }

    internal class FieldData
    {
        public string Name;
        public string AliasName;
        public esriFieldType Type;
        public int Length;
        public int Precision;
        public int Scale;
        public bool IsNullable = true;
        public bool Editable = true;
        public bool Required;
        public object DefaultValue;
        public GeometryDefData GeometryDef;
    }

    internal class GeometryDefData
    {
        public esriGeometryType GeometryType;
        public bool HasZ;
        public bool HasM;
        public SpatialReferenceData SpatialReference;
        public int GridCount;
        public List<double> GridSize = new List<double>();
        public int AvgNumPoints;
    }

    internal class IndexData
    {
        public string Name;
        public List<string> Fields = new List<string>();
        public bool IsUnique;
        public bool IsAscending = true;
    }

    internal class RowData
    {
        public int Oid;
        public Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public GeometryData Shape;
    }

    internal class SpatialReferenceData
    {
        public int Code;
        public string Name;
        public string Kind;
        public int VerticalCode;
    }

    /// <summary>ラスタ: 左上原点、行優先の値 (null は NoData)</summary>
    internal class RasterData
    {
        public int Width, Height, Bands = 1;
        public double OriginX, OriginY, CellX = 1, CellY = 1, ExtentWidth, ExtentHeight;
        public rstPixelType PixelType = rstPixelType.PT_FLOAT;
        public object NoData;
        public string Format;
        public List<double?> Values = new List<double?>();
    }

    /// <summary>アノテーション クラスの文字記号 (記号 ID、サイズ、マスク)</summary>
    internal class SymbolData
    {
        public int Id;
        public double Size;
        public string MaskStyle;
        public double MaskSize;
    }

    internal class TinData
    {
        public List<double[]> Points = new List<double[]>();
    }

    /// <summary>ジオメトリの保存形式</summary>
    internal class GeometryData
    {
        public esriGeometryType Type;
        public bool Z;
        public double[] Point;
        public List<PartData> Parts;

        internal class PartData
        {
            public List<double[]> P = new List<double[]>();
            public Dictionary<int, double[]> Arcs;
        }
    }
}

// ArcGIS (ArcObjects) の代用: ラスタ データセット、ピクセル ブロック、TIN
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public class PntClass : IPnt
    {
        public double X { get; set; }
        public double Y { get; set; }
        public void SetCoords(double x, double y) { X = x; Y = y; }
    }

    public class RasterDefClass : IRasterDef
    {
        public string Description { get; set; }
        public ISpatialReference SpatialReference { get; set; }
    }
    public class RasterDef : RasterDefClass { }

    public class RasterStorageDefClass : IRasterStorageDef
    {
        public IPnt CellSize { get; set; } = new PntClass();
        public IPnt Origin { get; set; } = new PntClass();
        public esriRasterCompressionType CompressionType { get; set; }
        public int PyramidLevel { get; set; }
    }
    public class RasterStorageDef : RasterStorageDefClass { }

    /// <summary>ピクセル ブロック: 面ごとに [列, 行] の配列</summary>
    public class PixelBlockClass : IPixelBlock3
    {
        private readonly Array[] m_Data;
        internal object NoData;
        public int Width { get; private set; }
        public int Height { get; private set; }
        internal PixelBlockClass(int w, int h, int planes)
        {
            Width = w; Height = h;
            m_Data = new Array[planes];
            // Every plane is a float[w, h] whatever the raster's pixel type, unlike ArcObjects,
            // which gives arrays of that type.
            for (int i = 0; i < planes; i++) m_Data[i] = new float[w, h];
        }
        public object get_PixelData(int plane) { return m_Data[plane]; }
        public void set_PixelData(int plane, object value) { m_Data[plane] = (Array)value; }
        internal rstPixelType? PixelType;
        /// <summary>
        /// The plane argument is ignored in this stub: one type covers the whole block, and Write
        /// then sets it on the raster, unlike ArcObjects, which keeps a type per plane.
        /// </summary>
        public void set_PixelType(int plane, rstPixelType value) { PixelType = value; }
        /// <summary>この値の画素を NoData とする (Write はその画素を書かない)</summary>
        public void Mask(object noDataValue) { NoData = noDataValue; }
    }

    public class RasterBandClass : IRasterBand, IRawPixels
    {
        private readonly RasterClass m_R;
        internal RasterBandClass(RasterClass r) { m_R = r; }
        public IPixelBlock CreatePixelBlock(IPnt size) { return m_R.CreatePixelBlock(size); }
        public void Write(IPnt tlc, IPixelBlock block) { m_R.Write(tlc, block); }
        public void Read(IPnt tlc, IPixelBlock block) { m_R.Read(tlc, block); }
    }

    /// <summary>ラスタ (書き込みでデータセットの値を変え、範囲の外へ書くと広がる)</summary>
    public class RasterClass : IRaster, IRasterEdit, IRasterProps, IRasterBandCollection
    {
        internal readonly RasterDatasetClass Ds;
        private RasterData R { get { return Ds.D.Raster; } }
        internal RasterClass(RasterDatasetClass ds) { Ds = ds; }
        public rstResamplingTypes ResampleMethod { get; set; }
        public IPixelBlock CreatePixelBlock(IPnt size) { return new PixelBlockClass((int)size.X, (int)size.Y, R.Bands); }

        public void Write(IPnt tlc, IPixelBlock block)
        {
            PixelBlockClass pb = (PixelBlockClass)block;
            if (pb.PixelType.HasValue) R.PixelType = pb.PixelType.Value;
            int x0 = (int)tlc.X, y0 = (int)tlc.Y;
            Grow(x0 + pb.Width, y0 + pb.Height);
            for (int b = 0; b < R.Bands; b++)
            {
                Array a = (Array)pb.get_PixelData(b);
                object mask = pb.NoData;
                for (int x = 0; x < pb.Width; x++)
                    for (int y = 0; y < pb.Height; y++)
                    {
                        object v = a.GetValue(x, y);
                        bool masked = mask != null && v != null && Convert.ToDouble(v) == Convert.ToDouble(mask);
                        // マスクした値の升は書かない (先に書いた値が残る)
                        if (masked) continue;
                        double? d = v == null || (R.NoData != null && Equals(Convert.ToDouble(v), Convert.ToDouble(R.NoData))) ? (double?)null : Convert.ToDouble(v);
                        R.Values[Index(b, x0 + x, y0 + y)] = d;
                    }
            }
            Ds.Ws.Changed();
        }

        public void Read(IPnt tlc, IPixelBlock block)
        {
            PixelBlockClass pb = (PixelBlockClass)block;
            for (int b = 0; b < R.Bands; b++)
            {
                float[,] a = new float[pb.Width, pb.Height];
                for (int x = 0; x < pb.Width; x++)
                    for (int y = 0; y < pb.Height; y++)
                    {
                        int cx = (int)tlc.X + x, cy = (int)tlc.Y + y;
                        double? v = cx < R.Width && cy < R.Height ? R.Values[Index(b, cx, cy)] : null;
                        a[x, y] = v.HasValue ? (float)v.Value : float.NaN;
                    }
                pb.set_PixelData(b, a);
            }
        }

        private int Index(int band, int x, int y) { return (band * R.Height + y) * R.Width + x; }

        private void Grow(int w, int h)
        {
            if (w <= R.Width && h <= R.Height) return;
            int nw = Math.Max(w, R.Width), nh = Math.Max(h, R.Height);
            List<double?> nv = Enumerable.Repeat<double?>(null, nw * nh * R.Bands).ToList();
            for (int b = 0; b < R.Bands; b++)
                for (int y = 0; y < R.Height; y++)
                    for (int x = 0; x < R.Width; x++)
                        nv[(b * nh + y) * nw + x] = R.Values[Index(b, x, y)];
            R.Width = nw; R.Height = nh; R.Values = nv;
        }

        public void Refresh() { Ds.Ws.Save(); }

        public IEnvelope Extent
        {
            get { EnvelopeClass e = new EnvelopeClass(); e.PutCoords(R.OriginX, R.OriginY - R.Height * R.CellY, R.OriginX + R.Width * R.CellX, R.OriginY); e.SpatialReference = SpatialReference; return e; }
            set
            {
                R.OriginX = value.XMin; R.OriginY = value.YMax;
                R.ExtentWidth = value.Width; R.ExtentHeight = value.Height;
                CellFromExtent();
            }
        }
        public int Height { get { return R.Height; } set { Grow(R.Width, value); CellFromExtent(); } }
        public int Width { get { return R.Width; } set { Grow(value, R.Height); CellFromExtent(); } }
        /// <summary>範囲が決まっていれば、セルの大きさは範囲 ÷ 行列数</summary>
        private void CellFromExtent()
        {
            if (R.ExtentWidth > 0 && R.Width > 0) R.CellX = R.ExtentWidth / R.Width;
            if (R.ExtentHeight > 0 && R.Height > 0) R.CellY = R.ExtentHeight / R.Height;
        }
        public object NoDataValue { get { return R.NoData; } set { R.NoData = value is Array ? ((Array)value).GetValue(0) : value; } }
        public rstPixelType PixelType { get { return R.PixelType; } set { R.PixelType = value; } }
        public ISpatialReference SpatialReference { get { return SpatialReferenceClass.FromData(Ds.D.SpatialReference); } set { Ds.D.SpatialReference = SpatialReferenceClass.ToData(value); } }
        public int Count { get { return R.Bands; } }
        /// <summary>
        /// The index is ignored in this stub, and the band returned reads and writes every band,
        /// unlike ArcObjects, which gives the band at that index.
        /// </summary>
        public IRasterBand Item(int index) { return new RasterBandClass(this); }
    }

    public class RasterDatasetClass : IRasterDataset2, IRasterDatasetEdit, IDataset, IGeoDataset, IRasterBandCollection, IRasterPyramid
    {
        internal readonly WorkspaceClass Ws; internal readonly DatasetData D;
        internal RasterDatasetClass(WorkspaceClass ws, DatasetData d) { Ws = ws; D = d; }
        public string CompleteName { get { return Path.Combine(Ws.PathName, D.Name); } }
        public string Format { get { return D.Raster.Format; } }
        public IRaster CreateFullRaster() { return new RasterClass(this); }
        /// <summary>
        /// The skip factor is ignored and no statistics are computed in this stub; it only saves
        /// the workspace.
        /// </summary>
        public void ComputeStats(int skipFactor) { Ws.Save(); }
        /// <summary>
        /// No pyramids are built in this stub; it only saves the workspace.
        /// </summary>
        public void Create() { Ws.Save(); }
        public int Count { get { return D.Raster.Bands; } }
        public IRasterBand Item(int index) { return new RasterBandClass(new RasterClass(this)); }
        public string Name { get { return D.Name; } }
        public esriDatasetType Type { get { return D.Type; } }
        public IWorkspace Workspace { get { return Ws; } }
        public IName FullName { get { return new DatasetNameClass(Ws, D.Name, D.Type); } }
        public bool CanDelete() { return true; }
        public void Delete() { Ws.Data.Datasets.Remove(D); Ws.Save(); }
        public ISpatialReference SpatialReference { get { return SpatialReferenceClass.FromData(D.SpatialReference); } }
        public IEnvelope Extent { get { return new RasterClass(this).Extent; } }
    }

    /// <summary>TIN: 面の点を集め、フォルダ (その中の tin.json) に保存する</summary>
    public class TinClass : ITinEdit
    {
        private TinData m_D = new TinData();
        private ISpatialReference m_SR;
        public IEnvelope Extent
        {
            get
            {
                EnvelopeClass e = new EnvelopeClass();
                if (m_D.Points.Count > 0) e.PutCoords(m_D.Points.Min(p => p[0]), m_D.Points.Min(p => p[1]), m_D.Points.Max(p => p[0]), m_D.Points.Max(p => p[1]));
                return e;
            }
        }
        /// <summary>
        /// The extent is ignored in this stub; Extent is worked out from the points added.
        /// </summary>
        public void InitNew(IEnvelope extent) { m_D = new TinData(); }
        public void SetSpatialReference(ISpatialReference spatialReference) { m_SR = spatialReference; }
        /// <summary>
        /// Only the vertices are kept in this stub, with no triangulation; type, tagValue and
        /// noDataValue are ignored.
        /// </summary>
        public void AddShapeZ(IGeometry shape, esriTinSurfaceType type, int tagValue, ref object noDataValue)
        {
            foreach (PointClass p in ((GeometryBase)shape).Vertices()) m_D.Points.Add(new[] { p.X, p.Y, p.Z });
        }
        /// <summary>
        /// The overwrite argument is ignored, and the spatial reference is not written to tin.json.
        /// </summary>
        public void SaveAs(string tinName, ref object overwrite)
        {
            Directory.CreateDirectory(tinName);
            File.WriteAllText(Path.Combine(tinName, "tin.json"), JsonConvert.SerializeObject(m_D, Formatting.Indented));
        }
        internal static TinClass Load(string path)
        {
            return new TinClass { m_D = JsonConvert.DeserializeObject<TinData>(File.ReadAllText(Path.Combine(path, "tin.json"))) };
        }
    }
    public class Tin : TinClass { }
}

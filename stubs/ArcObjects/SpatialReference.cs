// ArcGIS (ArcObjects) の代用: 空間参照 (コード・名前・ドメイン・分解能を持つ) と、ジオメトリの保存形式への変換
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geometry
{
    public class SpatialReferenceClass : IProjectedCoordinateSystem, IGeographicCoordinateSystem, IUnknownCoordinateSystem,
        ISpatialReferenceResolution, ISpatialReferenceTolerance, IClone
    {
        internal string Kind = "Unknown";
        public int FactoryCode { get; internal set; }
        public string Name { get; internal set; } = "Unknown";
        public IVerticalCoordinateSystem VerticalCoordinateSystem { get; set; }
        internal double FalseX, FalseY, XYUnits, FalseZ, ZUnits = 1, XMin, XMax, YMin, YMax, ZMin, ZMax;
        public double XYTolerance { get; set; } = 0.001;
        private double m_XYResolution = 0.0001;

        public void SetFalseOriginAndUnits(double falseX, double falseY, double xyUnits) { FalseX = falseX; FalseY = falseY; XYUnits = xyUnits; }
        public void SetZFalseOriginAndUnits(double falseZ, double zUnits) { FalseZ = falseZ; ZUnits = zUnits; }
        public void SetDomain(double xMin, double xMax, double yMin, double yMax) { XMin = xMin; XMax = xMax; YMin = yMin; YMax = yMax; }
        public void SetZDomain(double inZMin, double inZMax) { ZMin = inZMin; ZMax = inZMax; }
        /// <summary>座標系の範囲 (地理座標系は経緯度全体、投影座標系は原点から 10000 km) をドメインにする</summary>
        public void ConstructFromHorizon()
        {
            if (Kind == "Geographic") SetDomain(-180, 180, -90, 90);
            else SetDomain(-1e7, 1e7, -1e7, 1e7);
        }
        public void SetDefaultXYResolution() { m_XYResolution = Kind == "Geographic" ? 1e-9 : 0.0001; }
        public void SetDefaultXYTolerance() { XYTolerance = Kind == "Geographic" ? 8.983152841195215E-09 : 0.001; }
        public void SetMinimumXYTolerance() { XYTolerance = m_XYResolution * 2; }
        public IClone Clone() { return (IClone)MemberwiseClone(); }

        /// <summary>コードから名前を決める (日本の平面直角座標系・地理座標系、ほかは WKID)</summary>
        internal static SpatialReferenceClass Create(int code, string kind)
        {
            string name;
            if (code >= 2443 && code <= 2461) name = "JGD_2000_Japan_Zone_" + (code - 2442);
            else if (code >= 6669 && code <= 6687) name = "JGD_2011_Japan_Zone_" + (code - 6668);
            else if (code >= 30161 && code <= 30179) name = "Tokyo_Japan_Zone_" + (code - 30160);
            else if (code == 4612) name = "GCS_JGD_2000";
            else if (code == 6668 || code == 104020) name = "GCS_JGD_2011";
            else if (code == 4301) name = "GCS_Tokyo";
            else if (code == 4326) name = "GCS_WGS_1984";
            else if (code >= 32651 && code <= 32656) name = "WGS_1984_UTM_Zone_" + (code - 32600) + "N";
            else name = "WKID_" + code;
            return new SpatialReferenceClass { FactoryCode = code, Name = name, Kind = kind };
        }

        internal static SpatialReferenceData ToData(ISpatialReference sr)
        {
            SpatialReferenceClass s = sr as SpatialReferenceClass;
            if (s == null) return null;
            VerticalCoordinateSystemClass v = s.VerticalCoordinateSystem as VerticalCoordinateSystemClass;
            return new SpatialReferenceData { Code = s.FactoryCode, Name = s.Name, Kind = s.Kind, VerticalCode = v == null ? 0 : v.FactoryCode };
        }

        internal static ISpatialReference FromData(SpatialReferenceData d)
        {
            if (d == null) return null;
            SpatialReferenceClass s = new SpatialReferenceClass { FactoryCode = d.Code, Name = d.Name, Kind = d.Kind };
            if (d.VerticalCode != 0) s.VerticalCoordinateSystem = new VerticalCoordinateSystemClass(d.VerticalCode);
            return s;
        }
    }

    public class UnknownCoordinateSystemClass : SpatialReferenceClass { }
    public class UnknownCoordinateSystem : UnknownCoordinateSystemClass { }

    public class VerticalCoordinateSystemClass : IVerticalCoordinateSystem
    {
        /// <summary>
        /// Only code 5612 gets a real name here, and any other code gets a made-up "VCS_" name,
        /// whereas ArcObjects looks up the name that belongs to the code.
        /// </summary>
        public VerticalCoordinateSystemClass(int code) { FactoryCode = code; Name = code == 5612 ? "JGD_2000_vertical" : "VCS_" + code; }
        public string Name { get; private set; }
        public int FactoryCode { get; private set; }
    }

    public class SpatialReferenceEnvironmentClass : ISpatialReferenceFactory4
    {
        /// <summary>地理座標系のコード (4000 番台、JGD2011、ESRI の 104000 番台)</summary>
        internal static bool IsGeographic(int code) { return (code >= 4000 && code < 5000) || code == 6668 || (code >= 104000 && code < 105000); }
        public IProjectedCoordinateSystem CreateProjectedCoordinateSystem(int pcsType)
        {
            // Any positive code outside the geographic ranges is accepted here and, if Create does
            // not list it, named "WKID_" plus the code, whereas ArcObjects rejects codes it does
            // not know.
            if (pcsType <= 0 || IsGeographic(pcsType)) throw new ArgumentException("投影座標系のコードではありません: " + pcsType);
            return SpatialReferenceClass.Create(pcsType, "Projected");
        }
        public IGeographicCoordinateSystem CreateGeographicCoordinateSystem(int gcsType)
        {
            if (!IsGeographic(gcsType)) throw new ArgumentException("地理座標系のコードではありません: " + gcsType);
            return SpatialReferenceClass.Create(gcsType, "Geographic");
        }
        public IVerticalCoordinateSystem CreateVerticalCoordinateSystem(int vcsType) { return new VerticalCoordinateSystemClass(vcsType); }
    }
    public class SpatialReferenceEnvironment : SpatialReferenceEnvironmentClass { }

    /// <summary>ジオメトリと保存形式の変換</summary>
    internal static class GeometryIO
    {
        private static double[] P(PointClass p, bool z) { return z ? new[] { p.X, p.Y, p.Z } : new[] { p.X, p.Y }; }
        private static PointClass Pt(double[] a) { return new PointClass { X = a[0], Y = a[1], Z = a.Length > 2 ? a[2] : double.NaN }; }

        public static GeometryData ToData(IGeometry g)
        {
            if (g == null || g.IsEmpty) return null;
            GeometryBase b = (GeometryBase)g;
            GeometryData d = new GeometryData { Type = g.GeometryType, Z = b.ZAware };
            PointClass pt = g as PointClass;
            if (pt != null) { d.Point = P(pt, true); return d; }
            MultipointClass mp = g as MultipointClass;
            if (mp != null) { d.Parts = new List<GeometryData.PartData> { new GeometryData.PartData { P = mp.Pts.Select(p => P(p, b.ZAware)).ToList() } }; return d; }
            PolycurveBase pc = g as PolycurveBase;
            if (pc == null) throw new NotSupportedException("保存できないジオメトリです: " + g.GeometryType);
            d.Parts = pc.Parts.Select(part => new GeometryData.PartData
            {
                P = part.Pts.Select(p => P(p, b.ZAware)).ToList(),
                Arcs = part.Arcs.Count == 0 ? null : part.Arcs.ToDictionary(k => k.Key, k => new[] { k.Value.CX, k.Value.CY, k.Value.Ccw ? 1.0 : 0.0 })
            }).ToList();
            return d;
        }

        public static IGeometry FromData(GeometryData d, ISpatialReference sr)
        {
            if (d == null) return null;
            GeometryBase g;
            switch (d.Type)
            {
                case esriGeometryType.esriGeometryPoint: g = Pt(d.Point); break;
                case esriGeometryType.esriGeometryMultipoint: g = new MultipointClass { Pts = d.Parts[0].P.Select(Pt).ToList() }; break;
                default:
                    PolycurveBase pc = d.Type == esriGeometryType.esriGeometryPolygon ? (PolycurveBase)new PolygonClass() : new PolylineClass();
                    foreach (GeometryData.PartData part in d.Parts)
                    {
                        PathClass path = pc.NewPart();
                        path.Pts = part.P.Select(Pt).ToList();
                        if (part.Arcs != null) path.Arcs = part.Arcs.ToDictionary(k => k.Key, k => new ArcInfo { CX = k.Value[0], CY = k.Value[1], Ccw = k.Value[2] != 0 });
                        pc.Parts.Add(path);
                    }
                    g = pc;
                    break;
            }
            g.ZAware = d.Z;
            g.SpatialReference = sr;
            return g;
        }
    }
}

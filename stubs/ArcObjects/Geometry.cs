// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Geometry のクラス。点・マルチポイント・ライン・ポリゴン (パート、リング、Z)、
// エンベロープ、線分と円弧を持ち、コードが呼ぶ操作 (Simplify、点列、面積、回転、距離) をその形状の上で計算する。
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>全ジオメトリの共通部分</summary>
    public abstract class GeometryBase : IGeometry, IClone, IZAware, ITopologicalOperator6, ITransform2D, IProximityOperator
    {
        public ISpatialReference SpatialReference { get; set; }
        public bool ZAware { get; set; }
        public bool IsKnownSimple { get; set; }
        public abstract esriGeometryType GeometryType { get; }
        public abstract bool IsEmpty { get; }
        public abstract void SetEmpty();
        /// <summary>形状を構成する点 (参照そのもの)</summary>
        internal abstract IEnumerable<PointClass> Vertices();
        internal abstract GeometryBase CloneCore();

        public IClone Clone()
        {
            GeometryBase g = CloneCore();
            g.SpatialReference = SpatialReference;
            g.ZAware = ZAware;
            return g;
        }

        public IEnvelope Envelope
        {
            get
            {
                EnvelopeClass env = new EnvelopeClass { SpatialReference = SpatialReference };
                List<PointClass> pts = Vertices().Where(p => !p.IsEmpty).ToList();
                // The envelope is built from the vertices only, so a circular arc that bulges past
                // its end points reaches outside it. ArcObjects makes the envelope cover the whole
                // curve.
                if (pts.Count > 0) env.PutCoords(pts.Min(p => p.X), pts.Min(p => p.Y), pts.Max(p => p.X), pts.Max(p => p.Y));
                return env;
            }
        }

        /// <summary>
        /// Simplify here only sets IsKnownSimple and leaves every vertex as it is. In ArcObjects,
        /// Simplify also removes duplicate vertices and resolves self-intersections.
        /// </summary>
        public virtual void Simplify() { IsKnownSimple = true; }
        public void SimplifyAsFeature() { Simplify(); }

        public void Rotate(IPoint origin, double rotationAngle)
        {
            double c = Math.Cos(rotationAngle), s = Math.Sin(rotationAngle);
            foreach (PointClass p in Vertices())
            {
                double dx = p.X - origin.X, dy = p.Y - origin.Y;
                p.X = origin.X + dx * c - dy * s;
                p.Y = origin.Y + dx * s + dy * c;
            }
            RotateExtra(origin, c, s);
        }
        internal virtual void RotateExtra(IPoint origin, double c, double s) { }

        /// <summary>
        /// Only the points yielded by Vertices move, so the centers of circular arcs and path arcs
        /// stay where they are. An envelope does not move at all, because its Vertices yields new
        /// points. In ArcObjects, Move shifts the whole geometry, arc centers and envelopes
        /// included.
        /// </summary>
        public void Move(double dx, double dy)
        {
            foreach (PointClass p in Vertices()) { p.X += dx; p.Y += dy; }
        }

        /// <summary>頂点間の最短距離</summary>
        public double ReturnDistance(IGeometry other)
        {
            // Distance is measured only between vertex pairs, never to points inside a segment,
            // and it is 0 when either side has no vertices. A point beside the middle of a long
            // line therefore comes out farther than in ArcObjects, which returns the true shortest
            // distance between the shapes.
            GeometryBase o = (GeometryBase)other;
            double best = double.MaxValue;
            foreach (PointClass a in Vertices())
                foreach (PointClass b in o.Vertices())
                    best = Math.Min(best, Math.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y)));
            return best == double.MaxValue ? 0 : best;
        }
    }

    public class PointClass : GeometryBase, IPoint
    {
        public double X { get; set; } = double.NaN;
        public double Y { get; set; } = double.NaN;
        public double Z { get; set; } = double.NaN;
        public double M { get; set; } = double.NaN;
        public int ID { get; set; }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPoint; } }
        public override bool IsEmpty { get { return double.IsNaN(X) || double.IsNaN(Y); } }
        public override void SetEmpty() { X = Y = Z = M = double.NaN; }
        public void PutCoords(double x, double y) { X = x; Y = y; }
        internal override IEnumerable<PointClass> Vertices() { yield return this; }
        internal override GeometryBase CloneCore() { return new PointClass { X = X, Y = Y, Z = Z, M = M, ID = ID }; }
        internal PointClass Copy() { return (PointClass)Clone(); }
        internal static PointClass Of(IPoint p)
        {
            PointClass c = ((PointClass)p).Copy();
            return c;
        }
    }
    public class Point : PointClass { }

    public class EnvelopeClass : GeometryBase, IEnvelope
    {
        public double XMin { get; set; } = double.NaN;
        public double XMax { get; set; } = double.NaN;
        public double YMin { get; set; } = double.NaN;
        public double YMax { get; set; } = double.NaN;
        public double ZMin { get; set; } = double.NaN;
        public double ZMax { get; set; } = double.NaN;
        public double Width { get { return XMax - XMin; } }
        public double Height { get { return YMax - YMin; } }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryEnvelope; } }
        public override bool IsEmpty { get { return double.IsNaN(XMin); } }
        public override void SetEmpty() { XMin = XMax = YMin = YMax = ZMin = ZMax = double.NaN; }
        public void PutCoords(double xMin, double yMin, double xMax, double yMax) { XMin = xMin; YMin = yMin; XMax = xMax; YMax = yMax; }
        public void Expand(double dx, double dy, bool asRatio)
        {
            if (asRatio) { double w = Width * (dx - 1) / 2, h = Height * (dy - 1) / 2; PutCoords(XMin - w, YMin - h, XMax + w, YMax + h); }
            else PutCoords(XMin - dx, YMin - dy, XMax + dx, YMax + dy);
        }
        public void Union(IEnvelope e)
        {
            if (e.IsEmpty) return;
            if (IsEmpty) { PutCoords(e.XMin, e.YMin, e.XMax, e.YMax); return; }
            PutCoords(Math.Min(XMin, e.XMin), Math.Min(YMin, e.YMin), Math.Max(XMax, e.XMax), Math.Max(YMax, e.YMax));
        }
        internal bool Intersects(IEnvelope e)
        {
            return !IsEmpty && !e.IsEmpty && XMin <= e.XMax && e.XMin <= XMax && YMin <= e.YMax && e.YMin <= YMax;
        }
        internal override IEnumerable<PointClass> Vertices()
        {
            if (IsEmpty) yield break;
            yield return new PointClass { X = XMin, Y = YMin, Z = ZMin };
            yield return new PointClass { X = XMax, Y = YMax, Z = ZMax };
        }
        internal override GeometryBase CloneCore() { return new EnvelopeClass { XMin = XMin, XMax = XMax, YMin = YMin, YMax = YMax, ZMin = ZMin, ZMax = ZMax }; }
    }

    /// <summary>線分</summary>
    public class LineClass : GeometryBase, ILine
    {
        internal PointClass From = new PointClass(), To = new PointClass();
        public IPoint FromPoint { get { return From.Copy(); } set { From = PointClass.Of(value); } }
        public IPoint ToPoint { get { return To.Copy(); } set { To = PointClass.Of(value); } }
        public double Length { get { return Math.Sqrt((To.X - From.X) * (To.X - From.X) + (To.Y - From.Y) * (To.Y - From.Y)); } }
        public double Angle { get { return Math.Atan2(To.Y - From.Y, To.X - From.X); } }
        public void PutCoords(IPoint from, IPoint to) { FromPoint = from; ToPoint = to; }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryLine; } }
        public override bool IsEmpty { get { return From.IsEmpty; } }
        public override void SetEmpty() { From = new PointClass(); To = new PointClass(); }
        internal override IEnumerable<PointClass> Vertices() { yield return From; yield return To; }
        internal override GeometryBase CloneCore() { return new LineClass { From = From.Copy(), To = To.Copy() }; }
    }
    public class Line : LineClass { }

    /// <summary>円弧 (中心、始点、終点、向き)</summary>
    public class CircularArcClass : GeometryBase, ICircularArc, IConstructCircularArc
    {
        internal PointClass From = new PointClass(), To = new PointClass(), Center = new PointClass();
        internal bool Ccw;
        public IPoint FromPoint { get { return From.Copy(); } set { From = PointClass.Of(value); } }
        public IPoint ToPoint { get { return To.Copy(); } set { To = PointClass.Of(value); } }
        public IPoint CenterPoint { get { return Center.Copy(); } }
        public bool IsCounterClockwise { get { return Ccw; } }
        public double Radius { get { return Math.Sqrt((From.X - Center.X) * (From.X - Center.X) + (From.Y - Center.Y) * (From.Y - Center.Y)); } }
        /// <summary>中心角 (ラジアン、反時計回りが正)</summary>
        public double CentralAngle
        {
            get
            {
                double a = Math.Atan2(To.Y - Center.Y, To.X - Center.X) - Math.Atan2(From.Y - Center.Y, From.X - Center.X);
                if (Ccw) { while (a <= 0) a += 2 * Math.PI; } else { while (a >= 0) a -= 2 * Math.PI; }
                return a;
            }
        }
        private bool IsMinor { get { return Math.Abs(CentralAngle) <= Math.PI; } }
        public double Length { get { return Radius * Math.Abs(CentralAngle); } }
        public void PutCoords(IPoint centerPoint, IPoint fromPoint, IPoint toPoint, esriArcOrientation arcOrientation)
        {
            Center = PointClass.Of(centerPoint); From = PointClass.Of(fromPoint); To = PointClass.Of(toPoint);
            Ccw = arcOrientation == esriArcOrientation.esriArcCounterClockwise;
            if (arcOrientation == esriArcOrientation.esriArcMinor || arcOrientation == esriArcOrientation.esriArcMajor)
            {
                Ccw = true;
                if (IsMinor != (arcOrientation == esriArcOrientation.esriArcMinor)) Ccw = false;
            }
        }
        public void ConstructEndPointsRadius(IPoint fromPoint, IPoint toPoint, bool isCCW, double arcDistance, bool isMinor)
        {
            From = PointClass.Of(fromPoint); To = PointClass.Of(toPoint); Ccw = isCCW;
            double mx = (From.X + To.X) / 2, my = (From.Y + To.Y) / 2;
            double dx = To.X - From.X, dy = To.Y - From.Y, d = Math.Sqrt(dx * dx + dy * dy);
            double h = Math.Sqrt(Math.Max(0, arcDistance * arcDistance - d * d / 4));
            // 弦の左側 (反時計回りの小円弧の中心側) を基準に、向きと大小で中心を決める
            double sign = (isCCW == isMinor) ? 1 : -1;
            Center = new PointClass { X = mx - sign * dy / d * h, Y = my + sign * dx / d * h, Z = From.Z };
        }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryCircularArc; } }
        public override bool IsEmpty { get { return From.IsEmpty; } }
        public override void SetEmpty() { From = new PointClass(); To = new PointClass(); Center = new PointClass(); }
        internal override IEnumerable<PointClass> Vertices() { yield return From; yield return To; }
        internal override void RotateExtra(IPoint origin, double c, double s)
        {
            double dx = Center.X - origin.X, dy = Center.Y - origin.Y;
            Center.X = origin.X + dx * c - dy * s; Center.Y = origin.Y + dx * s + dy * c;
        }
        internal override GeometryBase CloneCore() { return new CircularArcClass { From = From.Copy(), To = To.Copy(), Center = Center.Copy(), Ccw = Ccw }; }
    }

    public class CircularArc : CircularArcClass { }

    /// <summary>円弧の情報 (パスの中の区間)</summary>
    internal class ArcInfo
    {
        public double CX, CY;
        public bool Ccw;
    }

    /// <summary>パス: 頂点列と、円弧である区間</summary>
    public class PathClass : GeometryBase, IPath, IPointCollection, ISegmentCollection
    {
        internal List<PointClass> Pts = new List<PointClass>();
        internal Dictionary<int, ArcInfo> Arcs = new Dictionary<int, ArcInfo>();

        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPath; } }
        public override bool IsEmpty { get { return Pts.Count == 0; } }
        public override void SetEmpty() { Pts.Clear(); Arcs.Clear(); }
        internal override IEnumerable<PointClass> Vertices() { return Pts; }
        internal override void RotateExtra(IPoint origin, double c, double s)
        {
            foreach (ArcInfo a in Arcs.Values)
            {
                double dx = a.CX - origin.X, dy = a.CY - origin.Y;
                a.CX = origin.X + dx * c - dy * s; a.CY = origin.Y + dx * s + dy * c;
            }
        }
        internal override GeometryBase CloneCore()
        {
            PathClass p = this is RingClass ? new RingClass() : new PathClass();
            CopyTo(p);
            return p;
        }
        internal void CopyTo(PathClass p)
        {
            p.Pts = Pts.Select(x => x.Copy()).ToList();
            p.Arcs = Arcs.ToDictionary(k => k.Key, k => new ArcInfo { CX = k.Value.CX, CY = k.Value.CY, Ccw = k.Value.Ccw });
        }

        public int PointCount { get { return Pts.Count; } }
        public IPoint get_Point(int i) { return Pts[i].Copy(); }
        /// <summary>
        /// The after argument is ignored, so a point meant to go after an index is appended at the
        /// end instead. ArcObjects inserts it right after that index.
        /// </summary>
        public void AddPoint(IPoint inPoint, ref object before, ref object after)
        {
            if (before != null && before != Type.Missing) Pts.Insert(Convert.ToInt32(before), PointClass.Of(inPoint));
            else Pts.Add(PointClass.Of(inPoint));
        }

        public int SegmentCount { get { return Math.Max(0, Pts.Count - 1); } }
        public ISegment get_Segment(int i)
        {
            ArcInfo a;
            if (Arcs.TryGetValue(i, out a))
                return new CircularArcClass { From = Pts[i].Copy(), To = Pts[i + 1].Copy(), Center = new PointClass { X = a.CX, Y = a.CY, Z = Pts[i].Z }, Ccw = a.Ccw, SpatialReference = SpatialReference };
            return new LineClass { From = Pts[i].Copy(), To = Pts[i + 1].Copy(), SpatialReference = SpatialReference };
        }
        /// <summary>
        /// The before and after arguments are ignored and the segment is always appended.
        /// ArcObjects can insert the segment at the position those arguments give.
        /// </summary>
        public void AddSegment(ISegment inSegment, ref object before, ref object after)
        {
            if (Pts.Count == 0) Pts.Add(PointClass.Of(inSegment.FromPoint));
            CircularArcClass arc = inSegment as CircularArcClass;
            if (arc != null) Arcs[Pts.Count - 1] = new ArcInfo { CX = arc.Center.X, CY = arc.Center.Y, Ccw = arc.Ccw };
            Pts.Add(PointClass.Of(inSegment.ToPoint));
        }

        public double Length { get { double l = 0; for (int i = 0; i < SegmentCount; i++) l += get_Segment(i).Length; return l; } }
        public IPoint FromPoint { get { return Pts.Count > 0 ? Pts[0].Copy() : new PointClass(); } set { if (Pts.Count == 0) Pts.Add(PointClass.Of(value)); else Pts[0] = PointClass.Of(value); } }
        public IPoint ToPoint { get { return Pts.Count > 0 ? Pts[Pts.Count - 1].Copy() : new PointClass(); } set { Pts.Add(PointClass.Of(value)); } }
        public bool IsClosed { get { return Pts.Count > 2 && Same(Pts[0], Pts[Pts.Count - 1]); } }

        internal static bool Same(PointClass a, PointClass b) { return Math.Abs(a.X - b.X) < 1e-9 && Math.Abs(a.Y - b.Y) < 1e-9; }

        /// <summary>符号付き面積 (反時計回りが正)</summary>
        internal double SignedArea()
        {
            double s = 0;
            for (int i = 0; i + 1 < Pts.Count; i++) s += Pts[i].X * Pts[i + 1].Y - Pts[i + 1].X * Pts[i].Y;
            if (Pts.Count > 2 && !IsClosed) s += Pts[Pts.Count - 1].X * Pts[0].Y - Pts[0].X * Pts[Pts.Count - 1].Y;
            return s / 2;
        }

        internal bool Contains(double x, double y)
        {
            bool inside = false;
            for (int i = 0, j = Pts.Count - 1; i < Pts.Count; j = i++)
                if ((Pts[i].Y > y) != (Pts[j].Y > y) && x < (Pts[j].X - Pts[i].X) * (y - Pts[i].Y) / (Pts[j].Y - Pts[i].Y) + Pts[i].X)
                    inside = !inside;
            return inside;
        }

        internal void Reverse()
        {
            int n = Pts.Count;
            Pts.Reverse();
            Arcs = Arcs.ToDictionary(k => n - 2 - k.Key, k => new ArcInfo { CX = k.Value.CX, CY = k.Value.CY, Ccw = !k.Value.Ccw });
        }
    }

    public class RingClass : PathClass, IRing
    {
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryRing; } }
        public void Close() { if (Pts.Count > 0 && !IsClosed) Pts.Add(Pts[0].Copy()); }
        /// <summary>外側リングは時計回り</summary>
        public bool IsExterior { get { return SignedArea() <= 0; } }
    }

    /// <summary>ジオメトリの集まり</summary>
    public class GeometryBagClass : GeometryBase, IGeometryBag, IGeometryCollection
    {
        internal List<IGeometry> Items = new List<IGeometry>();
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryBag; } }
        public override bool IsEmpty { get { return Items.Count == 0; } }
        public override void SetEmpty() { Items.Clear(); }
        internal override IEnumerable<PointClass> Vertices() { return Items.SelectMany(g => ((GeometryBase)g).Vertices()); }
        /// <summary>
        /// The clone holds the same member geometries as the original rather than copies of them.
        /// In ArcObjects, cloning a geometry bag also clones its members.
        /// </summary>
        internal override GeometryBase CloneCore() { return new GeometryBagClass { Items = Items.Select(g => (IGeometry)g).ToList() }; }
        public int GeometryCount { get { return Items.Count; } }
        public IGeometry get_Geometry(int index) { return Items[index]; }
        /// <summary>
        /// The before and after arguments are ignored and the geometry is always appended, unlike
        /// ArcObjects, which honours them. The same holds for the multipoint AddGeometry and
        /// AddPoint below.
        /// </summary>
        public void AddGeometry(IGeometry inGeometry, ref object before, ref object after) { Items.Add(inGeometry); }
        public void AddGeometryCollection(IGeometryCollection newGeometries)
        {
            for (int i = 0; i < newGeometries.GeometryCount; i++) Items.Add(newGeometries.get_Geometry(i));
        }
    }

    public class MultipointClass : GeometryBase, IMultipoint, IPointCollection, IGeometryCollection
    {
        public int GeometryCount { get { return Pts.Count; } }
        public IGeometry get_Geometry(int index) { return Pts[index]; }
        public void AddGeometry(IGeometry inGeometry, ref object before, ref object after) { Pts.Add(PointClass.Of((IPoint)inGeometry)); }
        public void AddGeometryCollection(IGeometryCollection newGeometries) { for (int i = 0; i < newGeometries.GeometryCount; i++) Pts.Add(PointClass.Of((IPoint)newGeometries.get_Geometry(i))); }
        internal List<PointClass> Pts = new List<PointClass>();
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryMultipoint; } }
        public override bool IsEmpty { get { return Pts.Count == 0; } }
        public override void SetEmpty() { Pts.Clear(); }
        internal override IEnumerable<PointClass> Vertices() { return Pts; }
        internal override GeometryBase CloneCore() { return new MultipointClass { Pts = Pts.Select(p => p.Copy()).ToList() }; }
        public int PointCount { get { return Pts.Count; } }
        public IPoint get_Point(int i) { return Pts[i].Copy(); }
        public void AddPoint(IPoint inPoint, ref object before, ref object after) { Pts.Add(PointClass.Of(inPoint)); }
    }

    /// <summary>ライン・ポリゴン共通: パートの集まり</summary>
    public abstract class PolycurveBase : GeometryBase, IPolycurve, IGeometryCollection, IPointCollection, ISegmentCollection
    {
        internal List<PathClass> Parts = new List<PathClass>();
        internal abstract PathClass NewPart();
        public override bool IsEmpty { get { return Parts.All(p => p.Pts.Count == 0); } }
        public override void SetEmpty() { Parts.Clear(); }
        internal override IEnumerable<PointClass> Vertices() { return Parts.SelectMany(p => p.Pts); }
        internal override void RotateExtra(IPoint origin, double c, double s) { foreach (PathClass p in Parts) p.RotateExtra(origin, c, s); }
        internal override GeometryBase CloneCore()
        {
            PolycurveBase g = (PolycurveBase)Activator.CreateInstance(GetType());
            g.Parts = Parts.Select(p => (PathClass)p.CloneCore()).ToList();
            return g;
        }

        private PathClass LastPart()
        {
            if (Parts.Count == 0) Parts.Add(NewPart());
            return Parts[Parts.Count - 1];
        }

        public int GeometryCount { get { return Parts.Count; } }
        public IGeometry get_Geometry(int index) { return Parts[index]; }
        public void AddGeometry(IGeometry inGeometry, ref object before, ref object after)
        {
            PathClass src = inGeometry as PathClass;
            if (src == null) throw new ArgumentException("パートにできないジオメトリです");
            PathClass part = NewPart();
            src.CopyTo(part);
            Parts.Add(part);
        }
        public void AddGeometryCollection(IGeometryCollection newGeometries)
        {
            object missing = Type.Missing;
            for (int i = 0; i < newGeometries.GeometryCount; i++) AddGeometry(newGeometries.get_Geometry(i), ref missing, ref missing);
        }

        public int PointCount { get { return Parts.Sum(p => p.Pts.Count); } }
        public IPoint get_Point(int i)
        {
            foreach (PathClass p in Parts) { if (i < p.Pts.Count) return p.Pts[i].Copy(); i -= p.Pts.Count; }
            throw new ArgumentOutOfRangeException("i");
        }
        public void AddPoint(IPoint inPoint, ref object before, ref object after) { LastPart().AddPoint(inPoint, ref before, ref after); }
        public void UpdatePoint(int i, IPoint pt)
        {
            foreach (PathClass p in Parts) { if (i < p.Pts.Count) { p.Pts[i] = PointClass.Of(pt); return; } i -= p.Pts.Count; }
        }

        public int SegmentCount { get { return Parts.Sum(p => p.SegmentCount); } }
        public ISegment get_Segment(int i)
        {
            foreach (PathClass p in Parts) { if (i < p.SegmentCount) return p.get_Segment(i); i -= p.SegmentCount; }
            throw new ArgumentOutOfRangeException("i");
        }
        /// <summary>直前の終点につながらない区間は新しいパートになる</summary>
        public void AddSegment(ISegment inSegment, ref object before, ref object after)
        {
            PathClass last = Parts.Count > 0 ? Parts[Parts.Count - 1] : null;
            if (last == null || (last.Pts.Count > 0 && !PathClass.Same(last.Pts[last.Pts.Count - 1], (PointClass)inSegment.FromPoint)))
            {
                last = NewPart();
                Parts.Add(last);
            }
            last.AddSegment(inSegment, ref before, ref after);
        }

        public double Length { get { return Parts.Sum(p => p.Length); } }
        public IPoint FromPoint { get { return Parts.Count > 0 ? Parts[0].FromPoint : new PointClass(); } set { LastPart().FromPoint = value; } }
        public IPoint ToPoint { get { return Parts.Count > 0 ? Parts[Parts.Count - 1].ToPoint : new PointClass(); } set { LastPart().ToPoint = value; } }
        public bool IsClosed { get { return Parts.Count > 0 && Parts.All(p => p.IsClosed); } }
    }

    public class PolylineClass : PolycurveBase, IPolyline
    {
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPolyline; } }
        internal override PathClass NewPart() { return new PathClass(); }
        public override void Simplify()
        {
            // Only parts with fewer than two points are dropped. Duplicate vertices and
            // zero-length segments remain, which ArcObjects Simplify would remove.
            Parts.RemoveAll(p => p.Pts.Count < 2);
            base.Simplify();
        }
    }

    public class PolygonClass : PolycurveBase, IPolygon4, IArea
    {
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPolygon; } }
        internal override PathClass NewPart() { return new RingClass(); }
        internal IEnumerable<RingClass> Rings { get { return Parts.Cast<RingClass>(); } }

        public void Close() { foreach (RingClass r in Rings) r.Close(); }

        /// <summary>リングを閉じ、他のリングに含まれないものを外側 (時計回り)、含まれるものを内側 (反時計回り) にそろえる</summary>
        public override void Simplify()
        {
            // Only ring closure and ring orientation are set here; overlaps and self-intersections
            // are not resolved as they are in ArcObjects. Any ring lying inside another ring
            // counts as inner, so an island inside a hole becomes a hole, whereas ArcObjects keeps
            // it as an exterior ring.
            Parts.RemoveAll(p => p.Pts.Count < 3);
            Close();
            List<RingClass> rings = Rings.ToList();
            foreach (RingClass r in rings)
            {
                bool inner = rings.Any(o => o != r && o.Contains(r.Pts[0].X, r.Pts[0].Y));
                if ((r.SignedArea() > 0) != inner) r.Reverse();
            }
            base.Simplify();
        }

        public IGeometryBag ExteriorRingBag
        {
            get
            {
                GeometryBagClass bag = new GeometryBagClass { SpatialReference = SpatialReference };
                bag.Items.AddRange(Rings.Where(r => r.IsExterior));
                return bag;
            }
        }
        public IGeometryBag get_InteriorRingBag(IRing exteriorRing)
        {
            RingClass ext = (RingClass)exteriorRing;
            GeometryBagClass bag = new GeometryBagClass { SpatialReference = SpatialReference };
            bag.Items.AddRange(Rings.Where(r => !r.IsExterior && ext.Contains(r.Pts[0].X, r.Pts[0].Y)));
            return bag;
        }
        public int get_InteriorRingCount(IRing exteriorRing) { return ((GeometryBagClass)get_InteriorRingBag(exteriorRing)).Items.Count; }

        /// <summary>
        /// Arc segments count as straight chords, because SignedArea uses only the vertices.
        /// ArcObjects includes the area the arcs add or cut away.
        /// </summary>
        public double Area { get { return -Rings.Sum(r => r.SignedArea()); } }
    }
    public class Polygon : PolygonClass { }
    public class Polyline : PolylineClass { }
}

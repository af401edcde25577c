// ArcGIS (ArcObjects) の代用: テーブル・フィーチャクラス、行、カーソル、フィールド、インデックス、フィルタ
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>テーブルとフィーチャクラス (同じ実装)</summary>
    public class TableClass : ITable, IFeatureClass, IDataset, IGeoDataset, IClassSchemaEdit
    {
        internal readonly WorkspaceClass Ws; internal readonly DatasetData D;
        internal TableClass(WorkspaceClass ws, DatasetData d) { Ws = ws; D = d; }

        /// <summary>フィールド定義を写す。OID フィールドがなければ OBJECTID を足す。</summary>
        internal static void SetFields(DatasetData d, IFields fields, string shapeFieldName)
        {
            d.Fields.Clear();
            for (int i = 0; i < fields.FieldCount; i++) d.Fields.Add(FieldClass.ToData(fields.get_Field(i)));
            if (!d.Fields.Any(f => f.Type == esriFieldType.esriFieldTypeOID))
                d.Fields.Insert(0, new FieldData { Name = "OBJECTID", AliasName = "OBJECTID", Type = esriFieldType.esriFieldTypeOID, Length = 4, IsNullable = false, Editable = false, Required = true });
        }

        public IFields Fields { get { return new FieldsClass(D.Fields.Select(f => (IField)new FieldClass(f))); } }
        public IIndexes Indexes { get { return new IndexesClass(D); } }
        public int FindField(string name) { return D.Fields.FindIndex(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)); }
        public void AddField(IField field)
        {
            if (FindField(field.Name) >= 0) throw new System.Runtime.InteropServices.COMException("フィールドが既にあります: " + field.Name);
            D.Fields.Add(FieldClass.ToData(field));
            Ws.Save();
        }
        public void DeleteField(IField field)
        {
            // Any field is removed, including the OID or shape field; ArcObjects refuses to delete
            // required fields.
            D.Fields.RemoveAll(f => string.Equals(f.Name, field.Name, StringComparison.OrdinalIgnoreCase));
            foreach (RowData r in D.Rows) r.Values.Remove(field.Name);
            Ws.Save();
        }
        public void AddIndex(IIndex index)
        {
            // IsUnique is only stored here and no insert or store checks it, unlike ArcObjects,
            // which rejects duplicate values under a unique index.
            D.Indexes.Add(new IndexData { Name = index.Name, IsUnique = index.IsUnique, IsAscending = index.IsAscending, Fields = Enumerable.Range(0, index.Fields.FieldCount).Select(i => index.Fields.get_Field(i).Name).ToList() });
            Ws.Save();
        }
        public void DeleteIndex(IIndex index) { D.Indexes.RemoveAll(x => x.Name == index.Name); Ws.Save(); }

        public string AliasName { get { return D.AliasName ?? D.Name; } }
        public void AlterAliasName(string name) { D.AliasName = name; Ws.Save(); }
        public esriGeometryType ShapeType { get { return D.ShapeType; } }
        public string ShapeFieldName { get { return D.ShapeFieldName; } }
        public esriFeatureType FeatureType { get { return D.FeatureType; } }
        public IFeatureDataset FeatureDataset { get { return D.FeatureDataset == null ? null : new FeatureDatasetClass(Ws, Ws.Data.Find(D.FeatureDataset)); } }

        // 行
        public IRow GetRow(int OID)
        {
            RowData r = D.Rows.FirstOrDefault(x => x.Oid == OID);
            if (r == null) throw new System.Runtime.InteropServices.COMException("行がありません: " + OID);
            return new RowClass(this, r);
        }
        /// <summary>
        /// Unlike ArcObjects, where CreateFeature gives a new feature with a system-assigned object
        /// ID, this stub's feature has OID -1 and gets no row or ID until Store is called.
        /// </summary>
        public IFeature CreateFeature() { return new RowClass(this, null); }
        public IFeature GetFeature(int ID) { return (IFeature)GetRow(ID); }
        public IRowBuffer CreateRowBuffer() { return new RowClass(this, null); }
        public IFeatureBuffer CreateFeatureBuffer() { return new RowClass(this, null); }

        internal IEnumerable<RowData> Select(IQueryFilter filter)
        {
            IEnumerable<RowData> rows = D.Rows;
            if (filter != null && !string.IsNullOrWhiteSpace(filter.WhereClause))
            {
                WhereClause w = new WhereClause(filter.WhereClause);
                rows = rows.Where(r => w.Match(name => RowClass.Read(this, r, name)));
            }
            ISpatialFilter sf = filter as ISpatialFilter;
            if (sf != null && sf.Geometry != null && D.ShapeFieldName != null)
                rows = rows.Where(r => SpatialFilterClass.Relates(sf, GeometryIO.FromData(r.Shape, null)));
            return rows.ToList();
        }

        /// <summary>
        /// The recycling flag is ignored, so each NextRow or NextFeature returns a new row object;
        /// in ArcObjects a recycling cursor hands back the same object every time.
        /// </summary>
        ICursor ITable.Search(IQueryFilter queryFilter, bool recycling) { return new CursorClass(this, Select(queryFilter), false); }
        ICursor ITable.Update(IQueryFilter queryFilter, bool recycling) { return new CursorClass(this, Select(queryFilter), false); }
        /// <summary>
        /// The useBuffering flag is ignored: each InsertRow adds the row to the table at once,
        /// rather than holding buffered rows until Flush as ArcObjects can.
        /// </summary>
        ICursor ITable.Insert(bool useBuffering) { return new CursorClass(this, null, true); }
        public IFeatureCursor Search(IQueryFilter filter, bool recycling) { return new CursorClass(this, Select(filter), false); }
        public IFeatureCursor Update(IQueryFilter filter, bool recycling) { return new CursorClass(this, Select(filter), false); }
        public IFeatureCursor Insert(bool useBuffering) { return new CursorClass(this, null, true); }
        public int RowCount(IQueryFilter queryFilter) { return Select(queryFilter).Count(); }
        public int FeatureCount(IQueryFilter queryFilter) { return Select(queryFilter).Count(); }
        public void DeleteSearchedRows(IQueryFilter queryFilter)
        {
            HashSet<RowData> del = new HashSet<RowData>(Select(queryFilter));
            D.Rows.RemoveAll(del.Contains);
            Ws.Save();
        }

        // IDataset / IGeoDataset
        public string Name { get { return D.Name; } }
        public esriDatasetType Type { get { return D.Type; } }
        public IWorkspace Workspace { get { return Ws; } }
        public IName FullName { get { return new DatasetNameClass(Ws, D.Name, D.Type); } }
        public bool CanDelete() { return true; }
        public void Delete() { Ws.Data.Datasets.Remove(D); Ws.Save(); }
        public ISpatialReference SpatialReference { get { return SpatialReferenceClass.FromData(D.SpatialReference); } }
        public IEnvelope Extent
        {
            get
            {
                EnvelopeClass e = new EnvelopeClass { SpatialReference = SpatialReference };
                foreach (RowData r in D.Rows) { IGeometry g = GeometryIO.FromData(r.Shape, null); if (g != null) e.Union(g.Envelope); }
                return e;
            }
        }
    }

    /// <summary>行・フィーチャ・バッファ</summary>
    public class RowClass : IRow, IFeature, IFeatureBuffer, IAnnotationFeature
    {
        internal readonly TableClass T;
        internal RowData R;
        private readonly Dictionary<string, object> m_Values;
        private IGeometry m_Shape;
        private bool m_ShapeRead;

        internal RowClass(TableClass t, RowData r)
        {
            T = t; R = r;
            m_Values = r == null ? new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase) : new Dictionary<string, object>(r.Values, StringComparer.OrdinalIgnoreCase);
            if (r == null) foreach (FieldData f in t.D.Fields) if (f.DefaultValue != null) m_Values[f.Name] = f.DefaultValue;
        }

        public IFields Fields { get { return T.Fields; } }
        public int OID { get { return R == null ? -1 : R.Oid; } }
        public ITable Table { get { return T; } }
        public IObjectClass Class { get { return T; } }

        /// <summary>保存値をフィールドの型の値にする (null は DBNull)</summary>
        internal static object Read(TableClass t, RowData r, string name)
        {
            FieldData f = t.D.Fields.FirstOrDefault(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
            if (f == null) throw new System.Runtime.InteropServices.COMException("フィールドがありません: " + name);
            if (f.Type == esriFieldType.esriFieldTypeOID) return r.Oid;
            object v;
            r.Values.TryGetValue(f.Name, out v);
            return Typed(f, v);
        }

        internal static object Typed(FieldData f, object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            CultureInfo ci = CultureInfo.InvariantCulture;
            switch (f.Type)
            {
                case esriFieldType.esriFieldTypeSmallInteger: return Convert.ToInt16(v, ci);
                case esriFieldType.esriFieldTypeInteger: case esriFieldType.esriFieldTypeOID: return Convert.ToInt32(v, ci);
                case esriFieldType.esriFieldTypeSingle: return Convert.ToSingle(v, ci);
                case esriFieldType.esriFieldTypeDouble: return Convert.ToDouble(v, ci);
                case esriFieldType.esriFieldTypeDate: return Convert.ToDateTime(v, ci);
                case esriFieldType.esriFieldTypeString:
                    string s = Convert.ToString(v, ci);
                    if (f.Length > 0 && s.Length > f.Length) throw new System.Runtime.InteropServices.COMException("値がフィールド長を超えています: " + f.Name);
                    return s;
                default: return v;
            }
        }

        private FieldData Field(int index)
        {
            if (index < 0 || index >= T.D.Fields.Count) throw new ArgumentOutOfRangeException("index", "フィールドの位置が不正です: " + index);
            return T.D.Fields[index];
        }

        public object get_Value(int index)
        {
            FieldData f = Field(index);
            if (f.Type == esriFieldType.esriFieldTypeOID) return OID;
            if (f.Type == esriFieldType.esriFieldTypeGeometry) return Shape;
            object v;
            m_Values.TryGetValue(f.Name, out v);
            return Typed(f, v);
        }

        public void set_Value(int index, object value)
        {
            FieldData f = Field(index);
            if (f.Type == esriFieldType.esriFieldTypeOID) return;
            if (f.Type == esriFieldType.esriFieldTypeGeometry) { Shape = (IGeometry)value; return; }
            object v = Typed(f, value is string && ((string)value).Length == 0 && f.Type != esriFieldType.esriFieldTypeString ? null : value);
            m_Values[f.Name] = v is DBNull ? null : v;
        }

        public IGeometry Shape
        {
            get
            {
                if (!m_ShapeRead) { m_Shape = R == null ? null : GeometryIO.FromData(R.Shape, T.SpatialReference); m_ShapeRead = true; }
                return m_Shape;
            }
            set
            {
                GeometryBase g = value as GeometryBase;
                if (g != null && T.D.ShapeFieldName != null && T.D.ShapeType != g.GeometryType && !(g.IsEmpty))
                    throw new System.Runtime.InteropServices.COMException("ジオメトリの型がフィーチャクラスと合いません: " + g.GeometryType);
                m_Shape = value; m_ShapeRead = true;
            }
        }
        public IGeometry ShapeCopy { get { IGeometry g = Shape; return g == null ? null : (IGeometry)((IClone)g).Clone(); } }
        public IEnvelope Extent { get { IGeometry g = Shape; return g == null ? new EnvelopeClass() : g.Envelope; } }

        private object m_Anno;
        /// <summary>注記要素: 位置を形状に、文字列・サイズ・記号を注記のフィールドに書く</summary>
        public object Annotation
        {
            get { return m_Anno; }
            set
            {
                m_Anno = value;
                ESRI.ArcGIS.Carto.TextElementClass t = value as ESRI.ArcGIS.Carto.TextElementClass;
                if (t == null) return;
                Shape = t.Geometry;
                if (T.FindField("TextString") >= 0) m_Values["TextString"] = t.Text;
                if (T.FindField("FontSize") >= 0) m_Values["FontSize"] = t.Size;
                if (T.FindField("SymbolID") >= 0) m_Values["SymbolID"] = t.SymbolID;
                if (T.FindField("Angle") >= 0) m_Values["Angle"] = t.Angle;
                if (T.FindField("FontName") >= 0 && t.FontName != null) m_Values["FontName"] = t.FontName;
            }
        }

        /// <summary>値をテーブルに書く (新しい行なら OID を振る)</summary>
        internal RowData Write(RowData target)
        {
            foreach (KeyValuePair<string, object> kv in m_Values) target.Values[kv.Key] = kv.Value;
            if (T.D.ShapeFieldName != null && m_ShapeRead)
            {
                target.Shape = GeometryIO.ToData(m_Shape);
                if (target.Shape != null) target.Shape.Z = HasZ();
            }
            return target;
        }
        private bool HasZ()
        {
            FieldData f = T.D.Fields.First(x => x.Type == esriFieldType.esriFieldTypeGeometry);
            return f.GeometryDef != null && f.GeometryDef.HasZ;
        }
        internal RowData Insert()
        {
            RowData r = Write(new RowData { Oid = T.D.NextOid++ });
            T.D.Rows.Add(r);
            T.Ws.Changed();
            return r;
        }

        public void Store()
        {
            if (R == null) R = Insert();
            else Write(R);
            T.Ws.Save();
        }
        public void Delete() { T.D.Rows.Remove(R); T.Ws.Save(); }
    }

    /// <summary>検索・更新・挿入カーソル</summary>
    public class CursorClass : ICursor, IFeatureCursor
    {
        private readonly TableClass m_T;
        private readonly List<RowData> m_Rows;
        private int m_Pos = -1;
        private readonly bool m_Insert;
        internal CursorClass(TableClass t, IEnumerable<RowData> rows, bool insert) { m_T = t; m_Rows = rows == null ? null : rows.ToList(); m_Insert = insert; }

        public IFields Fields { get { return m_T.Fields; } }
        public int FindField(string name) { return m_T.FindField(name); }
        public IRow NextRow() { return NextFeature(); }
        public IFeature NextFeature()
        {
            if (m_Rows == null || ++m_Pos >= m_Rows.Count) return null;
            return new RowClass(m_T, m_Rows[m_Pos]);
        }
        public object InsertRow(IRowBuffer buffer) { return ((RowClass)buffer).Insert().Oid; }
        public object InsertFeature(IFeatureBuffer buffer) { return InsertRow(buffer); }
        public void UpdateFeature(IFeature feature) { ((RowClass)feature).Store(); }
        public void DeleteRow() { m_T.D.Rows.Remove(m_Rows[m_Pos]); m_T.Ws.Save(); }
        public void DeleteFeature() { DeleteRow(); }
        public void Flush() { m_T.Ws.Save(); }
    }

    public class FieldClass : IFieldEdit, IClone
    {
        internal FieldData F;
        public FieldClass() { F = new FieldData(); }
        internal FieldClass(FieldData f) { F = f; }
        internal static FieldData ToData(IField field)
        {
            FieldClass fc = field as FieldClass;
            FieldData f = fc != null ? fc.F : new FieldData();
            GeometryDefClass gd = field.GeometryDef as GeometryDefClass;
            return new FieldData
            {
                Name = f.Name, AliasName = f.AliasName ?? f.Name, Type = f.Type, Length = f.Length, Precision = f.Precision, Scale = f.Scale,
                IsNullable = f.IsNullable, Editable = f.Editable, Required = f.Required, DefaultValue = f.DefaultValue,
                GeometryDef = gd == null ? null : gd.ToData()
            };
        }
        public string Name { get { return F.Name; } set { Name_2 = value; } }
        public string AliasName { get { return F.AliasName ?? F.Name; } set { AliasName_2 = value; } }
        public esriFieldType Type { get { return F.Type; } set { Type_2 = value; } }
        public int Length { get { return F.Length; } set { Length_2 = value; } }
        public int Precision { get { return F.Precision; } set { Precision_2 = value; } }
        public int Scale { get { return F.Scale; } set { Scale_2 = value; } }
        public bool IsNullable { get { return F.IsNullable; } set { IsNullable_2 = value; } }
        public bool Editable { get { return F.Editable; } set { F.Editable = value; } }
        public bool Required { get { return F.Required; } }
        public object DefaultValue { get { return F.DefaultValue; } }
        public IGeometryDef GeometryDef { get { return F.GeometryDef == null ? null : new GeometryDefClass(F.GeometryDef); } set { GeometryDef_2 = value; } }
        public string Name_2 { set { F.Name = value; } }
        public string AliasName_2 { set { F.AliasName = value; } }
        public esriFieldType Type_2
        {
            set
            {
                F.Type = value;
                if (value == esriFieldType.esriFieldTypeOID) { F.IsNullable = false; F.Editable = false; F.Required = true; }
            }
        }
        public int Length_2 { set { F.Length = value; } }
        public int Precision_2 { set { F.Precision = value; } }
        public int Scale_2 { set { F.Scale = value; } }
        public bool IsNullable_2 { set { F.IsNullable = value; } }
        public IGeometryDef GeometryDef_2 { set { F.GeometryDef = ((GeometryDefClass)value).ToData(); } }
        public IClone Clone() { return new FieldClass(ToData(this)); }
    }
    public class Field : FieldClass { }

    public class FieldsClass : IFieldsEdit, IClone
    {
        private readonly List<IField> m_Fields;
        public FieldsClass() { m_Fields = new List<IField>(); }
        internal FieldsClass(IEnumerable<IField> fields) { m_Fields = fields.ToList(); }
        public IField get_Field(int index) { return m_Fields[index]; }
        public int FindField(string name) { return m_Fields.FindIndex(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)); }
        public int FieldCount { get { return m_Fields.Count; } set { while (m_Fields.Count < value) m_Fields.Add(null); while (m_Fields.Count > value) m_Fields.RemoveAt(m_Fields.Count - 1); } }
        public void set_Field(int index, IField field) { m_Fields[index] = field; }
        public void AddField(IField field) { m_Fields.Add(field); }
        public IClone Clone() { return new FieldsClass(m_Fields.Select(f => (IField)new FieldClass(FieldClass.ToData(f)))); }
    }
    public class Fields : FieldsClass { }

    public class GeometryDefClass : IGeometryDefEdit
    {
        private readonly GeometryDefData m_D;
        private ISpatialReference m_SR;
        public GeometryDefClass() { m_D = new GeometryDefData(); }
        internal GeometryDefClass(GeometryDefData d) { m_D = d; m_SR = SpatialReferenceClass.FromData(d.SpatialReference); }
        internal GeometryDefData ToData()
        {
            return new GeometryDefData { GeometryType = m_D.GeometryType, HasZ = m_D.HasZ, HasM = m_D.HasM, SpatialReference = SpatialReferenceClass.ToData(m_SR), GridCount = m_D.GridCount, GridSize = m_D.GridSize.ToList(), AvgNumPoints = m_D.AvgNumPoints };
        }
        public esriGeometryType GeometryType { get { return m_D.GeometryType; } set { m_D.GeometryType = value; } }
        public bool HasZ { get { return m_D.HasZ; } set { m_D.HasZ = value; } }
        public bool HasM { get { return m_D.HasM; } set { m_D.HasM = value; } }
        public ISpatialReference SpatialReference { get { return m_SR; } set { m_SR = value; } }
        public int GridCount { get { return m_D.GridCount; } set { GridCount_2 = value; } }
        public double get_GridSize(int index) { return m_D.GridSize[index]; }
        public int AvgNumPoints { get { return m_D.AvgNumPoints; } }
        public esriGeometryType GeometryType_2 { set { m_D.GeometryType = value; } }
        public bool HasZ_2 { set { m_D.HasZ = value; } }
        public bool HasM_2 { set { m_D.HasM = value; } }
        public ISpatialReference SpatialReference_2 { set { m_SR = value; } }
        public int GridCount_2 { set { m_D.GridCount = value; while (m_D.GridSize.Count < value) m_D.GridSize.Add(0); } }
        public int AvgNumPoints_2 { set { m_D.AvgNumPoints = value; } }
        public void set_GridSize(int index, double size) { while (m_D.GridSize.Count <= index) m_D.GridSize.Add(0); m_D.GridSize[index] = size; }
    }
    public class GeometryDef : GeometryDefClass { }

    public class IndexClass : IIndexEdit
    {
        public string Name { get; set; }
        public IFields Fields { get; set; }
        public bool IsUnique { get; set; }
        public bool IsAscending { get; set; } = true;
        public string Name_2 { set { Name = value; } }
        public IFields Fields_2 { set { Fields = value; } }
        public bool IsUnique_2 { set { IsUnique = value; } }
        public bool IsAscending_2 { set { IsAscending = value; } }
    }
    public class Index : IndexClass { }

    /// <summary>フィーチャクラス名 (ワークスペース名と名前から開く)</summary>
    public class FeatureClassNameClass : IDatasetName, IName
    {
        public string Name { get; set; }
        public IWorkspaceName WorkspaceName { get; set; }
        public esriDatasetType Type { get { return esriDatasetType.esriDTFeatureClass; } }
        public object Open() { return ((IFeatureWorkspace)((IName)WorkspaceName).Open()).OpenFeatureClass(Name); }
    }
    public class FeatureClassName : FeatureClassNameClass { }

    public class IndexesClass : IIndexes
    {
        private readonly DatasetData m_D;
        internal IndexesClass(DatasetData d) { m_D = d; }
        private IIndex Make(IndexData x)
        {
            FieldsClass fs = new FieldsClass(x.Fields.Select(n => (IField)new FieldClass(m_D.Fields.FirstOrDefault(f => f.Name == n) ?? new FieldData { Name = n })));
            return new IndexClass { Name_2 = x.Name, Fields_2 = fs, IsUnique_2 = x.IsUnique, IsAscending_2 = x.IsAscending };
        }
        public IIndex get_Index(int i) { return Make(m_D.Indexes[i]); }
        public IEnumIndex FindIndexesByFieldName(string fieldName)
        {
            return new EnumIndexClass(m_D.Indexes.Where(x => x.Fields.Contains(fieldName, StringComparer.OrdinalIgnoreCase)).Select(Make));
        }
        public bool FindIndex(string name, out int index)
        {
            index = m_D.Indexes.FindIndex(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
            return index >= 0;
        }
    }

    public class EnumIndexClass : IEnumIndex
    {
        private readonly List<IIndex> m_Items; private int m_Pos;
        internal EnumIndexClass(IEnumerable<IIndex> items) { m_Items = items.ToList(); }
        public IIndex Next() { return m_Pos < m_Items.Count ? m_Items[m_Pos++] : null; }
        public void Reset() { m_Pos = 0; }
    }

    public class QueryFilterClass : IQueryFilter
    {
        public string WhereClause { get; set; }
        private ISpatialReference m_OutSR;
    }
    public class QueryFilter : QueryFilterClass { }

    public class SpatialFilterClass : QueryFilterClass, ISpatialFilter
    {
        public IGeometry Geometry { get; set; }
        public string GeometryField { get; set; }
        public esriSpatialRelEnum SpatialRel { get; set; } = esriSpatialRelEnum.esriSpatialRelIntersects;
        public esriSearchOrder SearchOrder { get; set; }

        /// <summary>交差: 範囲が重なり、頂点が相手の内側にあるか、辺が交わるか、点が一致する。
        /// 内包 (Within): 検索の形の頂点と辺の中点がすべて相手のポリゴンの内側か辺の上にある</summary>
        internal static bool Relates(ISpatialFilter f, IGeometry g)
        {
            if (g == null) return false;
            EnvelopeClass a = (EnvelopeClass)f.Geometry.Envelope, b = (EnvelopeClass)g.Envelope;
            if (!a.Intersects(b)) return false;
            if (f.SpatialRel == esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects) return true;
            if (f.SpatialRel == esriSpatialRelEnum.esriSpatialRelWithin) return Within(AsArea(f.Geometry), AsArea(g) as PolygonClass);
            // Every relation other than envelope-intersects and within is tested as plain
            // intersection here, so touches, contains, crosses and the rest all give the
            // intersects result; ArcObjects evaluates each relation by its own rule.
            return Intersects(AsArea(f.Geometry), AsArea(g)) || Intersects(AsArea(g), AsArea(f.Geometry));
        }

        private static bool Within(GeometryBase a, PolygonClass b)
        {
            if (b == null) return false;
            List<PointClass[]> eb = Edges(b);
            IEnumerable<PointClass> pts = a.Vertices().Concat(Edges(a).Select(e => new PointClass { X = (e[0].X + e[1].X) / 2, Y = (e[0].Y + e[1].Y) / 2 }));
            return pts.All(p => b.Rings.Sum(r => r.Contains(p.X, p.Y) ? 1 : 0) % 2 == 1 || eb.Any(e => OnEdge(p, e[0], e[1])));
        }
        private static bool OnEdge(PointClass p, PointClass s, PointClass t)
        {
            double len = Math.Sqrt((t.X - s.X) * (t.X - s.X) + (t.Y - s.Y) * (t.Y - s.Y));
            return Math.Abs((t.X - s.X) * (p.Y - s.Y) - (t.Y - s.Y) * (p.X - s.X)) <= 1e-9 * len
                && p.X >= Math.Min(s.X, t.X) - 1e-9 && p.X <= Math.Max(s.X, t.X) + 1e-9 && p.Y >= Math.Min(s.Y, t.Y) - 1e-9 && p.Y <= Math.Max(s.Y, t.Y) + 1e-9;
        }

        /// <summary>エンベロープは長方形のポリゴンとして比べる</summary>
        private static GeometryBase AsArea(IGeometry g)
        {
            EnvelopeClass e = g as EnvelopeClass;
            if (e == null) return (GeometryBase)g;
            PolygonClass p = new PolygonClass();
            RingClass r = new RingClass();
            r.Pts.AddRange(new[] { new PointClass { X = e.XMin, Y = e.YMin }, new PointClass { X = e.XMin, Y = e.YMax }, new PointClass { X = e.XMax, Y = e.YMax }, new PointClass { X = e.XMax, Y = e.YMin }, new PointClass { X = e.XMin, Y = e.YMin } });
            p.Parts.Add(r);
            return p;
        }

        private static bool Intersects(GeometryBase a, GeometryBase b)
        {
            PolygonClass pa = a as PolygonClass;
            foreach (PointClass p in b.Vertices())
            {
                if (pa != null && pa.Rings.Sum(r => r.Contains(p.X, p.Y) ? 1 : 0) % 2 == 1) return true;
                foreach (PointClass q in a.Vertices()) if (PathClass.Same(p, q)) return true;
            }
            List<PointClass[]> sa = Edges(a), sb = Edges(b);
            return sa.Any(x => sb.Any(y => Cross(x[0], x[1], y[0], y[1])));
        }
        private static List<PointClass[]> Edges(GeometryBase g)
        {
            PolycurveBase pc = g as PolycurveBase;
            List<PointClass[]> e = new List<PointClass[]>();
            if (pc != null) foreach (PathClass p in pc.Parts) for (int i = 0; i + 1 < p.Pts.Count; i++) e.Add(new[] { p.Pts[i], p.Pts[i + 1] });
            return e;
        }
        private static bool Cross(PointClass p1, PointClass p2, PointClass p3, PointClass p4)
        {
            Func<PointClass, PointClass, PointClass, double> o = (a, b, c) => (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X);
            double d1 = o(p3, p4, p1), d2 = o(p3, p4, p2), d3 = o(p1, p2, p3), d4 = o(p1, p2, p4);
            return ((d1 > 0) != (d2 > 0) || d1 == 0 || d2 == 0) && ((d3 > 0) != (d4 > 0) || d3 == 0 || d4 == 0);
        }
    }
    public class SpatialFilter : SpatialFilterClass { }

    /// <summary>where 句 (比較 =, &lt;&gt;, &lt;, &gt;, &lt;=, &gt;=, LIKE, IS [NOT] NULL, IN、AND / OR / NOT、括弧)</summary>
    internal class WhereClause
    {
        private readonly List<string> m_Tok = new List<string>();
        private int m_Pos;
        private Func<string, object> m_Get;

        public WhereClause(string text)
        {
            int i = 0;
            while (i < text.Length)
            {
                char c = text[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '\'')
                {
                    System.Text.StringBuilder sb = new System.Text.StringBuilder("'");
                    i++;
                    while (i < text.Length) { if (text[i] == '\'') { if (i + 1 < text.Length && text[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; } sb.Append(text[i++]); }
                    m_Tok.Add(sb.ToString());
                }
                else if ("()=,".IndexOf(c) >= 0) { m_Tok.Add(c.ToString()); i++; }
                else if (c == '<' || c == '>' || c == '!')
                {
                    if (i + 1 < text.Length && (text[i + 1] == '=' || text[i + 1] == '>')) { m_Tok.Add(text.Substring(i, 2)); i += 2; }
                    else { m_Tok.Add(c.ToString()); i++; }
                }
                else
                {
                    int s = i;
                    while (i < text.Length && !char.IsWhiteSpace(text[i]) && "()=,<>!'".IndexOf(text[i]) < 0) i++;
                    m_Tok.Add(text.Substring(s, i - s));
                }
            }
        }

        public bool Match(Func<string, object> get)
        {
            m_Get = get; m_Pos = 0;
            bool r = Or();
            if (m_Pos != m_Tok.Count) throw new System.Runtime.InteropServices.COMException("where 句が不正です: " + string.Join(" ", m_Tok));
            return r;
        }

        private string Peek { get { return m_Pos < m_Tok.Count ? m_Tok[m_Pos] : null; } }
        private bool Is(string k) { if (Peek != null && string.Equals(Peek, k, StringComparison.OrdinalIgnoreCase)) { m_Pos++; return true; } return false; }
        private bool Or() { bool r = And(); while (Is("OR")) r = And() | r; return r; }
        private bool And() { bool r = Not(); while (Is("AND")) r = Not() & r; return r; }
        private bool Not()
        {
            if (Is("NOT")) return !Not();
            if (Is("(")) { bool r = Or(); Is(")"); return r; }
            return Compare();
        }

        private object Operand()
        {
            string t = m_Tok[m_Pos++];
            if (t.StartsWith("'")) return t.Substring(1);
            double d;
            if (double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
            return m_Get(t.Trim('[', ']', '"'));
        }

        private bool Compare()
        {
            object left = Operand();
            if (Is("IS")) { bool not = Is("NOT"); Is("NULL"); return (left is DBNull) != not; }
            if (Is("IN"))
            {
                Is("(");
                bool any = false;
                do { any |= Cmp(left, Operand()) == 0; } while (Is(","));
                Is(")");
                return any;
            }
            if (Is("LIKE"))
            {
                string pat = "^" + System.Text.RegularExpressions.Regex.Escape(Convert.ToString(Operand())).Replace("%", ".*").Replace("_", ".") + "$";
                return !(left is DBNull) && System.Text.RegularExpressions.Regex.IsMatch(Convert.ToString(left, CultureInfo.InvariantCulture), pat);
            }
            string op = m_Tok[m_Pos++];
            object right = Operand();
            if (left is DBNull || right is DBNull) return false;
            int c = Cmp(left, right);
            switch (op)
            {
                case "=": return c == 0;
                case "<>": case "!=": return c != 0;
                case "<": return c < 0;
                case ">": return c > 0;
                case "<=": return c <= 0;
                case ">=": return c >= 0;
            }
            throw new System.Runtime.InteropServices.COMException("where 句の演算子が不正です: " + op);
        }

        private static int Cmp(object a, object b)
        {
            if (a is DBNull || b is DBNull) return a is DBNull && b is DBNull ? 0 : 1;
            if (!(a is string) && !(b is string) || (IsNum(a) && IsNum(b)))
                return Convert.ToDouble(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(b, CultureInfo.InvariantCulture));
            return string.CompareOrdinal(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture));
        }
        private static bool IsNum(object o) { double d; return !(o is string) || double.TryParse((string)o, NumberStyles.Float, CultureInfo.InvariantCulture, out d); }
    }

    /// <summary>テーブルの並べ替え</summary>
    public class TableSortClass : ITableSort2
    {
        public string Fields { get; set; }
        public ITable Table { get; set; }
        public IQueryFilter QueryFilter { get; set; }
        private readonly Dictionary<string, bool> m_Asc = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        public bool get_Ascending(string field) { bool b; return !m_Asc.TryGetValue(field, out b) || b; }
        public void set_Ascending(string field, bool value) { m_Asc[field] = value; }
        public void set_Ascending_2(string field, bool value) { m_Asc[field] = value; }
        private List<RowData> m_Sorted;
        /// <summary>
        /// The trackCancel argument is ignored, so a sort cannot be cancelled, unlike ArcObjects.
        /// </summary>
        public void Sort(ITrackCancel trackCancel)
        {
            TableClass t = (TableClass)Table;
            IEnumerable<RowData> rows = t.Select(QueryFilter);
            IOrderedEnumerable<RowData> o = null;
            foreach (string f in (Fields ?? "").Split(',').Select(x => x.Trim()).Where(x => x.Length > 0))
            {
                string name = f;
                Func<RowData, object> key = r => { object v = RowClass.Read(t, r, name); return v is DBNull ? null : v; };
                bool asc = get_Ascending(name);
                o = o == null ? (asc ? rows.OrderBy(key) : rows.OrderByDescending(key)) : (asc ? o.ThenBy(key) : o.ThenByDescending(key));
            }
            m_Sorted = (o ?? rows).ToList();
        }
        public ICursor Rows { get { return new CursorClass((TableClass)Table, m_Sorted, false); } }
    }
    public class TableSort : TableSortClass { }

    /// <summary>オブジェクト クラスの既定のフィールド (OBJECTID)</summary>
    public class ObjectClassDescriptionClass : IObjectClassDescription
    {
        public virtual IFields RequiredFields
        {
            get
            {
                FieldsClass fs = new FieldsClass();
                IFieldEdit oid = new FieldClass();
                oid.Name_2 = "OBJECTID"; oid.AliasName_2 = "OBJECTID"; oid.Type_2 = esriFieldType.esriFieldTypeOID;
                fs.AddField(oid);
                return fs;
            }
        }
    }
    public class ObjectClassDescription : ObjectClassDescriptionClass { }

    /// <summary>フィーチャクラスの既定のフィールド (OBJECTID と Shape)</summary>
    public class FeatureClassDescriptionClass : ObjectClassDescriptionClass, IFeatureClassDescription
    {
        public override IFields RequiredFields
        {
            get
            {
                FieldsClass fs = (FieldsClass)base.RequiredFields;
                IGeometryDefEdit gd = new GeometryDefClass();
                gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon;
                IFieldEdit shape = new FieldClass();
                shape.Name_2 = ShapeFieldName; shape.AliasName_2 = ShapeFieldName; shape.Type_2 = esriFieldType.esriFieldTypeGeometry;
                shape.GeometryDef_2 = gd;
                fs.AddField(shape);
                return fs;
            }
        }
        public string ShapeFieldName { get { return "Shape"; } }
        public virtual esriFeatureType FeatureType { get { return esriFeatureType.esriFTSimple; } }
    }
    public class FeatureClassDescription : FeatureClassDescriptionClass { }

    /// <summary>フィールド名の検査: そのまま写し、エラーはない</summary>
    public class FieldCheckerClass : IFieldChecker
    {
        public IWorkspace ValidateWorkspace { get; set; }
        public IWorkspace InputWorkspace { get; set; }
        public void Validate(IFields fields, out IEnumFieldError error, out IFields fixedFields)
        {
            error = null;
            // The field set is copied unchanged and no error is reported, whereas the ArcObjects
            // field checker renames invalid or reserved field names for the target workspace.
            fixedFields = (IFields)((IClone)fields).Clone();
        }
    }
}

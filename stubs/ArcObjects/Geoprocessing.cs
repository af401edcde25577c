// ArcGIS (ArcObjects) の代用: ジオプロセシング。パラメータ、値、データ型 (CreateValue(text))、値テーブル、ドメイン、
// メッセージ、GPUtilities (UnpackGPValue、PackGPValue、InternalValidate、OpenDataset)、ツール名の一覧。
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.DataSourcesFile;

namespace ESRI.ArcGIS.Geoprocessing
{
    // ---- 値 ----
    /// <summary>値の共通部分: 文字列で持つ</summary>
    public abstract class GPValueBase : IGPValue
    {
        protected string m_Text = "";
        public abstract IGPDataType DataType { get; }
        public virtual string GetAsText() { return m_Text; }
        public virtual IGPMessage SetAsText(string text) { m_Text = text ?? ""; return new GPMessageClass(); }
        public virtual bool IsEmpty() { return string.IsNullOrEmpty(GetAsText()); }
        public virtual void Empty() { SetAsText(""); }
    }

    public class GPStringClass : GPValueBase, IGPString
    {
        public override IGPDataType DataType { get { return new GPStringTypeClass(); } }
        public string Value { get { return m_Text; } set { m_Text = value ?? ""; } }
    }

    public class GPLongClass : GPValueBase, IGPLong
    {
        public override IGPDataType DataType { get { return new GPLongTypeClass(); } }
        public int Value { get { int v; int.TryParse(m_Text, out v); return v; } set { m_Text = value.ToString(CultureInfo.InvariantCulture); } }
        public override IGPMessage SetAsText(string text)
        {
            int v;
            if (!string.IsNullOrEmpty(text) && !int.TryParse(text, out v)) return GPMessageClass.Error("整数ではありません: " + text);
            return base.SetAsText(text);
        }
    }

    public class GPBooleanClass : GPValueBase, IGPBoolean
    {
        public GPBooleanClass() { m_Text = "false"; }
        public override IGPDataType DataType { get { return new GPBooleanTypeClass(); } }
        public bool Value { get { return m_Text == "true"; } set { m_Text = value ? "true" : "false"; } }
        public override IGPMessage SetAsText(string text)
        {
            string t = (text ?? "").Trim().ToLowerInvariant();
            if (t == "true" || t == "1" || t == "yes") Value = true;
            else if (t == "false" || t == "0" || t == "no" || t == "") Value = false;
            else return GPMessageClass.Error("真偽値ではありません: " + text);
            return new GPMessageClass();
        }
        public override bool IsEmpty() { return false; }
    }

    /// <summary>データ要素 (ファイル、フォルダ、フィーチャクラス、テーブル): カタログ パスを持つ</summary>
    public abstract class DEValueBase : GPValueBase
    {
        /// <summary>入力として存在するか</summary>
        internal abstract bool Exists();
    }

    public class DEFeatureClassClass : DEValueBase
    {
        public override IGPDataType DataType { get { return new DEFeatureClassTypeClass(); } }
        internal override bool Exists() { return GPUtilitiesClass.OpenPath(m_Text) is IFeatureClass; }
    }
    public class DEFeatureClass : DEFeatureClassClass { }

    public class DETableClass : DEValueBase
    {
        public override IGPDataType DataType { get { return new DETableTypeClass(); } }
        internal override bool Exists() { return GPUtilitiesClass.OpenPath(m_Text) is ITable; }
    }
    public class DETable : DETableClass { }

    /// <summary>ワークスペース: パスの拡張子からファクトリを決める (.gdb ファイル、.mdb パーソナル、.sde SDE、ほかはフォルダ)</summary>
    public class DEWorkspaceClass : DEValueBase, IDEWorkspace
    {
        public override IGPDataType DataType { get { return new DEWorkspaceTypeClass(); } }
        private string m_ProgID;
        private esriWorkspaceType? m_Type;
        public string WorkspaceFactoryProgID
        {
            get
            {
                if (m_ProgID != null) return m_ProgID;
                string p = m_Text.TrimEnd('/', '\\').ToLowerInvariant();
                if (p.EndsWith(".gdb")) return "esriDataSourcesGDB.FileGDBWorkspaceFactory.1";
                if (p.EndsWith(".mdb")) return "esriDataSourcesGDB.AccessWorkspaceFactory.1";
                if (p.EndsWith(".sde")) return "esriDataSourcesGDB.SdeWorkspaceFactory.1";
                return "esriDataSourcesFile.ShapefileWorkspaceFactory.1";
            }
            set { m_ProgID = value; }
        }
        public esriWorkspaceType WorkspaceType
        {
            get { return m_Type ?? WorkspaceFactoryBase.ByProgID(WorkspaceFactoryProgID).WorkspaceType; }
            set { m_Type = value; }
        }
        private IPropertySet m_Props;
        public IPropertySet ConnectionProperties
        {
            get
            {
                if (m_Props != null) return m_Props;
                IPropertySet ps = new PropertySetClass();
                ps.SetProperty("DATABASE", m_Text.EndsWith(".sde", StringComparison.OrdinalIgnoreCase) ? SdeWorkspaceFactoryClass.Folder(m_Text) : m_Text);
                return ps;
            }
            set { m_Props = value; }
        }
        internal override bool Exists()
        {
            return Directory.Exists(m_Text) ? !m_Text.TrimEnd('/', '\\').EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) || File.Exists(m_Text) : File.Exists(m_Text);
        }
    }
    public class DEWorkspace : DEWorkspaceClass { }

    public class GPCoordinateSystemClass : GPValueBase, IGPCoordinateSystem
    {
        public override IGPDataType DataType { get { return new GPCoordinateSystemTypeClass(); } }
        private ISpatialReference m_SR;
        public ISpatialReference SpatialReference { get { return m_SR; } set { m_SR = value; m_Text = value == null ? "" : value.Name; } }
        /// <summary>文字列は WKID (数字) か名前</summary>
        public override IGPMessage SetAsText(string text)
        {
            int code;
            if (int.TryParse(text, out code))
            {
                SpatialReferenceEnvironmentClass env = new SpatialReferenceEnvironmentClass();
                SpatialReference = SpatialReferenceEnvironmentClass.IsGeographic(code) ? (ISpatialReference)env.CreateGeographicCoordinateSystem(code) : env.CreateProjectedCoordinateSystem(code);
                return new GPMessageClass();
            }
            return base.SetAsText(text);
        }
    }

    /// <summary>範囲: "既定" / "MAXOF" / "MINOF" または "xmin ymin xmax ymax"</summary>
    public class GPExtentClass : GPValueBase, IGPExtent
    {
        public override IGPDataType DataType { get { return new GPExtentTypeClass(); } }
        public IEnvelope GetExtent(out esriGPExtentEnum extentType)
        {
            string t = m_Text.Trim().ToUpperInvariant();
            extentType = t == "MAXOF" ? esriGPExtentEnum.esriGPExtentMaxOf : t == "MINOF" ? esriGPExtentEnum.esriGPExtentMinOf : t == "" || t == "DEFAULT" ? esriGPExtentEnum.esriGPExtentDefault : esriGPExtentEnum.esriGPExtentValue;
            EnvelopeClass env = new EnvelopeClass();
            if (extentType == esriGPExtentEnum.esriGPExtentValue)
            {
                double[] v = t.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(x => double.Parse(x, CultureInfo.InvariantCulture)).ToArray();
                env.PutCoords(v[0], v[1], v[2], v[3]);
            }
            return env;
        }
        public override IGPMessage SetAsText(string text)
        {
            string t = (text ?? "").Trim().ToUpperInvariant();
            double d;
            string[] v = t.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (!(t == "" || t == "DEFAULT" || t == "MAXOF" || t == "MINOF" || (v.Length == 4 && v.All(x => double.TryParse(x, NumberStyles.Float, CultureInfo.InvariantCulture, out d)))))
                return GPMessageClass.Error("範囲が不正です: " + text);
            return base.SetAsText(text);
        }
        public override bool IsEmpty() { return false; }
    }
    public class GPExtent : GPExtentClass { }

    /// <summary>値テーブル: 行は ";"、列は空白で区切る</summary>
    public class GPValueTableClass : GPValueBase, IGPValueTable
    {
        private readonly List<IGPDataType> m_Types = new List<IGPDataType>();
        private readonly List<List<IGPValue>> m_Rows = new List<List<IGPValue>>();
        public override IGPDataType DataType { get { GPValueTableTypeClass t = new GPValueTableTypeClass(); foreach (IGPDataType d in m_Types) t.AddDataType(d, "", 0, null); return t; } }
        public int RecordCount { get { return m_Rows.Count; } }
        internal int ColumnCount { get { return m_Types.Count; } }
        public IGPDataType get_DataType(int index) { return m_Types[index]; }
        public IGPValue get_Value(int row, int column) { return m_Rows[row][column]; }
        public void AddDataType(IGPDataType dataType) { m_Types.Add(dataType); }
        /// <summary>列ごとに値を持つ行を足す。値でない要素 (文字列など) はその列の型の値にし、足りない列は空の値にする</summary>
        public void AddRecord(IArray values)
        {
            m_Rows.Add(Enumerable.Range(0, Math.Max(values.Count, m_Types.Count)).Select(i =>
            {
                object o = i < values.Count ? values.get_Element(i) : null;
                if (o is IGPValue) return (IGPValue)o;
                IGPDataType t = i < m_Types.Count ? m_Types[i] : new GPStringTypeClass();
                return t.CreateValue(o == null ? "" : o.ToString());
            }).ToList());
        }
        public void RemoveRecord(int index) { m_Rows.RemoveAt(index); }
        public void SetValue(int row, int column, IGPValue value) { m_Rows[row][column] = value; }
        public IGPValue GetValue(int row, int column) { return m_Rows[row][column]; }
        public override string GetAsText() { return string.Join(";", m_Rows.Select(r => string.Join(" ", r.Select(v => v.GetAsText())))); }
        public override IGPMessage SetAsText(string text)
        {
            m_Rows.Clear();
            foreach (string row in (text ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                // Columns are split only at spaces, and the last column takes the rest of the row.
                // Quoted values, which ArcGIS value-table text uses for values containing spaces,
                // are not unquoted here. A value with spaces in any column but the last is
                // therefore cut apart.
                string[] cols = row.Trim().Split(new[] { ' ' }, m_Types.Count == 0 ? 1 : m_Types.Count, StringSplitOptions.RemoveEmptyEntries);
                List<IGPValue> vals = new List<IGPValue>();
                for (int i = 0; i < Math.Max(1, m_Types.Count); i++)
                {
                    IGPDataType t = i < m_Types.Count ? m_Types[i] : new GPStringTypeClass();
                    vals.Add(t.CreateValue(i < cols.Length ? cols[i] : ""));
                }
                m_Rows.Add(vals);
            }
            return new GPMessageClass();
        }
        public override bool IsEmpty() { return m_Rows.Count == 0; }
    }

    // ---- データ型 ----
    public abstract class GPDataTypeBase : IGPDataType
    {
        public virtual string Name { get { return GetType().Name.Replace("Class", ""); } }
        public virtual string DisplayName { get { return Name; } }
        /// <summary>
        /// FullName is always null in this stub, whereas ArcObjects returns a name object for the
        /// data type.
        /// </summary>
        public IName FullName { get { return null; } }
        protected abstract IGPValue NewValue();
        public IGPValue CreateValue(string text)
        {
            IGPValue v = NewValue();
            IGPMessage m = v.SetAsText(text);
            if (m != null && m.IsError()) throw new ArgumentException(m.Description);
            return v;
        }
        /// <summary>
        /// Only the domain is checked here, and the value is never compared with this data type.
        /// ArcObjects also rejects a value of the wrong type.
        /// </summary>
        public IGPMessage ValidateValue(IGPValue value, IGPDomain domain)
        {
            return domain == null ? new GPMessageClass() : domain.ValidateValue(value);
        }
    }
    public class GPStringTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new GPStringClass(); } }
    public class GPLongTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new GPLongClass(); } }
    public class GPBooleanTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new GPBooleanClass(); } }
    public class DEWorkspaceTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new DEWorkspaceClass(); } }
    public class DEFeatureClassTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new DEFeatureClassClass(); } }
    public class DETableTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new DETableClass(); } }
    public class GPCoordinateSystemTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new GPCoordinateSystemClass(); } }
    public class GPExtentTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new GPExtentClass(); } }
    public class GPExtentType : GPExtentTypeClass { }
    public class GPStringType : GPStringTypeClass { }
    public class DEWorkspaceType : DEWorkspaceTypeClass { }

    public class GPValueTableTypeClass : GPDataTypeBase, IGPValueTableType
    {
        private readonly List<IGPDataType> m_Types = new List<IGPDataType>();
        /// <summary>
        /// The name, width and domain arguments are dropped, and only the column type is kept.
        /// ArcObjects stores all of them for the column.
        /// </summary>
        public void AddDataType(IGPDataType dataType, string name, int width, IGPDomain domain) { m_Types.Add(dataType); }
        protected override IGPValue NewValue()
        {
            GPValueTableClass t = new GPValueTableClass();
            foreach (IGPDataType d in m_Types) t.AddDataType(d);
            return t;
        }
    }

    // ---- ドメイン ----
    public class GPCodedValueDomainClass : IGPCodedValueDomain
    {
        private readonly List<KeyValuePair<IGPValue, string>> m_Codes = new List<KeyValuePair<IGPValue, string>>();
        public int CodeCount { get { return m_Codes.Count; } }
        public IGPValue get_Value(int index) { return m_Codes[index].Key; }
        public string get_Name(int index) { return m_Codes[index].Value; }
        public void AddStringCode(string value, string name) { m_Codes.Add(new KeyValuePair<IGPValue, string>(new GPStringClass { Value = value }, name)); }
        public void Empty() { m_Codes.Clear(); }
        public IGPMessage ValidateValue(IGPValue value)
        {
            string t = value.GetAsText();
            if (t.Length == 0 || m_Codes.Any(c => c.Key.GetAsText() == t)) return new GPMessageClass();
            return GPMessageClass.Error("値がドメインにありません: " + t);
        }
    }

    public class GPFileDomainClass : IGPFileDomain
    {
        private readonly List<string> m_Types = new List<string>();
        public void AddType(string type) { m_Types.Add(type.TrimStart('.').ToLowerInvariant()); }
        public IGPMessage ValidateValue(IGPValue value)
        {
            string ext = Path.GetExtension(value.GetAsText()).TrimStart('.').ToLowerInvariant();
            if (value.GetAsText().Length == 0 || m_Types.Count == 0 || m_Types.Contains(ext)) return new GPMessageClass();
            return GPMessageClass.Error("ファイルの種類が不正です: " + value.GetAsText());
        }
    }

    public class GPFeatureClassDomainClass : IGPFeatureClassDomain
    {
        private readonly List<esriGeometryType> m_Types = new List<esriGeometryType>();
        private readonly List<esriFeatureType> m_FTypes = new List<esriFeatureType>();
        public void AddType(esriGeometryType type) { m_Types.Add(type); }
        public void AddFeatureType(esriFeatureType type) { m_FTypes.Add(type); }
        public IGPMessage ValidateValue(IGPValue value)
        {
            IFeatureClass fc = GPUtilitiesClass.OpenPath(value.GetAsText()) as IFeatureClass;
            if (fc == null || ((m_Types.Count == 0 || m_Types.Contains(fc.ShapeType)) && (m_FTypes.Count == 0 || m_FTypes.Contains(fc.FeatureType)))) return new GPMessageClass();
            return GPMessageClass.Error("フィーチャクラスの種類が不正です: " + value.GetAsText());
        }
    }

    public class GPDatasetDomainClass : IGPDatasetDomain
    {
        private readonly List<esriDatasetType> m_Types = new List<esriDatasetType>();
        public void AddType(esriDatasetType type) { m_Types.Add(type); }
        public IGPMessage ValidateValue(IGPValue value)
        {
            IDataset ds = GPUtilitiesClass.OpenPath(value.GetAsText()) as IDataset;
            if (ds == null || m_Types.Count == 0 || m_Types.Contains(ds.Type)) return new GPMessageClass();
            return GPMessageClass.Error("データセットの種類が不正です: " + value.GetAsText());
        }
    }

    public class GPCompositeDomainClass : IGPCompositeDomain
    {
        private readonly List<IGPDomain> m_Domains = new List<IGPDomain>();
        public void AddDomain(IGPDomain domain) { m_Domains.Add(domain); }
        public void ReplaceDomain(int index, IGPDomain domain) { m_Domains[index] = domain; }
        public int Count { get { return m_Domains.Count; } }
        /// <summary>どれか一つのドメインに合えばよい (Nothing のドメインは何でも受ける)</summary>
        public IGPMessage ValidateValue(IGPValue value)
        {
            IGPMessage last = new GPMessageClass();
            foreach (IGPDomain d in m_Domains) { if (d == null) return new GPMessageClass(); last = d.ValidateValue(value); if (!last.IsError()) return last; }
            return last;
        }
    }

    // ---- パラメータ ----
    public class GPParameterClass : IGPParameterEdit3
    {
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public IGPDataType DataType { get; set; }
        public IGPValue Value { get; set; }
        public esriGPParameterDirection Direction { get; set; }
        public esriGPParameterType ParameterType { get; set; }
        public IGPDomain Domain { get; set; }
        public bool Enabled { get; set; } = true;
        public string Category { get; set; }
    }

    // ---- メッセージ ----
    public class GPMessageClass : IGPMessage
    {
        public esriGPMessageType Type { get; set; }
        public int ErrorCode { get; set; }
        public string Description { get; set; } = "";
        public bool IsError() { return Type == esriGPMessageType.esriGPMessageTypeError || Type == esriGPMessageType.esriGPMessageTypeAbort; }
        public bool IsWarning() { return Type == esriGPMessageType.esriGPMessageTypeWarning; }
        internal static GPMessageClass Error(string text) { return new GPMessageClass { Type = esriGPMessageType.esriGPMessageTypeError, ErrorCode = -1, Description = text }; }
    }

    /// <summary>メッセージの並び。IGPMessage としてはどれかがエラーならエラー。</summary>
    public class GPMessagesClass : IGPMessages
    {
        private readonly List<IGPMessage> m_Items = new List<IGPMessage>();
        /// <summary>
        /// Setting Type or Description has no effect here; both are always derived from the
        /// messages in the list. On an ArcObjects message, these properties can be set.
        /// </summary>
        public esriGPMessageType Type { get { return MaxSeverity(); } set { } }
        public string Description { get { return string.Join(Environment.NewLine, m_Items.Where(m => m.Description.Length > 0).Select(m => m.Description)); } set { } }
        public bool IsError() { return m_Items.Any(m => m.IsError()); }
        public bool IsWarning() { return !IsError() && m_Items.Any(m => m.IsWarning()); }
        public int Count { get { return m_Items.Count; } }
        public void InitializeMessages(int count) { m_Items.Clear(); for (int i = 0; i < count; i++) m_Items.Add(new GPMessageClass()); }
        public IGPMessage GetMessage(int index) { return m_Items[index]; }
        public void Add(IGPMessage message) { m_Items.Add(message); }
        public void AddMessage(string message) { m_Items.Add(new GPMessageClass { Type = esriGPMessageType.esriGPMessageTypeInformative, Description = message }); }
        public void AddWarning(string message) { m_Items.Add(new GPMessageClass { Type = esriGPMessageType.esriGPMessageTypeWarning, Description = message }); }
        public void AddError(int errorCode, string message) { m_Items.Add(new GPMessageClass { Type = esriGPMessageType.esriGPMessageTypeError, ErrorCode = errorCode, Description = message }); }
        public void AddMessages(IGPMessages messages) { for (int i = 0; i < messages.Count; i++) m_Items.Add(messages.GetMessage(i)); }
        private void Put(int index, IGPMessage m) { while (m_Items.Count <= index) m_Items.Add(new GPMessageClass()); m_Items[index] = m; }
        public void ReplaceError(int index, int errorCode, string message) { Put(index, new GPMessageClass { Type = esriGPMessageType.esriGPMessageTypeError, ErrorCode = errorCode, Description = message }); }
        public void ReplaceWarning(int index, string message) { Put(index, new GPMessageClass { Type = esriGPMessageType.esriGPMessageTypeWarning, Description = message }); }
        public void Replace(int index, IGPMessage message) { Put(index, message); }
        public void Remove(int index) { m_Items.RemoveAt(index); }
        public void Clear() { m_Items.Clear(); }
        public esriGPMessageType MaxSeverity()
        {
            return IsError() ? esriGPMessageType.esriGPMessageTypeError : m_Items.Any(m => m.IsWarning()) ? esriGPMessageType.esriGPMessageTypeWarning : esriGPMessageType.esriGPMessageTypeInformative;
        }
    }

    // ---- GPUtilities ----
    public class GPUtilitiesClass : IGPUtilities3
    {
        public IGPValue UnpackGPValue(object Value)
        {
            IGPParameter p = Value as IGPParameter;
            return p != null ? p.Value : Value as IGPValue;
        }

        public void PackGPValue(IGPValue Value, IGPParameter Parameter) { ((IGPParameterEdit)Parameter).Value = Value; }

        /// <summary>パラメータごとに一つのメッセージ: 必須の値がない、型・ドメインに合わない、入力のデータがない、はエラー。
        /// 定義 (型・ドメイン・必須・方向) は paramInfo、値は paramvalues から取る。</summary>
        public IGPMessages InternalValidate(IArray paramInfo, IArray paramvalues, bool updateValues, bool delayedValidation, IGPEnvironmentManager envMgr)
        {
            GPMessagesClass msgs = new GPMessagesClass();
            for (int i = 0; i < paramvalues.Count; i++)
            {
                IGPParameter pv = (IGPParameter)paramvalues.get_Element(i);
                IGPParameter p = paramInfo != null && i < paramInfo.Count ? (IGPParameter)paramInfo.get_Element(i) : pv;
                IGPValue v = UnpackGPValue(pv);
                IGPMessage m = new GPMessageClass();
                bool empty = v == null || v.IsEmpty();
                if (!pv.Enabled) { }
                else if (empty)
                {
                    if (p.ParameterType == esriGPParameterType.esriGPParameterTypeRequired) m = GPMessageClass.Error(p.DisplayName + ": 値が必要です");
                }
                else
                {
                    // ツールが Validate で値の側に置いたドメイン (コード値の一覧など) を優先する
                    IGPDomain d = pv.Domain ?? p.Domain;
                    GPValueTableClass vtd = v as GPValueTableClass;
                    // 値テーブルではドメインを各行の最初の列に当てる
                    if (d != null && vtd != null) { for (int r = 0; r < vtd.RecordCount && !m.IsError(); r++) m = d.ValidateValue(vtd.GetValue(r, 0)); }
                    else if (d != null) m = d.ValidateValue(v);
                    if (!m.IsError() && p.Direction == esriGPParameterDirection.esriGPParameterDirectionInput) m = CheckExists(p, v);
                }
                msgs.Add(m);
            }
            return msgs;
        }

        private static IGPMessage CheckExists(IGPParameter p, IGPValue v)
        {
            DEValueBase de = v as DEValueBase;
            if (de != null && !de.Exists()) return GPMessageClass.Error(p.DisplayName + ": データが存在しません: " + de.GetAsText());
            GPValueTableClass vt = v as GPValueTableClass;
            if (vt != null)
                for (int r = 0; r < vt.RecordCount; r++)
                    for (int c = 0; c < vt.ColumnCount; c++)
                    {
                        DEValueBase d = vt.GetValue(r, c) as DEValueBase;
                        if (d != null && !d.Exists()) return GPMessageClass.Error(p.DisplayName + ": データが存在しません: " + d.GetAsText());
                    }
            return new GPMessageClass();
        }

        public IDataset OpenDataset(IGPValue Value)
        {
            IDataset o = OpenPath(Value.GetAsText()) as IDataset;
            if (o == null) throw new System.Runtime.InteropServices.COMException("データセットを開けません: " + Value.GetAsText());
            return o;
        }

        /// <summary>カタログ パス (ワークスペース\[データセット\]名前) を開く。開けなければ null。</summary>
        internal static object OpenPath(string path)
        {
            if (string.IsNullOrEmpty(path)) return null;
            string norm = path.Replace('\\', '/');
            foreach (string ext in new[] { ".gdb", ".mdb", ".sde" })
            {
                int i = norm.IndexOf(ext + "/", StringComparison.OrdinalIgnoreCase);
                if (i < 0 && norm.EndsWith(ext, StringComparison.OrdinalIgnoreCase)) i = norm.Length - ext.Length;
                if (i < 0) continue;
                string wsPath = norm.Substring(0, i + ext.Length);
                string rest = norm.Substring(Math.Min(norm.Length, i + ext.Length + 1));
                DEWorkspaceClass dew = new DEWorkspaceClass();
                dew.SetAsText(wsPath);
                IWorkspaceFactory f = WorkspaceFactoryBase.ByProgID(dew.WorkspaceFactoryProgID);
                if (!((WorkspaceFactoryBase)f).IsWorkspace(wsPath) && ext != ".sde") return null;
                IWorkspace ws = f.OpenFromFile(wsPath, 0);
                if (rest.Length == 0) return ws;
                string name = rest.Split('/').Last();
                IWorkspace2 ws2 = (IWorkspace2)ws;
                if (ws2.get_NameExists(esriDatasetType.esriDTFeatureClass, name)) return ((IFeatureWorkspace)ws).OpenFeatureClass(name);
                if (ws2.get_NameExists(esriDatasetType.esriDTTable, name)) return ((IFeatureWorkspace)ws).OpenTable(name);
                if (ws2.get_NameExists(esriDatasetType.esriDTFeatureDataset, name)) return ((IFeatureWorkspace)ws).OpenFeatureDataset(name);
                return null;
            }
            if (path.EndsWith(".lyr", StringComparison.OrdinalIgnoreCase) && File.Exists(path))
            {
                ILayerFile lf = new LayerFileClass();
                lf.Open(path);
                return lf.Layer;
            }
            // Any other path, such as a shapefile or dBASE table in a plain folder, gives null
            // here, whereas ArcGIS opens it as a feature class or table. DEFeatureClass and
            // DETable values pointing at such a path therefore fail Exists, and OpenDataset throws
            // for them.
            return null;
        }
    }

    // ---- ツール名 ----
    public class GPFunctionNameClass : IGPFunctionName
    {
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public string Category { get; set; }
        public string Description { get; set; }
        public object Factory { get; set; }
    }

    public class EnumGPNameClass : ArrayClass, IEnumGPName
    {
        private int m_Pos;
        public IGPName Next() { return m_Pos < Count ? (IGPName)get_Element(m_Pos++) : null; }
        public void Reset() { m_Pos = 0; }
    }
}

namespace ESRI.ArcGIS.DataSourcesFile
{
    using ESRI.ArcGIS.Geoprocessing;

    public class DEFileClass : DEValueBase
    {
        public override IGPDataType DataType { get { return new DEFileTypeClass(); } }
        internal override bool Exists() { return File.Exists(m_Text); }
    }
    public class DEFile : DEFileClass { }

    public class DEFolderClass : DEValueBase
    {
        public override IGPDataType DataType { get { return new DEFolderTypeClass(); } }
        internal override bool Exists() { return Directory.Exists(m_Text); }
    }
    public class DEFolder : DEFolderClass { }

    public class DELayerClass : DEValueBase
    {
        public override IGPDataType DataType { get { return new DELayerTypeClass(); } }
        internal override bool Exists() { return File.Exists(m_Text); }
    }

    public class DEFileTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new DEFileClass(); } }
    public class DEFolderTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new DEFolderClass(); } }
    public class DELayerTypeClass : GPDataTypeBase { protected override IGPValue NewValue() { return new DELayerClass(); } }
    public class DEFileType : DEFileTypeClass { }
    public class DELayer : DELayerClass { }
    public class DELayerType : DELayerTypeClass { }
}

// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.esriSystem のクラス (配列、プロパティセット、UID、進行状況、ZIP)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.esriSystem
{
    public class ArrayClass : IArray
    {
        protected readonly List<object> m_Items = new List<object>();
        public int Count { get { return m_Items.Count; } }
        public object get_Element(int index) { return m_Items[index]; }
        public void Add(object unk) { m_Items.Add(unk); }
        public void Remove(int index) { m_Items.RemoveAt(index); }
    }

    public class PropertySetClass : IPropertySet, IPersistStream
    {
        /// <summary>プロパティを JSON にしてストリームに書く (値のオブジェクト、たとえば IName は型ごと書き、読むと同じ型に戻る)</summary>
        public void Save(IStream pstm, int fClearDirty)
        {
            ((MemoryBlobStreamClass)pstm).Data = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(m_Props, Persist));
        }
        /// <summary>
        /// Load and Save both accept only a MemoryBlobStreamClass, so any other IStream fails the
        /// cast, whereas ArcObjects property sets persist to any stream; Save also ignores
        /// fClearDirty.
        /// </summary>
        public void Load(IStream pstm)
        {
            m_Props.Clear();
            Dictionary<string, object> d = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, object>>(System.Text.Encoding.UTF8.GetString(((MemoryBlobStreamClass)pstm).Data), Persist);
            foreach (KeyValuePair<string, object> kv in d) m_Props[kv.Key] = kv.Value;
        }
        private static readonly Newtonsoft.Json.JsonSerializerSettings Persist = new Newtonsoft.Json.JsonSerializerSettings { TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto };
        [Newtonsoft.Json.JsonProperty]
        private readonly Dictionary<string, object> m_Props = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public int Count { get { return m_Props.Count; } }
        public object GetProperty(string name)
        {
            object v;
            if (!m_Props.TryGetValue(name, out v)) throw new System.Runtime.InteropServices.COMException("プロパティがありません: " + name);
            return v;
        }
        public void SetProperty(string name, object value) { m_Props[name] = value; }
        public void GetAllProperties(ref object names, ref object values)
        {
            names = m_Props.Keys.ToArray();
            values = m_Props.Values.ToArray();
        }
    }
    public class PropertySet : PropertySetClass { }

    public class UIDClass : UID { }

    public class MemoryBlobStreamClass : IMemoryBlobStream, IMemoryBlobStreamVariant
    {
        internal byte[] Data = new byte[0];
        public void ExportToVariant(out object value) { value = Data.Clone(); }
        public void ImportFromVariant(object value) { Data = value as byte[] ?? new byte[0]; }
    }

    public class StepProgressorClass : IStepProgressor
    {
        public int MinRange { get; set; }
        public int MaxRange { get; set; }
        public int StepValue { get; set; }
        public int Position { get; set; }
        public string Message { get; set; }
        /// <summary>
        /// Show displays nothing here, unlike ArcObjects.
        /// </summary>
        public void Show() { }
        public int Step() { Position += StepValue; return Position; }
    }

    /// <summary>キャンセル状態と進行状況を持つ。Cancel 後は Continue が false を返す。</summary>
    public class TrackCancelClass : ITrackCancel
    {
        private bool m_Cancelled;
        public IStepProgressor Progressor { get; set; } = new StepProgressorClass();
        /// <summary>
        /// CancelOnClick and CancelOnKeyPress are only stored here: no click or key press cancels
        /// anything, so only Cancel makes Continue return false.
        /// </summary>
        public bool CancelOnClick { get; set; }
        public bool CancelOnKeyPress { get; set; }
        public bool Continue() { return !m_Cancelled; }
        public void Cancel() { m_Cancelled = true; }
        public void Reset() { m_Cancelled = false; }
    }

    public class EnumBSTRClass : IEnumBSTR
    {
        private readonly List<string> m_Items;
        private int m_Pos;
        public EnumBSTRClass(IEnumerable<string> items) { m_Items = items.ToList(); }
        public string Next() { return m_Pos < m_Items.Count ? m_Items[m_Pos++] : null; }
        public void Reset() { m_Pos = 0; }
    }

    /// <summary>ZIP 書庫。System.IO.Compression に渡す。</summary>
    public class ZipArchiveClass : IZipArchive
    {
        private string m_Path;
        public void OpenArchive(string archiveName)
        {
            if (!File.Exists(archiveName)) throw new FileNotFoundException(archiveName);
            m_Path = archiveName;
        }
        public IEnumBSTR GetFileNames()
        {
            using (System.IO.Compression.ZipArchive zip = System.IO.Compression.ZipFile.OpenRead(m_Path))
                return new EnumBSTRClass(zip.Entries.Where(e => e.Name.Length > 0).Select(e => e.FullName));
        }
        public void ExtractFile(string fileName, string outputFileName)
        {
            using (System.IO.Compression.ZipArchive zip = System.IO.Compression.ZipFile.OpenRead(m_Path))
            {
                System.IO.Compression.ZipArchiveEntry entry = zip.GetEntry(fileName);
                if (entry == null) throw new FileNotFoundException(fileName);
                // 出力先がフォルダならその中にエントリのパスで書き出す
                string target = Directory.Exists(outputFileName) ? Path.Combine(outputFileName, entry.FullName) : outputFileName;
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(target)));
                System.IO.Compression.ZipFileExtensions.ExtractToFile(entry, target, true);
            }
        }
    }
    public class ZipArchive : ZipArchiveClass { }
}

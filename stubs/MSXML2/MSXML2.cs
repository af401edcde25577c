// MSXML (COM の XML DOM, 相互運用アセンブリ Interop.MSXML2) の代用。System.Xml の上に作る。
// 005 (G-XML 変換) が呼ぶ型とメンバーだけを持つ: DOMDocumentClass (IXMLDOMDocument2)、IXMLDOMNode、
// IXMLDOMElement、IXMLDOMNodeList、IXMLDOMNamedNodeMap、IXMLDOMParseError。
using System;
using System.Collections;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;

namespace MSXML2
{
    public interface IXMLDOMNode
    {
        /// <summary>属性 (要素以外は null)</summary>
        IXMLDOMNamedNodeMap attributes { get; }

        /// <summary>値 (属性・テキストは文字列、要素は null)</summary>
        object nodeValue { get; }

        /// <summary>名前空間接頭辞を除いた名前 (要素・属性以外は "")</summary>
        string baseName { get; }

        IXMLDOMNodeList childNodes { get; }

        /// <summary>子孫のテキスト。preserveWhiteSpace が false のときは空白を正規化する (MSXML にならう)</summary>
        string text { get; }

        /// <summary>ノードの XML 文字列</summary>
        string xml { get; }
    }

    public interface IXMLDOMElement : IXMLDOMNode
    {
    }

    public interface IXMLDOMNodeList : IEnumerable
    {
        /// <summary>index 番目のノード (範囲外は null)</summary>
        IXMLDOMNode get_item(int index);
    }

    public interface IXMLDOMNamedNodeMap
    {
        /// <summary>名前の一致する属性 (ないときは null)</summary>
        IXMLDOMNode getNamedItem(string name);
    }

    public interface IXMLDOMParseError
    {
        /// <summary>読み込みエラーのコード (正常は 0)</summary>
        int errorCode { get; }
    }

    public interface IXMLDOMDocument2 : IXMLDOMNode
    {
        bool async { get; set; }
        bool validateOnParse { get; set; }
        bool resolveExternals { get; set; }
        bool preserveWhiteSpace { get; set; }
        IXMLDOMParseError parseError { get; }
        IXMLDOMElement documentElement { get; }
        bool load(string xmlSource);
        bool loadXML(string bstrXML);
    }

    /// <summary>
    /// XmlNode を包むノード
    /// </summary>
    public class XMLDOMNode : IXMLDOMNode
    {
        protected XmlNode m_Node;

        internal XMLDOMNode(XmlNode node)
        {
            m_Node = node;
        }

        internal static IXMLDOMNode Wrap(XmlNode node)
        {
            if (node == null) return null;
            if (node is XmlElement) return new XMLDOMElement(node);
            return new XMLDOMNode(node);
        }

        public IXMLDOMNamedNodeMap attributes
        {
            get { return m_Node.Attributes == null ? null : new XMLDOMNamedNodeMap(m_Node.Attributes); }
        }

        public object nodeValue
        {
            get { return m_Node.Value; }
        }

        public string baseName
        {
            get
            {
                if (m_Node.NodeType == XmlNodeType.Element || m_Node.NodeType == XmlNodeType.Attribute) return m_Node.LocalName;
                return "";
            }
        }

        public IXMLDOMNodeList childNodes
        {
            get { return new XMLDOMNodeList(m_Node.ChildNodes); }
        }

        public string text
        {
            get
            {
                XmlDocument doc = m_Node.OwnerDocument ?? (XmlDocument)m_Node;
                if (doc.PreserveWhitespace) return m_Node.InnerText;
                // 前後の空白を除き、連続する空白を 1 文字にする
                return Regex.Replace(m_Node.InnerText, @"\s+", " ").Trim();
            }
        }

        public string xml
        {
            get { return m_Node.OuterXml; }
        }
    }

    internal class XMLDOMNodeList : IXMLDOMNodeList
    {
        private XmlNodeList m_List;

        internal XMLDOMNodeList(XmlNodeList list)
        {
            m_List = list;
        }

        public IXMLDOMNode get_item(int index)
        {
            return XMLDOMNode.Wrap(m_List[index]);
        }

        public IEnumerator GetEnumerator()
        {
            foreach (XmlNode node in m_List)
            {
                yield return XMLDOMNode.Wrap(node);
            }
        }
    }

    internal class XMLDOMNamedNodeMap : IXMLDOMNamedNodeMap
    {
        private XmlAttributeCollection m_Attributes;

        internal XMLDOMNamedNodeMap(XmlAttributeCollection attributes)
        {
            m_Attributes = attributes;
        }

        public IXMLDOMNode getNamedItem(string name)
        {
            return XMLDOMNode.Wrap(m_Attributes.GetNamedItem(name));
        }
    }

    internal class XMLDOMElement : XMLDOMNode, IXMLDOMElement
    {
        internal XMLDOMElement(XmlNode node) : base(node)
        {
        }
    }

    internal class XMLDOMParseError : IXMLDOMParseError
    {
        internal int m_ErrorCode;

        public int errorCode
        {
            get { return m_ErrorCode; }
        }
    }

    /// <summary>
    /// DOM ドキュメント。既定値は MSXML 3.0 と同じ (async・validateOnParse・resolveExternals は true、
    /// preserveWhiteSpace は false)。読み込みは常に同期で行う。
    /// </summary>
    public class DOMDocumentClass : XMLDOMNode, IXMLDOMDocument2
    {
        private XMLDOMParseError m_ParseError = new XMLDOMParseError();

        public DOMDocumentClass() : base(new XmlDocument())
        {
            async = true;
            validateOnParse = true;
            resolveExternals = true;
        }

        public bool async { get; set; }
        public bool validateOnParse { get; set; }
        public bool resolveExternals { get; set; }
        public bool preserveWhiteSpace { get; set; }

        public IXMLDOMParseError parseError
        {
            get { return m_ParseError; }
        }

        public IXMLDOMElement documentElement
        {
            get { return (IXMLDOMElement)Wrap(((XmlDocument)m_Node).DocumentElement); }
        }

        /// <summary>ファイルから読み込む。失敗したら parseError.errorCode を設定して false</summary>
        public bool load(string xmlSource)
        {
            try
            {
                using (FileStream fs = File.OpenRead(xmlSource))
                {
                    // Only a local file path is opened here; MSXML's load also accepts a URL.
                    return Load(XmlReader.Create(fs, Settings(), new Uri(Path.GetFullPath(xmlSource)).AbsoluteUri));
                }
            }
            catch (Exception e)
            {
                return Failed(e);
            }
        }

        /// <summary>文字列から読み込む。失敗したら parseError.errorCode を設定して false</summary>
        public bool loadXML(string bstrXML)
        {
            return Load(XmlReader.Create(new StringReader(bstrXML), Settings()));
        }

        private XmlReaderSettings Settings()
        {
            XmlReaderSettings settings = new XmlReaderSettings();
            settings.DtdProcessing = DtdProcessing.Parse;
            settings.ValidationType = validateOnParse ? ValidationType.DTD : ValidationType.None;
            settings.XmlResolver = resolveExternals ? new XmlUrlResolver() : null;
            return settings;
        }

        private bool Load(XmlReader reader)
        {
            try
            {
                XmlDocument doc = (XmlDocument)m_Node;
                doc.PreserveWhitespace = preserveWhiteSpace;
                using (reader)
                {
                    doc.Load(reader);
                }
                m_ParseError.m_ErrorCode = 0;
                return true;
            }
            catch (Exception e)
            {
                return Failed(e);
            }
        }

        private bool Failed(Exception e)
        {
            ((XmlDocument)m_Node).RemoveAll();
            // errorCode is the .NET exception's HResult here, not the error code the MSXML parser
            // reports.
            m_ParseError.m_ErrorCode = e.HResult;
            return false;
        }
    }
}

/*
 * Reads a G-XML document with MSXML and writes its geometric features into feature classes of an
 * ArcGIS workspace, one class per feature category. Execute checks the file and the output
 * workspace type, then GxmlLoad parses the document and hands the root's children to AnalyzeNode.
 * AnalyzeNode sends each element, by its lowercased name, to a Gxml handler that usually recurses
 * back into AnalyzeNode. The handlers share state through fields rather than parameters: m_Units
 * and m_SpRef come from unit and spatial-reference attributes, m_FeatureType, m_GeometryCol,
 * m_PointCol and m_Point hold the geometry being built, m_Box and m_Envelope hold bounding boxes,
 * and m_Property holds attributes, so document order matters. GxmlGeometricFeature finishes each
 * geometricFeature element, creating its feature class and insert cursor the first time a category
 * is seen and inserting one row. Most failures are written to clsCommon.Message and swallowed, so
 * one bad element does not stop the rest of the file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using MSXML2;
using ESRI.ArcGIS.esriSystem;
using Microsoft.VisualBasic;

namespace OBVOZO.ArcGIS.GXMLConverter
{
    /// <summary>
    /// COM objects that need releasing are registered on the ComReleaser created in Execute, not
    /// here; Dispose and the finalizer have empty bodies.
    /// </summary>
    public class Importer : IDisposable
    {
        /// <summary>
        /// Holds one parsed property element: Name and fname both start as the propertytypename
        /// attribute, Type is mapped from datatype, and Value is the element text. fname is the
        /// name used for the field and may later get a "_k" suffix to stay unique within one
        /// feature.
        /// </summary>
        private struct defPropertySet
        {
            /// <summary>名前</summary>
            public string Name;

            /// <summary>フィールド名</summary>
            public string fname;

            /// <summary>タイプ</summary>
            public esriFieldType Type;

            /// <summary>値</summary>
            public string Value;
        }

        private delegate void MyEventHandler1();

        private delegate void MyEventHandler2(IFeatureClass pFeatureClass, string AliasName);

        /// <summary>
        /// Set by Execute's using block; GxmlLoad and gxmlGeometricFeature_err_create register the
        /// DOM document and insert cursors on it, so it must be non-null before GxmlLoad runs.
        /// </summary>
        private ComReleaser _comReleaser = null;

        /// <summary>
        /// Its Type decides shapefile mode in Execute, and CreateFeatureClass uses it to decide
        /// whether an OID field and an alias are added.
        /// </summary>
        private IWorkspace _workspace = null;

        /// <summary>
        /// Execute requires the file to exist and to have a .xml or .gxml extension before anything
        /// is parsed.
        /// </summary>
        private string _gxmlFilePath = null;

        /// <summary>
        /// Used as the Length of every string attribute field that CreateFeatureClass builds.
        /// </summary>
        private int _stringLength = 0;

        /// <summary>
        /// Used as the Precision of integer attribute fields.
        /// </summary>
        private int _integerPrecision = 0;

        /// <summary>
        /// Precision of double attribute fields; realScale supplies their Scale.
        /// </summary>
        private int _realPrecision = 0;

        private int _realScale = 0;

        /// <summary>
        /// Zero turns off validation, external resolution and whitespace preservation before
        /// loading; any other value leaves the MSXML settings as they are.
        /// </summary>
        private int _checkDTD = 0;

        /// <summary>
        /// Any nonzero value makes checkSpatialReference reset m_Units to 1 after reading srsName
        /// or spatialreferencesystem.
        /// </summary>
        private int _checkVer20 = 0;

        ~Importer()
        {
        }

        #region "プロパティ"
        /// <summary>
        /// G-XMLファイル
        /// </summary>
        public string gxmlFilePath
        {
            get
            {
                return _gxmlFilePath;
            }
            set
            {
                _gxmlFilePath = value;
            }
        }

        /// <summary>
        /// ワークスペース
        /// </summary>
        public IWorkspace workspace
        {
            get
            {
                return _workspace;
            }
            set
            {
                _workspace = value;
            }
        }

        /// <summary>
        /// 文字列長
        /// </summary>
        public int stringLength
        {
            get
            {
                return _stringLength;
            }
            set
            {
                _stringLength = value;
            }
        }

        /// <summary>
        /// 整数精度
        /// </summary>
        public int integerPrecision
        {
            get
            {
                return _integerPrecision;
            }
            set
            {
                _integerPrecision = value;
            }
        }

        /// <summary>
        /// 実数精度
        /// </summary>
        public int realPrecision
        {
            get
            {
                return _realPrecision;
            }
            set
            {
                _realPrecision = value;
            }
        }

        /// <summary>
        /// 実数スケール
        /// </summary>
        public int realScale
        {
            get
            {
                return _realScale;
            }
            set
            {
                _realScale = value;
            }
        }

        /// <summary>
        /// DTDチェック
        /// </summary>
        public int checkDTD
        {
            get
            {
                return _checkDTD;
            }
            set
            {
                _checkDTD = value;
            }
        }

        /// <summary>
        /// Ver.2.0チェック。ないならチェックしない。
        /// </summary>
        public int checkVer20
        {
            get
            {
                return _checkVer20;
            }
            set
            {
                _checkVer20 = value;
            }
        }

        #endregion
        private const string c_sModuleFileName = "Impoter.cls";
        /// <summary>
        /// Sets the default field sizes: strings 80 long, integers of precision 8, doubles of
        /// precision 15 and scale 5, with both checks off.
        /// </summary>
        private void Class_Initialize()
        {
            _stringLength = 80;
            _integerPrecision = 8;
            _realPrecision = 15;
            _realScale = 5;
            _checkDTD = 0;
            _checkVer20 = 0;
            // デフォルト値
            m_isShapeFile = true;
        }

        /// <summary>
        /// G-XMLファイル変換処理実行
        /// </summary>
        /// <param name="TrackCancel">ITrackCancelインターフェイス。nullでもﾖｼ</param>
        /// <param name="message">ツール実行メッセージ</param>
        /// <returns>true:正常終了  false:異常終了</returns>
        public bool Execute(ITrackCancel TrackCancel, IGPMessages message)
        {
            try
            {
                // The same ComReleaser is stored in _comReleaser, so the DOM document and every
                // insert cursor registered during GxmlLoad are released when this block exits, on
                // both the success and the early-return paths.
                using (var comReleaser = _comReleaser = new ComReleaser())
                {
                    // ITrackCancelインターフェイスを設定
                    clsCommon.TrackCancel = TrackCancel;

                    // ツール実行メッセージを設定
                    clsCommon.Message = message;

                    // 指定のG-XMLファイルが存在するかなど初期チェック
                    string sFileName = "";
                    // A missing file or a wrong extension returns false without writing any
                    // message.
                    if (File.Exists(_gxmlFilePath))
                    {
                        // XMLファイルか
                        string ext = Path.GetExtension(_gxmlFilePath).ToLower();
                        // The ToLower call makes the test case-insensitive, so "Data.GXML" is
                        // accepted while "data.txt" is not.
                        if (ext == ".xml" || ext == ".gxml")
                        {
                            // ファイル名
                            string[] arrFilePath = _gxmlFilePath.Split('\\');

                            // Keeps the text before the first dot: "a.b.xml" gives "a".
                            string[] arrFile = arrFilePath[arrFilePath.Length - 1].Split('.');
                            sFileName = arrFile[0];
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }

                    // 変換処理
                    if (_workspace.Type == esriWorkspaceType.esriFileSystemWorkspace)
                    {
                        // A file-system workspace is treated as shapefile output; the flag changes
                        // how duplicate property names are renamed in GxmlGeometricFeature.
                        m_isShapeFile = true;
                    }
                    else
                    {
                        m_isShapeFile = false;
                    }

                    // Any code other than RETURN_OK becomes false; the cause has already been
                    // logged by GxmlLoad.
                    if (GxmlLoad(_gxmlFilePath, _workspace) != RETURN_OK) return false;
                }
            }
            catch (Exception e)
            {
                // Exceptions that escape the checks, such as one from reading _workspace.Type, are
                // logged with their full text and reported as false.
                clsCommon.Message.AddError(-1, e.ToString());
                return false;
            }

            return true;
        }

        /// <summary>
        /// 変換後座標値の倍率(unit.locationから換算)
        /// </summary>
        private double m_Units;

        /// <summary>
        /// 地物クラスのコレクション
        /// </summary>
        private Dictionary<string, IFeatureClass> m_Features;

        /// <summary>
        /// 地物クラスのカーソルのコレクション
        /// </summary>
        private Dictionary<string, IFeatureCursor> m_FeatureCursors;

        /// <summary>
        /// 空間参照
        /// </summary>
        private ISpatialReference m_SpRef;

        /// <summary>
        /// 属性列
        /// </summary>
        private defPropertySet[] m_Property;

        /// <summary>
        /// エラーメッセージ数
        /// </summary>
        private int m_ErrCount;

        /// <summary>
        /// ShapeFileかどうか
        /// </summary>
        private bool m_isShapeFile;


        /// <summary>
        /// 座標データ 座標ノード
        /// </summary>
        private IPoint m_Point;

        /// <summary>
        /// 座標データ 境界座標ノード
        /// </summary>
        private IEnvelope m_Envelope;

        /// <summary>
        /// 座標データ 閉じた線ノード
        /// </summary>
        private IGeometryCollection m_GeometryCol;

        /// <summary>
        /// 座標データ 点列ノード
        /// </summary>
        private IPointCollection m_PointCol;

        /// <summary>
        /// 作業用変数
        /// </summary>
        private IWorkspace m_Workspace;

        /// <summary>
        /// 座標データ 類型(1:点 2:線 3:面)
        /// </summary>
        private int m_FeatureType;

        /// <summary>
        /// 座標データ 座標値 Box座標値 状態
        /// </summary>
        private int m_Box;

        /// <summary>
        /// 座標系のカテゴリ
        /// </summary>
        private string m_Category;

        /// <summary>
        /// 説明
        /// </summary>
        private string m_Description;

        /// <summary>
        /// 名称
        /// </summary>
        private string m_Name;

        /// <summary>
        /// 正常終了
        /// </summary>
        private int RETURN_OK = 0;

        /// <summary>
        /// 引数エラー
        /// </summary>
        private int ERROR_INPUTDATA = 1;

        /// <summary>
        /// 想定外エラー
        /// </summary>
        private int ERROR_EXCEPTION = 99;

        /// <summary>
        /// 単位情報チェック
        /// </summary>
        /// <param name="xNode"></param>
        private int CheckMapUnits(IXMLDOMNode xNode)
        {
            // Reads uom first and then unit.location, and sends each non-empty value to
            // SetMapUnits, so when both set a factor, unit.location wins. A missing attribute
            // makes getNamedItem return null, and the null access is swallowed, leaving unit
            // empty.
            string unit = "";

            try
            {
                unit = ((object)xNode.attributes.getNamedItem("uom").nodeValue).ToString();
            }
            catch { }
            try
            {
                if (unit.Trim().Length > 0)
                {
                    // Only acts when '#' appears after position 1. The text after the '#' is
                    // passed on as the unit string.
                    if (unit.IndexOf('#') > 1)
                    {
                        // Example: a uom of "ab#km" passes "km", which sets m_Units to 1000.
                        SetMapUnits(unit.Substring(unit.IndexOf('#') + 1));
                    }
                }

                // Cleared so that, when unit.location is missing, the uom value is not sent to
                // SetMapUnits a second time.
                unit = "";
                try
                {
                    unit = ((object)xNode.attributes.getNamedItem("unit.location").nodeValue).ToString();
                }
                catch { }

                if (!unit.Equals(""))
                {
                    // Unlike uom, unit.location is passed whole, with no '#' cut.
                    SetMapUnits(unit);
                }
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
                return ERROR_EXCEPTION;
            }

            return RETURN_OK;
        }

        /// <summary>
        /// ﾏｯﾌﾟ単位情報の取得
        /// </summary>
        /// <param name="unitStr"></param>
        private int SetMapUnits(string unitStr)
        {
            try
            {
                // Scans for the first character above '9', which starts the unit suffix. In
                // "0.5km" the characters '0', '.' and '5' are all at or below '9', so rateStr
                // becomes "km".
                string rateStr = "";
                System.Double rateValue;
                int rateFlag = 0;

                for (int i = 0; i < unitStr.Length; i++)
                {
                    char[] check = unitStr.Substring(i, 1).ToCharArray();
                    if (check[0] > '9')
                    {
                        rateStr = unitStr.Substring(i);
                        rateFlag = 1;
                        break;
                    }
                }
                // The whole string, unit letters included, fails to parse, so the factor is read
                // from the leading number by Val: "10mm" gives 10, and "mm" gives 0 and then 1.
                // When the string is purely numeric, rateStr is empty and m_Units is left
                // unchanged.
                if (!double.TryParse(unitStr, out rateValue))
                {
                    rateValue = Conversion.Val(unitStr);
                }
                // A factor of 0 from Val, meaning no leading number, is treated as 1, so a bare
                // unit name scales by its unit alone.
                if (rateValue == 0)
                    rateValue = 1;

                // Unit names match case-sensitively; a suffix not listed below, such as "KM" or
                // "ft", leaves m_Units unchanged.
                if (rateStr.Length > 0)
                {
                    var switchExpr = rateStr;
                    switch (switchExpr)
                    {
                        case "mm":
                            {
                                m_Units = 0.001 * rateValue;
                                break;
                            }

                        case "cm":
                            {
                                m_Units = 0.01 * rateValue;
                                break;
                            }

                        case "m":
                            {
                                m_Units = 1 * rateValue;
                                break;
                            }

                        // Example: "0.5km" does not parse as a double, Val gives 0.5, and m_Units
                        // becomes 500.
                        case "km":
                            {
                                m_Units = 1000 * rateValue;
                                break;
                            }

                        case "rad":
                            {
                                // Multiplies by 180/π, degrees per radian, so "1rad" sets m_Units
                                // to about 57.2958.
                                m_Units = 57.29577951307855 * rateValue;
                                break;
                            }

                        case "sec":
                            {
                                // Arc-seconds and arc-minutes are converted to degrees, like
                                // rad above. For example, 60 sec / 3600 = 1/60, which equals the
                                // value for 1 min.
                                m_Units = rateValue / 3600;
                                break;
                            }

                        case "min":
                            {
                                m_Units = rateValue / 60;
                                break;
                            }

                        case "deg":
                            {
                                m_Units = 1 * rateValue;
                                break;
                            }
                    }
                }
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
                return ERROR_EXCEPTION;
            }


            return RETURN_OK;
        }

        /// <summary>
        /// 空間参照チェック
        /// </summary>
        /// <param name="xNode"></param>
        /// <returns></returns>
        private int checkSpatialReference(IXMLDOMNode xNode)
        {
            try
            {
                // Reads srsName first and then spatialreferencesystem; when the second is present
                // it replaces the m_SpRef that the first produced.
                string spatrefStr = "";

                try
                {
                    spatrefStr = ((object)xNode.attributes.getNamedItem("srsName").nodeValue).ToString();
                }
                catch { }
                var smpl_int = 0;
                ISpatialReferenceFactory spatfact = null;

                if (spatrefStr.Trim().Length > 0)
                {
                    if (spatrefStr.IndexOf('#') > 1)
                    {
                        // The text before '#' is parsed as a factory code. int.Parse throws on
                        // any non-digit, and that exception goes to the outer catch. In that case
                        // m_Units and m_SpRef keep their previous values and the
                        // spatialreferencesystem attribute is not read.
                        smpl_int = int.Parse(spatrefStr.Substring(0, spatrefStr.IndexOf('#')));
                        //'    数値から座標系インスタンスを取得する方法
                        spatfact = new SpatialReferenceEnvironmentClass();
                        try
                        {
                            // If the code is not a known projected coordinate system, the
                            // exception is swallowed and m_SpRef keeps its previous value, which
                            // may be the unknown system set in GxmlLoad.
                            m_SpRef = spatfact.CreateProjectedCoordinateSystem(smpl_int);
                        }
                        catch { }
                        // Until SetMapUnits sets a factor, coordinates now scale by 0.
                        // GxmlGeometricFeatureCollection calls CheckMapUnits straight after this,
                        // so a uom or unit.location on the same element restores a factor.
                        m_Units = 0;
                    }

                    if (_checkVer20 != 0)
                    {
                        m_Units = 1;
                    }
                }

                try
                {
                    spatrefStr = ((object)xNode.attributes.getNamedItem("spatialreferencesystem").nodeValue).ToString();
                }
                catch { }
                if (!(spatrefStr.Equals("")))
                {
                    // The text is turned into a spatial reference by
                    // ModMain.String2SpatialRefernce.
                    m_SpRef = ModMain.String2SpatialRefernce(spatrefStr);

                    // Both branches set 1, degrees or metres, until a unit attribute sets a factor
                    // through SetMapUnits.
                    if (m_SpRef is IProjectedCoordinateSystem)
                    {
                        m_Units = 1;
                    }
                    else
                    {
                        m_Units = 1;
                    }
                    if (_checkVer20 != 0)
                    {
                        m_Units = 1;
                    }
                }

                // Gives whatever reference is now current a default XY resolution and the minimum
                // XY tolerance before any feature class is built with it.
                if (m_SpRef != null)
                {
                    ISpatialReferenceResolution pRes = (ISpatialReferenceResolution)m_SpRef;
                    pRes.SetDefaultXYResolution();
                    ISpatialReferenceTolerance pTol = (ISpatialReferenceTolerance)m_SpRef;
                    pTol.SetMinimumXYTolerance();
                }
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
                return ERROR_EXCEPTION;
            }

            return RETURN_OK;
        }

        /// <summary>
        /// G-XMLファイルの取込処理
        /// </summary>
        /// <param name="gxmlPath">G-XMLファイルパス</param>
        /// <param name="pWorkspace">出力ワークスペース</param>
        /// <returns>正常(0)　異常(99)</returns>
        public int GxmlLoad(string gxmlPath, IWorkspace pWorkspace)
        {
            try
            {
                // Starting scale: 1 whether or not Ver.2.0 checking is on, so a file without unit
                // attributes keeps its coordinate values as written.
                if (_checkVer20 == 0)
                {
                    m_Units = 1;
                }
                else
                {
                    m_Units = 1;
                }
                // Each load starts from an unknown coordinate system, so a reference from an
                // earlier run is not reused; checkSpatialReference replaces it when a collection
                // names one.
                m_SpRef = new UnknownCoordinateSystemClass();
                ISpatialReferenceResolution pRes = (ISpatialReferenceResolution)m_SpRef;
                pRes.SetDefaultXYResolution();
                ISpatialReferenceTolerance pTol = (ISpatialReferenceTolerance)m_SpRef;
                pTol.SetDefaultXYTolerance();

                IXMLDOMDocument2 xDoc = new DOMDocumentClass();
                // Registered so the COM document is released when Execute's using block ends.
                _comReleaser.ManageLifetime(xDoc);

                // A synchronous load lets parseError be checked as soon as load returns.
                xDoc.async = false;
                if (_checkDTD == 0)
                {
                    xDoc.validateOnParse = false;
                    xDoc.resolveExternals = false;
                    xDoc.preserveWhiteSpace = false;
                }
                // The boolean result of load is not checked here; failure is detected through
                // parseError instead.
                xDoc.load(gxmlPath);

                if (xDoc.parseError.errorCode != 0)
                {
                    throw new Exception("ファイルの読み込みに失敗しました");
                }

                // baseName drops any namespace prefix, and ToUpper makes the match
                // case-insensitive, so both "g-xml" and "x:G-XML" are accepted.
                IXMLDOMElement rootNode = xDoc.documentElement;

                // G-XMLファイルならば、メイン処理実行
                if (rootNode.baseName.ToUpper().Equals("G-XML"))
                {
                    // Per-run state is reset before walking the tree, so class and cursor lookups
                    // start empty for each file.
                    m_Property = new defPropertySet[0];
                    m_Workspace = pWorkspace;
                    m_Features = new Dictionary<string, IFeatureClass>();
                    m_FeatureCursors = new Dictionary<string, IFeatureCursor>();

                    // Only the root's direct children are dispatched here; deeper elements are
                    // reached as each handler recurses.
                    AnalyzeNode(rootNode.childNodes);

                    // The dictionaries are replaced, not emptied one by one; the cursors they held
                    // stay registered on the ComReleaser and are released when Execute finishes.
                    m_FeatureCursors = new Dictionary<string, IFeatureCursor>();
                    m_Features = new Dictionary<string, IFeatureClass>();
                    m_Workspace = null;
                }
                else
                {
                    // A root element of another name is logged and reported as ERROR_EXCEPTION.
                    throw new Exception($"{gxmlPath} ファイルは G-XMLファイルではありません。");
                }

                xDoc = null;
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
                return ERROR_EXCEPTION;
            }
            return RETURN_OK;
        }

        /// <summary>
        /// XMLノード解析
        /// </summary>
        /// <param name="Nodes"></param>
        private int AnalyzeNode(IXMLDOMNodeList Nodes)
        {
            try
            {
                // An element whose name matches no case is skipped together with its whole
                // subtree. An exception that escapes a handler ends the loop, and the remaining
                // siblings are not processed.
                foreach (IXMLDOMNode cNode in Nodes)
                {
                    switch (cNode.baseName.ToLower().ToString())
                    {
                        // metricgeospace is handled like geometricfeaturecollection, so its
                        // category, spatial reference and units apply to the features inside it.
                        case "geometricfeaturecollection":
                            GxmlGeometricFeatureCollection(cNode);
                            break;
                        case "metricgeospace":  //Ver2.0の要素を追加する場合にはここに追加(要:同一反応を行う要素)
                            GxmlGeometricFeatureCollection(cNode);
                            break;
                        case "description":
                            GxmlDescription(cNode);
                            break;
                        case "name":
                            GxmlName(cNode);
                            break;
                        // boundedby only recurses; box then switches coordinate handling into
                        // envelope mode.
                        case "boundedby":
                            GxmlBoundedBy(cNode);
                            break;
                        case "box":
                            GxmlBox(cNode);
                            break;
                        // coord, x and y build a single point that GxmlCoord then routes to the
                        // envelope or to the current geometry.
                        case "coord":
                            GxmlCoord(cNode);
                            break;
                        case "x":
                            GxmlX(cNode);
                            break;
                        case "y":
                            GxmlY(cNode);
                            break;
                        case "coordinates":
                            GxmlCoordinates(cNode);
                            break;
                        // featuremember only recurses into its children.
                        case "featuremember":
                            GxmlFeatureMember(cNode);
                            break;
                        case "geometry":
                            GxmlGeometry(cNode);
                            break;
                        // Each geometricfeature becomes at most one inserted row.
                        case "geometricfeature":
                            GxmlGeometricFeature(cNode);
                            break;
                        case "defaultstyle":
                            GxmlDefaultStyle(cNode);
                            break;
                        // multipolygonproperty, polygonproperty and polygon all start or continue
                        // a polygon in the same way.
                        case "multipolygonproperty":
                            //Ver2.0の要素を追加する場合にはここに追加(要:同一反応を行う要素)
                            GxmlPolygonProperty(cNode);
                            break;
                        case "polygonproperty":
                            GxmlPolygonProperty(cNode);
                            break;
                        case "polygon":
                            //Ver2.0の要素を追加する場合にはここに追加(要:同一反応を行う要素)
                            GxmlPolygonProperty(cNode);
                            break;
                        // These three wrappers only recurse; the rings or paths inside them do the
                        // geometry work.
                        case "linestringpolygon":
                            GxmlLineStringPolygon(cNode);
                            break;
                        case "multilinestringpolygon":
                            //Ver2.0の要素を追加する場合にはここに追加(要:同一反応を行う要素)
                            GxmlLineStringPolygon(cNode);
                            break;
                        case "linestringpolygonmember":
                            //Ver2.0の要素を追加する場合にはここに追加(要:同一反応を行う要素)
                            GxmlLineStringPolygon(cNode);
                            break;
                        // Outer and inner boundary elements both only recurse, so every ring is
                        // added to the same polygon. The Simplify call in GxmlGeometricFeature
                        // then orients the rings.
                        case "outerboundaryis":
                            GxmlOuterBoundaryIs(cNode);
                            break;
                        case "outerboundary":
                            //Ver2.0の要素を追加する場合にはここに追加(要:同一反応を行う要素)
                            GxmlOuterBoundaryIs(cNode);
                            break;
                        case "innerboundaryis":
                            GxmlInnerBoundaryIs(cNode);
                            break;
                        case "innerboundary":
                            //Ver2.0の要素を追加する場合にはここに追加(要:同一反応を行う要素)
                            GxmlInnerBoundaryIs(cNode);
                            break;
                        case "linearring":
                            GxmlLinearRing(cNode);
                            break;
                        // propertyset recurses, and each property inside it appends one entry to
                        // m_Property.
                        case "propertyset":
                            GxmlPropertyset(cNode);
                            break;
                        case "property":
                            GxmlProperty(cNode);
                            break;
                        // linestringproperty and linestring produce polyline parts; pointproperty
                        // and point produce multipoint members.
                        case "linestringproperty":
                            GxmlLineStringProperty(cNode);
                            break;
                        case "linestring":
                            GxmlLineString(cNode);
                            break;
                        case "pointproperty":
                            GxmlPointProperty(cNode);
                            break;
                        case "point":
                            //Ver2.0の要素を追加する場合にはここに追加(要:同一反応を行う要素)
                            GxmlPoint(cNode);
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
                return ERROR_EXCEPTION;
            }
            return RETURN_OK;
        }

        /// <summary>
        /// 座標系定義
        /// </summary>
        /// <param name="xNode"></param>
        /// <returns></returns>
        private int GxmlGeometricFeatureCollection(IXMLDOMNode xNode)
        {
            // Reads category, then the spatial reference, then the units, in that order: a srsName
            // code sets m_Units to 0, and the unit attributes on the same element must come
            // afterwards to set a real factor. A collection-level category applies to every
            // feature inside that has none of its own.
            try
            {
                //スキーマ型情報
                string ns = "";

                // スキーマ型情報を取得
                try
                {
                    ns = ((object)xNode.attributes.getNamedItem("category").nodeValue).ToString();
                }
                catch { }

                if (!ns.Equals(""))
                {
                    m_Category = ns;
                }

                //'空間参照
                //'OpenJump用
                checkSpatialReference(xNode);

                //'Shape用
                CheckMapUnits(xNode);

                // 子ノードを取得して処理
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
                return ERROR_EXCEPTION;
            }
            return RETURN_OK;
        }

        /// <summary>
        /// 説明格納変数
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlDescription(IXMLDOMNode xNode)
        {
            // The text stays in m_Description across features and collections; CreateFeatureClass
            // uses the last description seen when it sets a new class's alias.
            try
            {
                //'説明
                m_Description = xNode.text;
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// 名前格納変数
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlName(IXMLDOMNode xNode)
        {
            try
            {
                m_Name = xNode.text;
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlBoundedBy(IXMLDOMNode xNode)
        {
            try
            {
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// m_Box 1 means the next coordinate is the lower corner, 2 the upper corner, and 0 ends
        /// box mode.
        /// </summary>
        private void GxmlBox(IXMLDOMNode xNode)
        {
            try
            {
                m_Envelope = new EnvelopeClass();
                m_Box = 1;
                AnalyzeNode(xNode.childNodes);
                // Cleared after the children so that coordinates after the box go to feature
                // geometry, even if the box held only one corner.
                m_Box = 0;
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// G-XMLのcoordを処理
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlCoord(IXMLDOMNode xNode)
        {
            try
            {
                // A unit attribute on coord changes m_Units for this coordinate and for every
                // later one, because the factor is not restored afterwards.
                CheckMapUnits(xNode);
                // The x and y children write into this point through GxmlX and GxmlY.
                m_Point = new PointClass();
                AnalyzeNode(xNode.childNodes);
                // Box mode takes priority over feature geometry. With two coords inside a box, the
                // first sets XMin and YMin and the second sets XMax and YMax.
                if (m_Box > 0 && !(m_Envelope == null))
                {
                    switch (m_Box)
                    {
                        case 1:
                            m_Envelope.XMin = m_Point.X;
                            m_Envelope.YMin = m_Point.Y;
                            m_Box = 2;
                            break;
                        case 2:
                            m_Envelope.XMax = m_Point.X;
                            m_Envelope.YMax = m_Point.Y;
                            m_Box = 0;
                            break;
                    }
                }
                else if (m_FeatureType > 0 && !(m_PointCol == null))
                {
                    // Passing Type.Missing for before and after appends the point at the end.
                    object before = Type.Missing;
                    object after = Type.Missing;
                    m_PointCol.AddPoint(m_Point, ref before, ref after);
                }
                // Cleared so that x or y elements outside a coord are ignored by the null checks
                // in GxmlX and GxmlY.
                m_Point = null;
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlX(IXMLDOMNode xNode)
        {
            try
            {
                if (!(m_Point == null))
                {
                    // Scaled as it is parsed, so the unit factor has to be set before the
                    // coordinate. For example, "12.5" with m_Units 1000 gives 12500. Text that
                    // does not parse is logged and leaves X unset.
                    m_Point.X = double.Parse(xNode.text) * m_Units;
                }
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlY(IXMLDOMNode xNode)
        {
            try
            {
                if (!(m_Point == null))
                {
                    // Same scaling as GxmlX; the two values are independent, so a coord holding
                    // only x still gets added with whatever Y the point has.
                    m_Point.Y = double.Parse(xNode.text) * m_Units;
                }
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// G-XMLのcoordinates処理
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlCoordinates(IXMLDOMNode xNode)
        {
            // Reads a list of tuples such as "1,2 3,4": tuples are split by tupleSeparator, and
            // values inside a tuple by valueSeparator.
            try
            {
                string[] arrCood, xCoord;
                //区切り文字
                string valueSeparator = ",";
                //区切り文字
                string tupleSeparator = " ";
                string ns = "";
                try
                {
                    ns = ((object)xNode.attributes.getNamedItem("valueseparator").nodeValue).ToString();
                }
                catch { }
                if (!ns.Equals(""))
                {
                    valueSeparator = ns;
                }

                try
                {
                    ns = ((object)xNode.attributes.getNamedItem("tupleseparator").nodeValue).ToString();
                }
                catch { }
                if (!ns.Equals(""))
                {
                    tupleSeparator = ns;
                }

                // Like coord, a unit attribute here changes m_Units for this list and for later
                // coordinates.
                CheckMapUnits(xNode);

                //区切り文字で分割
                arrCood = System.Text.RegularExpressions.Regex.Split(xNode.text, tupleSeparator);
                if (m_Box > 0 && !(m_Envelope == null))
                {
                    foreach (string coor in arrCood)
                    {
                        // Only the first two values of a tuple are used, so a third value such as
                        // z is ignored. A tuple with one value throws, and the catch ends the rest
                        // of this element.
                        xCoord = System.Text.RegularExpressions.Regex.Split(coor, valueSeparator);
                        // Tuples after the second corner reach no case once m_Box is 0, so a box
                        // keeps only its first two tuples.
                        switch (m_Box)
                        {
                            case 1:
                                m_Envelope.XMin = Double.Parse(xCoord[0]) * m_Units;
                                m_Envelope.YMin = Double.Parse(xCoord[1]) * m_Units;
                                m_Box = 2;
                                break;
                            case 2:
                                m_Envelope.XMax = Double.Parse(xCoord[0]) * m_Units;
                                m_Envelope.YMax = Double.Parse(xCoord[1]) * m_Units;
                                m_Box = 0;
                                break;
                        }


                    }
                }
                else if (m_FeatureType > 0 && !(m_PointCol == null))
                {
                    foreach (string coor in arrCood)
                    {
                        xCoord = System.Text.RegularExpressions.Regex.Split(coor, valueSeparator);
                        // Each tuple gets a new point, scaled by the current m_Units, that is
                        // appended to m_PointCol.
                        m_Point = new PointClass();
                        m_Point.X = Double.Parse(xCoord[0]) * m_Units;
                        m_Point.Y = Double.Parse(xCoord[1]) * m_Units;
                        object before = Type.Missing;
                        object after = Type.Missing;
                        m_PointCol.AddPoint(m_Point, ref before, ref after);
                    }
                    m_Point = null;
                }
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// G-XML featureMember処理
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlFeatureMember(IXMLDOMNode xNode)
        {
            try
            {
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// G-XML geometry処理
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlGeometry(IXMLDOMNode xNode)
        {
            try
            {
                CheckMapUnits(xNode);
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// G-XML GeometricFeature
        /// </summary>
        /// <param name="xxNode"></param>
        private void GxmlGeometricFeature(IXMLDOMNode xxNode)
        {
            try
            {
                string ns = "";
                string className = "";
                IFeatureClass pFeatureClass;
                IFeatureCursor pFeatureCursor = null;
                IFeatureBuffer pFeature = null;
                esriGeometryType geoType = esriGeometryType.esriGeometryMultipoint;
                ITopologicalOperator pTopo;

                //ーーｘxNodeがmemberノード
                IXMLDOMDocument2 xOneDoc = new DOMDocumentClass();
                xOneDoc.loadXML(xxNode.xml);
                IXMLDOMNode xNode = xOneDoc.childNodes.get_item(0);

                try
                {
                    //一回ごとリセット
                    m_Property = new defPropertySet[0];

                    try
                    {
                        ns = ((object)xNode.attributes.getNamedItem("category").nodeValue).ToString();
                    }
                    catch { }

                    // A feature without its own category uses the most recent category, which may
                    // come from its collection or from an earlier feature.
                    if (!(ns.Equals("")))
                    {
                        m_Category = ns;
                    }


                    // Unit attributes on the feature element change m_Units before its coordinates
                    // are read.
                    CheckMapUnits(xNode);

                    // With the type cleared, the first geometry element inside this feature
                    // creates a new m_GeometryCol instead of adding to the previous feature's.
                    m_FeatureType = 0;
                    AnalyzeNode(xNode.childNodes);

                    // 1 gives a multipoint, 2 a polyline and 3 a polygon. A feature with no
                    // geometry, or with an empty category, leaves className empty and is skipped
                    // below without a message.
                    switch (m_FeatureType)
                    {
                        case 1:
                            className = m_Category;
                            geoType = esriGeometryType.esriGeometryMultipoint;
                            break;
                        case 2:
                            className = m_Category;
                            geoType = esriGeometryType.esriGeometryPolyline;
                            // Polylines and polygons are simplified before insertion; multipoints
                            // are not.
                            pTopo = (ITopologicalOperator)m_GeometryCol;
                            pTopo.Simplify();
                            break;
                        case 3:
                            className = m_Category;
                            geoType = esriGeometryType.esriGeometryPolygon;
                            pTopo = (ITopologicalOperator)m_GeometryCol;
                            pTopo.Simplify();
                            break;
                    }

                    if (className.Equals(""))
                    {
                        return;
                    }

                    // フィールドが複数あれば処理を行う
                    if (m_Property.Length >= 2)
                    {
                        // 属性が同じ時、名前を異なる
                        for (int i = 0; i < m_Property.Length; i++)
                        {
                            int k = 0;
                            for (int j = i + 1; j < m_Property.Length; j++)
                            {
                                if (m_Property[i].fname == m_Property[j].fname)
                                {
                                    k++;
                                    if (m_isShapeFile)
                                    {
                                        m_Property[j].fname = m_Property[j].Name + "_" + (k).ToString();
                                    }
                                    else
                                    {
                                        m_Property[j].fname = m_Property[j].fname + "_" + (k).ToString();
                                    }

                                }
                            }

                        }
                    }


                    try
                    {
                        var count = 0;
                        // Each pass looks the class and cursor up by category name. The first
                        // feature of a new category fails the lookup, which leads to the creation
                        // below and then a second pass.
                        while (count < 100)
                        {
                            try
                            {
                                pFeatureClass = m_Features[className];
                                pFeatureCursor = m_FeatureCursors[className];

                                pFeature = pFeatureClass.CreateFeatureBuffer();
                                try
                                {
                                    // A geometry the class will not accept is logged, and the
                                    // feature is dropped.
                                    pFeature.Shape = (IGeometry)m_GeometryCol;
                                }
                                catch (Exception e)
                                {
                                    clsCommon.Message.AddError(-1, e.ToString());
                                    return;
                                }
                                try
                                {
                                    pFeature.Shape = (IGeometry)m_GeometryCol;

                                    // Values go to fields found by name. The class's fields come
                                    // from the first feature of its category, so FindField returns
                                    // -1 for properties that feature lacked; the throw is
                                    // swallowed and those values are lost. A value the field
                                    // rejects is skipped in the same way.
                                    for (int i = 0; i < (int)m_Property.Length; i++)
                                    {
                                        try
                                        {
                                            pFeature.set_Value(pFeature.Fields.FindField(m_Property[i].fname), m_Property[i].Value);
                                        }
                                        catch { }
                                    }

                                    //'値をセットしたものを挿入
                                    pFeatureCursor.InsertFeature(pFeature);
                                    //''ＦｅａｔｕｒｅＴｙｐｅを初期値のまま、
                                    m_FeatureType = 0;
                                    // After a successful insert the method returns at once, so the
                                    // retry loop runs a second time only after a class was
                                    // created.
                                    return;
                                }
                                catch (Exception e)
                                {
                                    //値のセットが正しく動作しない場合
                                    clsCommon.Message.AddError(-1, e.ToString());
                                    return;
                                }
                            }
                            catch
                            {
                            }

                            // Reached only when the lookup failed. If creation fails this returns
                            // false, and the feature is dropped without being inserted.
                            if (!gxmlGeometricFeature_err_create(className, geoType, out pFeatureClass))
                            {
                                return;
                            }

                            // Bounds the number of passes at 100.
                            count++;
                        }
                    }
                    catch
                    {
                    }
                }
                catch (Exception e)
                {
                    clsCommon.Message.AddError(-1, e.ToString());
                    return;
                }
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// CreateFeatureClassメソッドの呼出を繰り返す　A04対応
        /// </summary>
        /// <param name="class_name"></param>
        /// <param name="geo_type"></param>
        /// <param name="pFeatureClass"></param>
        /// <returns></returns>
        private bool gxmlGeometricFeature_err_create(string class_name, esriGeometryType geo_type, out IFeatureClass pFeatureClass)
        {
            pFeatureClass = null;
            try
            {
                if (m_ErrCount < 100)
                {
                    m_ErrCount = m_ErrCount++;
                    // The class schema is built from the current feature's m_Property.
                    // CreateFeatureClass first deletes any class of the same name in the
                    // workspace, so its earlier contents are replaced.
                    CreateFeatureClass(m_Workspace, class_name, geo_type, out pFeatureClass, m_Property);

                    // Add throws if the name is already present, which leads to the catch and a
                    // false result.
                    m_Features.Add(class_name, pFeatureClass);

                    // Insert(true) opens a buffered insert cursor, kept for every later feature of
                    // this category and released by the ComReleaser at the end of Execute.
                    IFeatureCursor pFeatureCursor = pFeatureClass.Insert(true);
                    _comReleaser.ManageLifetime(pFeatureCursor);
                    m_FeatureCursors.Add(class_name, pFeatureCursor);
                }
                return true;
            }
            catch (Exception e)
            {
                // Creation failures are logged and reported as false, so the caller drops the
                // current feature.
                clsCommon.Message.AddError(-1, e.ToString());
                return false;
            }

        }

        /// <summary>
        /// フィーチャクラス作成
        /// </summary>
        /// <param name="pWorkspace">ワークスペース</param>
        /// <param name="className">FeatureClass名</param>
        /// <param name="GeomType">esriGeometryType</param>
        /// <param name="pFeatureClass">IFeatureClass</param>
        /// <param name="Properties">属性列</param>
        private void CreateFeatureClass(IWorkspace pWorkspace, string className, esriGeometryType GeomType, out IFeatureClass pFeatureClass, defPropertySet[] Properties)
        {
            try
            {
                IDataset pDataset;
                IFieldsEdit pFields;
                IFieldEdit pFields2;
                IClassSchemaEdit pClassSchemaEdit;
                IFeatureWorkspace pFeatureWorkspace = (IFeatureWorkspace)pWorkspace;

                IFeatureClass pFeatureClasstest = null;
                try
                {
                    // OpenFeatureClass throws when the class does not exist; that is swallowed,
                    // and pFeatureClasstest stays null.
                    pFeatureClasstest = pFeatureWorkspace.OpenFeatureClass(className);
                }
                catch { }
                // 既にレイヤが存在するか判断
                if (pFeatureClasstest != null)
                {
                    //「FeatureClass」は再度登録する前に必ず削除しておく必要がある。
                    pDataset = (IDataset)pFeatureClasstest;
                    // An existing class of the same name is deleted, so the new one can be created
                    // under that name.
                    pDataset.Delete();
                }

                //項目定義
                pFields = new FieldsClass();
                // A shapefile folder gets neither the OID field nor, below, the alias.
                if (!pWorkspace.Type.Equals(esriWorkspaceType.esriFileSystemWorkspace))
                {
                    //OBJECTIDフィールド（必要）
                    pFields2 = new FieldClass();
                    // The OID field is added first, for workspaces other than file-system ones.
                    pFields2.Name = "OID";
                    pFields2.Type = esriFieldType.esriFieldTypeOID;
                    pFields2.AliasName = "Object ID";
                    pFields2.IsNullable = false;
                    pFields.AddField(pFields2);
                }
                //形状フィールド定義（必要）
                IGeometryDefEdit pGeoDef = new GeometryDefClass();
                pGeoDef.GeometryType = GeomType; //点、線、面
                pGeoDef.HasM = false; //m値は持たない
                pGeoDef.HasZ = false; //z値は持たない
                // The spatial reference current when a category's first feature appears is fixed
                // into that class's geometry definition.
                pGeoDef.SpatialReference = m_SpRef;
                //属性フィールド定義
                pFields2 = new FieldClass();
                // This name must match the shape field name passed to CreateFeatureClass below.
                pFields2.Name = "Shape";
                pFields2.Type = esriFieldType.esriFieldTypeGeometry;
                pFields2.IsNullable = true;
                pFields2.Editable = true;
                pFields2.AliasName = "Shape";
                pFields2.GeometryDef = (IGeometryDef)pGeoDef;

                pFields.AddField(pFields2);

                // One field per collected property, in document order and after the dedupe
                // renaming. A property with no propertytypename gets an empty name.
                for (int i = 0; i < ((defPropertySet[])Properties).Length; i++)
                {
                    pFields2 = new FieldClass();
                    if ((string)((defPropertySet[])Properties)[i].fname != null)
                    {
                        pFields2.Name = ((defPropertySet[])Properties)[i].fname;
                    }
                    pFields2.Type = ((defPropertySet[])Properties)[i].Type;
                    if (((defPropertySet[])Properties)[i].Type.Equals(esriFieldType.esriFieldTypeString))
                    {
                        // Each field type gets its own size settings from the properties: string
                        // length, integer precision, or double precision and scale.
                        pFields2.Length = _stringLength;
                    }
                    else if (((defPropertySet[])Properties)[i].Type.Equals(esriFieldType.esriFieldTypeInteger))
                    {
                        pFields2.Precision = _integerPrecision;
                    }
                    else if (((defPropertySet[])Properties)[i].Type.Equals(esriFieldType.esriFieldTypeDouble))
                    {
                        pFields2.Precision = _realPrecision;
                        pFields2.Scale = _realScale;
                    }
                    pFields.AddField(pFields2);
                }

                UID CLSID = new UIDClass();
                // Instances of the new class are created as simple features.
                CLSID.Value = "esriGeoDatabase.Feature";            //ｚｍｍ対応


                // Passes no extension class, the simple feature type, "Shape" as the shape field
                // and an empty configuration keyword.
                pFeatureClass = pFeatureWorkspace.CreateFeatureClass(className, pFields, CLSID, null, esriFeatureType.esriFTSimple, "Shape", "");

                //Aliasの登録(Descriptionが登録されていれば、Descriptionを、なければClassName)
                string aliasStr = "";
                // For file-system workspaces no alias is set, and aliasStr stays empty.
                if (!pWorkspace.Type.Equals(esriWorkspaceType.esriFileSystemWorkspace))
                {
                    if (!(m_Description == null))
                    {
                        if (!m_Description.Equals(""))
                        {
                            // A non-empty description becomes the class alias in the geodatabase.
                            pClassSchemaEdit = (IClassSchemaEdit)pFeatureClass;
                            pClassSchemaEdit.AlterAliasName(m_Description);
                        }

                        if (!m_Description.Equals(""))
                        {
                            aliasStr = m_Description;
                        }
                        else
                        {
                            aliasStr = className;
                        }
                    }
                    else
                    {
                        aliasStr = className;
                    }
                }
                // Receives the class and its alias, or the class name when there is no
                // description.
                Start_OnCreateFeature(pFeatureClass, aliasStr);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
                // The original error is logged here, then a new exception naming the class is
                // thrown; gxmlGeometricFeature_err_create catches it, logs it again and returns
                // false.
                throw new Exception($"レイヤー({className})を作成出来ませんでした");
            }
        }

        /// <summary>
        /// G-XML defaultStyle処理（処理なし）
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlDefaultStyle(IXMLDOMNode xNode)
        {
            // The try block is empty, so style elements and all their children are ignored.
            try
            {
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// ポリゴン定義
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlPolygonProperty(IXMLDOMNode xNode)
        {
            try
            {
                // Only the first geometry element of a feature chooses the type and container;
                // later elements of another kind keep working with the container already chosen.
                if (m_FeatureType == 0)
                {
                    m_FeatureType = 3;
                    m_GeometryCol = new PolygonClass();
                }
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// ライン定義
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlLineStringPolygon(IXMLDOMNode xNode)
        {
            try
            {
                // Only recurses; rings inside add themselves to the current polygon.
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlOuterBoundaryIs(IXMLDOMNode xNode)
        {
            try
            {
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlInnerBoundaryIs(IXMLDOMNode xNode)
        {
            try
            {
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// G-XML GLinearRing処理
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlLinearRing(IXMLDOMNode xNode)
        {
            try
            {
                //'初回GeometryColをPolygonClassで作成
                if (m_FeatureType == 0)
                {
                    // A ring met before any polygon wrapper still starts a polygon.
                    m_FeatureType = 3;
                    m_GeometryCol = new PolygonClass();
                }
                //'利用クラスの初期化
                m_PointCol = new RingClass();
                // The coordinates below add their points to the new ring through m_PointCol.
                AnalyzeNode(xNode.childNodes);

                //'Geometryに追加
                object before = Type.Missing;
                // Type.Missing for both positions appends the ring as the next part of the
                // polygon.
                m_GeometryCol.AddGeometry((IGeometry)m_PointCol, ref before, ref before);
                // Cleared so that coordinates after the ring are not added to it.
                m_PointCol = null;
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// G-XML propertyset処理
        /// </summary>
        /// <param name="xNode"></param>
        private void GxmlPropertyset(IXMLDOMNode xNode)
        {
            try
            {
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlProperty(IXMLDOMNode xNode)
        {
            try
            {
                string name = "";
                string dataType = "";

                // 名称
                try
                {
                    // A missing propertytypename or datatype leaves the value empty; an empty
                    // datatype falls to the string default below.
                    name = ((object)xNode.attributes.getNamedItem("propertytypename").nodeValue).ToString();
                }
                catch { }
                // データタイプ
                try
                {
                    dataType = ((object)xNode.attributes.getNamedItem("datatype").nodeValue).ToString();
                }
                catch { }

                // 型別に処理
                int counter = m_Property.Length + 1;
                // The array grows by one entry for each property, copying the earlier entries.
                defPropertySet[] newProp = new defPropertySet[counter];
                Array.Copy(m_Property, newProp, Math.Min(m_Property.Length, newProp.Length));
                m_Property = newProp;

                // Matching is case-sensitive: "Integer" or an unknown type such as "date" becomes
                // a string field.
                switch (dataType)
                {
                    case "string":
                        m_Property[counter - 1].Type = esriFieldType.esriFieldTypeString;
                        break;
                    case "integer":
                        m_Property[counter - 1].Type = esriFieldType.esriFieldTypeInteger;
                        break;
                    case "real":
                        m_Property[counter - 1].Type = esriFieldType.esriFieldTypeDouble;
                        break;
                    default:
                        m_Property[counter - 1].Type = esriFieldType.esriFieldTypeString;
                        break;
                }
                // Name and fname start equal; the dedupe step in GxmlGeometricFeature may later
                // change fname. Value is the element's text, including the text of its
                // descendants.
                m_Property[counter - 1].Name = name;
                m_Property[counter - 1].fname = name;

                //'Value保存
                m_Property[counter - 1].Value = xNode.text;
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlLineStringProperty(IXMLDOMNode xNode)
        {
            try
            {
                if (m_FeatureType == 0)
                {
                    // A line string wrapper starts a polyline when the feature has no geometry
                    // yet.
                    m_FeatureType = 2;
                    m_GeometryCol = new PolylineClass();
                }
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlLineString(IXMLDOMNode xNode)
        {
            try
            {
                if (m_FeatureType == 0)
                {
                    m_FeatureType = 2;
                    m_GeometryCol = new PolylineClass();
                }
                // Each line string is a new path added as the next part of the polyline, so
                // several line strings in one feature become one multi-part polyline.
                m_PointCol = new PathClass();
                AnalyzeNode(xNode.childNodes);
                object before = Type.Missing;
                m_GeometryCol.AddGeometry((IGeometry)m_PointCol, ref before, ref before);
                m_PointCol = null;
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        private void GxmlPointProperty(IXMLDOMNode xNode)
        {
            try
            {
                if (m_FeatureType == 0)
                {
                    m_FeatureType = 1;
                    m_GeometryCol = new MultipointClass();
                    // The multipoint itself serves as m_PointCol, so each coordinate below adds a
                    // point to it directly.
                    m_PointCol = (IPointCollection)m_GeometryCol;
                }
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }
        private void GxmlPoint(IXMLDOMNode xNode)
        {
            try
            {
                if (m_FeatureType == 0)
                {
                    m_FeatureType = 1;
                    m_GeometryCol = new MultipointClass();
                    // Same as GxmlPointProperty: several point elements in one feature add to one
                    // multipoint.
                    m_PointCol = (IPointCollection)m_GeometryCol;
                }
                AnalyzeNode(xNode.childNodes);
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        /// <summary>
        /// フィーチャー内属性値設定
        /// </summary>
        /// <param name="pFeature"></param>
        /// <param name="pFeatureCursor"></param>
        /// <param name="count"></param>
        private void FeatureSetValue(IFeatureBuffer pFeature, IFeatureCursor pFeatureCursor, int count)
        {
            // Writes values from index count onward, then inserts the buffer. When a field fails,
            // it calls itself again starting after the failing index, so each failing field is
            // skipped.
            int counter = 0;

            try
            {
                counter = count;
                for (; counter < (int)m_Property.Length; counter++)
                {
                    pFeature.set_Value(pFeature.Fields.FindField(m_Property[counter].fname), m_Property[counter].Value);
                }
                //'値をセットしたものを挿入
                pFeatureCursor.InsertFeature(pFeature);
                //''ＦｅａｔｕｒｅＴｙｐｅを初期値のまま、
                m_FeatureType = 0;
            }
            catch
            {
                FeatureSetValue(pFeature, pFeatureCursor, counter + 1);
            }
        }

        /// <summary>
        /// The body is empty. CreateFeatureClass calls it with each new class and its alias.
        /// </summary>
        public void Start_OnCreateFeature(IFeatureClass pFeatureClass, string AliasName)
        {
            try
            {
            }
            catch (Exception e)
            {
                clsCommon.Message.AddError(-1, e.ToString());
            }
        }

        public void Dispose()
        {
        }
    }
}

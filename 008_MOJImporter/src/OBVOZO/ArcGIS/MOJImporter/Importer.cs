/*
 * Imports cadastral map XML that validates against two bundled schemas into geodatabase tables and
 * feature classes, one output dataset per kind of record found. Execute loads and validates the
 * file and picks a spatial reference from the coordinate-system text. CacheGeometry then turns
 * every point, curve and surface in the spatial section into ArcObjects geometry keyed by XML id.
 * For each record kind in _colDataName, FindFC opens, clears or creates the target and stores it
 * in _gdElm, and ConvertMain writes rows from the records, taking shapes from the caches by idref.
 * _dataType, _gdElm, the navigators and _sr carry state between these calls, so they must run in
 * that order.
 */
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.XPath;

namespace OBVOZO.ArcGIS.MOJImporter
{
    /// <summary>
    /// Holds COM objects and cached output elements until Dispose, so one instance can run Execute
    /// on several files, and output elements opened by an earlier run are reused as they stand.
    /// </summary>
    public class Importer : IDisposable
    {
        /// <summary>
        /// Releases the workspace and spatial reference handed to ManageLifetime, but only when the
        /// importer is disposed.
        /// </summary>
        ComReleaser _comRel = new ComReleaser();
        /// <summary>
        /// Helper used for every open, create, field and spatial-reference call below.
        /// </summary>
        clsGDB _gdb = new clsGDB();
        /// <summary>
        /// Output elements keyed by the final dataset name. Entries survive across Execute calls
        /// and are only reset and removed in Dispose, so a later run writing to the same name
        /// appends without clearing again.
        /// </summary>
        private Dictionary<string, GeodatabaseElement> _htGdElm = new Dictionary<string, GeodatabaseElement>();

        /// <summary>
        /// Points from GM_Point elements keyed by their id attribute. CacheGeometry fills them,
        /// point features and curves read them, and they are cleared at the end of every Execute.
        /// </summary>
        private Dictionary<string, ESRI.ArcGIS.Geometry.IPoint> _bufPnts = new Dictionary<string, ESRI.ArcGIS.Geometry.IPoint>();
        /// <summary>
        /// Polylines from GM_Curve elements keyed by id. Ring building concatenates their vertices,
        /// so they must be cached before surfaces.
        /// </summary>
        private Dictionary<string, ESRI.ArcGIS.Geometry.IPolyline> _bufLines = new Dictionary<string, ESRI.ArcGIS.Geometry.IPolyline>();
        private Dictionary<string, ESRI.ArcGIS.Geometry.IPolygon> _bufPolys = new Dictionary<string, ESRI.ArcGIS.Geometry.IPolygon>();

        /// <summary>
        /// Prefix-to-URI map shared by the schema set and the XPath namespace manager. Every XPath
        /// in this class uses "ns" for map elements and "zmn" for spatial elements.
        /// </summary>
        private static Dictionary<string, string> _colNameSpace = new Dictionary<string, string>()
        {
            {"ns", "http://www.moj.go.jp/MINJI/tizuxml"},
            {"zmn", "http://www.moj.go.jp/MINJI/tizuzumen"}
        };

        /// <summary>
        /// Record kind currently processed. The loop in Execute sets it, and FindFC, CreateFC and
        /// ConvertMain read it to choose the table kind, the schema and the conversion.
        /// </summary>
        private string _dataType;

        /// <summary>
        /// Record kinds the importer handles, each mapped to whether its output is a feature class
        /// or a plain table. Execute walks these keys, and a kind absent from the file produces no
        /// output.
        /// </summary>
        private static Dictionary<string, esriDatasetType> _colDataName = new
            Dictionary<string, esriDatasetType>(){
                {"筆界点",esriDatasetType.esriDTFeatureClass},
                {"基準点",esriDatasetType.esriDTFeatureClass},
                {"筆界線",esriDatasetType.esriDTFeatureClass},
                {"仮行政界線",esriDatasetType.esriDTFeatureClass},
                {"図郭",esriDatasetType.esriDTFeatureClass},
                {"図郭筆",esriDatasetType.esriDTTable},
                {"筆",esriDatasetType.esriDTFeatureClass},
                {"筆界未定構成筆",esriDatasetType.esriDTTable}
            };
        /// <summary>
        /// Built in Execute on the reader's name table; every prefixed XPath below needs it.
        /// </summary>
        private XmlNamespaceManager _mgr;
        /// <summary>
        /// Output element chosen by the latest FindFC call and written to by ConvertMain.
        /// </summary>
        private GeodatabaseElement _gdElm;

        /// <summary>
        /// Navigator on the 地図 element. Map-wide values such as city and coordinate-system text are
        /// read from here for each 筆 row.
        /// </summary>
        private XPathNavigator _ndMap;

        /// <summary>
        /// Navigator on 主題属性, the container of most records that ConvertMain converts.
        /// </summary>
        private XPathNavigator _ndRoot;
        /// <summary>
        /// Navigator on 空間属性. CacheGeometry moves it to children and back, and curve and point
        /// lookups by id search under it, so it must end each step positioned on that element.
        /// </summary>
        private XPathNavigator _ndSpa;

        /// <summary>
        /// Spatial reference given to every shape written. It starts as an unknown coordinate
        /// system and receives an XY domain from CreateXYDomain.
        /// </summary>
        private ESRI.ArcGIS.Geometry.ISpatialReference _sr;

        /// <summary>
        /// Releases the COM objects registered with _comRel, then calls Reset on each cached output
        /// element before forgetting them all.
        /// </summary>
        public void Dispose()
        {
            _comRel.Dispose();
            foreach (GeodatabaseElement g in _htGdElm.Values)
            {
                g.Reset();
            }
            _htGdElm.Clear();
        }

        /// <summary>
        /// Combination index. When it is above zero, identifier fields are written with the text
        /// CmbIdx followed by "_" passed as the last argument of SetNodeRow or SetAttributeRow, for
        /// example "3_" for 3. Otherwise an empty string is passed.
        /// </summary>
        public int CmbIdx { get; set; }

        /// <summary>
        /// Optional cancel tracker, checked once per geometry kind while caching and once at the
        /// start of each ConvertMain.
        /// </summary>
        public ITrackCancel TrackCancel { get; set; }

        /// <summary>
        /// Optional sink for progress and cancellation messages; every use is guarded by a null
        /// check.
        /// </summary>
        public IGPMessages GPMessages { get; set; }

        /// <summary>
        /// Returns the names of the datasets written, each listed once, in the order they were
        /// finished. On cancellation it returns the names finished before the cancel, and
        /// validation or conversion errors propagate to the caller.
        /// </summary>
        public IList<string> Execute(string InFile, IWorkspace2 OutWS, string OutPfx)
        {
            // The workspace is registered for release, so it is released when this importer is
            // disposed, not when Execute returns.
            _comRel.ManageLifetime(OutWS);

            string InDataType = null;
            IList<string> result = new List<string>();

            try
            {
                // The schemas are loaded from a "schema" folder beside the running assembly. With
                // schema validation on and no handler attached, a validation error is thrown while
                // the document loads.
                XmlReaderSettings settings = new XmlReaderSettings();
                string path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                string schemaPath = Path.Combine(path, "schema");
                settings.Schemas.Add(_colNameSpace["zmn"], Path.Combine(schemaPath, "tizuspatial.xsd"));
                settings.Schemas.Add(_colNameSpace["ns"], Path.Combine(schemaPath, "tizuxml.xsd"));
                settings.ValidationType = ValidationType.Schema;

                using (XmlReader r = XmlReader.Create(InFile, settings))
                {
                    // The whole file is read and validated here, before any output is touched.
                    XPathDocument doc = new XPathDocument(r);

                    // Built from the reader's name table so that the prefixes added next resolve
                    // against the names of the loaded document.
                    _mgr = new XmlNamespaceManager(r.NameTable);
                    _mgr.AddNamespace("ns", _colNameSpace["ns"]);
                    _mgr.AddNamespace("zmn", _colNameSpace["zmn"]);

                    _ndMap = doc.CreateNavigator();

                    // The navigator is replaced by the 地図 element, and the 主題属性, 空間属性 and 座標系
                    // lookups that follow are all relative to it.
                    _ndMap = _ndMap.SelectSingleNodeFast("ns:地図", _mgr);
                    _ndRoot = _ndMap.SelectSingleNodeFast("ns:主題属性", _mgr);
                    _ndSpa = _ndMap.SelectSingleNodeFast("ns:空間属性", _mgr);

                    // Default used when 座標系 is missing or does not hold an integer zone number.
                    _sr = new ESRI.ArcGIS.Geometry.UnknownCoordinateSystemClass();
                    XPathNavigator ndSr = _ndMap.SelectSingleNodeFast("ns:座標系", _mgr);
                    if (ndSr != null)
                    {
                        // Captures the text between 公共座標 and the first 系 after it. When that text
                        // parses as an integer No, the code passed to CreateSR is 2443 + No - 1,
                        // so No 1 gives 2443 and No 9 gives 2451.
                        var r2 = new Regex("公共座標(?<no>.*?)系");
                        var m = r2.Match(ndSr.Value);
                        if (m.Success && m.Groups.Count > 0)
                        {
                            string strNo = m.Groups["no"].Value;
                            int No = 0;
                            if (int.TryParse(strNo, out No))
                            {
                                _sr = _gdb.CreateSR(2443 + No - 1, default(ESRI.ArcGIS.Geometry.esriSRVerticalCSType));
                            }
                        }
                    }
                    // The XY domain is applied to whichever reference was chosen, the unknown one
                    // included.
                    _gdb.CreateXYDomain(ref _sr);
                    // The chosen reference is released with the importer, not when Execute ends.
                    _comRel.ManageLifetime(_sr);

                    // The map type of the first 図郭 becomes a suffix of every output name in this
                    // run.
                    XPathNavigator ndMapType = _ndMap.SelectSingleNodeFast("ns:図郭/ns:地図種類", _mgr);
                    string strMapType = ndMapType != null ? ndMapType.Value : null;

                    // All geometry is cached before any dataset is opened so that records can look
                    // up their shapes by idref. A cancel here leaves the outputs untouched.
                    if (!CacheGeometry())
                    {
                        // 処理が中断された場合、
                        if (GPMessages != null)
                        {
                            GPMessages.AddWarning("処理をキャンセルしました");
                        }
                        // Nothing has been written yet, so the list is empty.
                        return result;
                    }

                    foreach (string strType in _colDataName.Keys)
                    {
                        // Shared state for FindFC, CreateFC and ConvertMain, so it must be set
                        // before FindFC runs.
                        _dataType = strType;

                        // 図郭筆 records exist only as 筆参照 children of 図郭, so that kind checks for
                        // those children. Every other kind checks for an element of its own name
                        // anywhere in the document, because a path starting with // searches from
                        // the document root.
                        string v = _dataType == "図郭筆" ? "ns:図郭/ns:筆参照" : "//ns:" + _dataType;

                        // Kinds with no matching element are skipped, so no empty output is
                        // created for them.
                        if (_ndMap.SelectSingleNodeFast(v, _mgr) == null)
                        {
                            continue;
                        }

                        // FC作成
                        InDataType = OutPfx + "_" + _dataType;
                        // The name is OutPfx, "_", the kind and, when a map type exists, "_" and
                        // the map type. For OUT, 筆界線 and map type M this gives OUT_筆界線_M, after
                        // which every character UtlString.IsKigo returns true for becomes an
                        // underscore.
                        if (!string.IsNullOrEmpty(strMapType))
                        {
                            InDataType += "_" + strMapType;
                        }
                        // 記号を置き換え
                        InDataType = new string(
                            InDataType.Select((c) => (UtlString.IsKigo(c) ? '_' : c)).ToArray());

                        // FindFC must come first because ConvertMain writes into the _gdElm it
                        // sets. A false result from ConvertMain means the cancel check failed.
                        FindFC(OutWS, InDataType);

                        //変換メイン処理
                        if (!ConvertMain())
                        {
                            // 変換が中断された場合、FCを更新中に保存してある途中経過もごみとして出力されているが
                            // 再変換を実行すれば、きれいなデータになるので、そのは無視。
                            if (GPMessages != null)
                            {
                                GPMessages.AddWarning("処理をキャンセルしました");
                            }
                            return result;
                        }

                        // 戻り値に追加
                        if (!result.Contains(InDataType))
                        {
                            // A name produced twice in one run is listed once.
                            result.Add(InDataType);
                        }
                    }
                }
                return result;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // The caches are cleared on success, cancel and error alike, so the next Execute
                // starts with empty geometry caches while _htGdElm keeps its entries.
                _bufPolys.Clear();
                _bufLines.Clear();
                _bufPnts.Clear();
            }
        }

        /// <summary>
        /// Selects the output for the current _dataType and stores it in _gdElm. A name already in
        /// _htGdElm is reused as it is and 1 is returned. Otherwise an existing dataset is opened
        /// for update and emptied, or a missing one is created. The dataset is then set up for
        /// inserting and cached, and 2 is returned.
        /// </summary>
        private int FindFC(IWorkspace2 ws, string fcname)
        {
            _gdElm = null;

            if (_htGdElm.ContainsKey(fcname))
            {
                _gdElm = _htGdElm[fcname];
                return 1;
            }

            _gdElm = new GeodatabaseElement();

            // Table kinds and feature-class kinds follow the same steps, using the table or
            // feature-class calls of clsGDB.
            if (_colDataName[_dataType] == esriDatasetType.esriDTTable)
            {
                ITable tbl;
                tbl = _gdb.OpenTable(ws, fcname);
                if (tbl != null)
                {
                    // The update cursor lets ClearTbl empty the existing rows; the insert cursor
                    // set afterwards is the one used for writing.
                    _gdElm.SetTbl(tbl, GeodatabaseElement.CursorType.UPDATE);
                    _gdElm.ClearTbl();
                }
                else
                {
                    // A newly created table starts empty, so it needs no clearing.
                    tbl = (ITable)this.CreateFC(ws, fcname);
                }
                _gdElm.SetTbl(tbl, GeodatabaseElement.CursorType.INSERT);
            }
            else
            {
                IFeatureClass fc = _gdb.OpenFeatureClass(ws, fcname);
                if (fc != null)
                {
                    // An existing feature class is emptied before features are inserted, so a
                    // first run into it in this importer replaces its content.
                    _gdElm.SetFC(fc, GeodatabaseElement.CursorType.UPDATE);
                    _gdElm.ClearFC();
                }
                else
                {
                    fc = (IFeatureClass)this.CreateFC(ws, fcname);
                }

                _gdElm.SetFC(fc, GeodatabaseElement.CursorType.INSERT);
            }

            // Add throws on a duplicate key, but the early return above means the name is new at
            // this point.
            _htGdElm.Add(fcname, _gdElm);

            return 2;
        }

        /// <summary>
        /// Creates the dataset for _dataType in two passes. The first switch picks the geometry
        /// type of the base fields (polygon, polyline, point, or none for plain tables) and creates
        /// the dataset with _sr. The second adds the attribute fields that ConvertMain fills by
        /// name. An unknown kind returns null.
        /// </summary>
        private IDataset CreateFC(IWorkspace2 ws, string fcname)
        {
            ITable table = null;
            IFields fields = null;
            IDataset fc;
            switch (_dataType)
            {
                case "図郭":
                case "筆":
                    fields = _gdb.CreateBasicFields(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, false, false, _sr);
                    table = (ITable)_gdb.CreateFeatureClass(ws, null, fcname, null, fields, "");
                    break;

                case "筆界線":
                case "仮行政界線":
                    fields = _gdb.CreateBasicFields(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, false, false, _sr);
                    table = (ITable)_gdb.CreateFeatureClass(ws, null, fcname, null, fields, "");
                    break;

                case "筆界点":
                case "基準点":
                    fields = _gdb.CreateBasicFields(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, false, false, _sr);
                    table = (ITable)_gdb.CreateFeatureClass(ws, null, fcname, null, fields, "");
                    break;

                case "図郭筆":
                case "筆界未定構成筆":
                    // Table kinds use esriGeometryNull base fields and CreateTable, so they get no
                    // shape column.
                    fields = _gdb.CreateBasicFields(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryNull, false, false, _sr);
                    table = _gdb.CreateTable(ws, fcname, null, fields, "");
                    break;

                default:
                    return null;
            }

            fc = (IDataset)table;

            // The field names here must match the names ConvertMain passes to SetNodeRow,
            // SetAttributeRow and FindField, or those writes have no target.
            switch (_dataType)
            {
                case "図郭":
                    _gdb.AddField(table, "MapId", "地図番号", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "Scale", "縮尺分母", true, esriFieldType.esriFieldTypeInteger, 0, 0);
                    _gdb.AddField(table, "DirectionFlag", "方位不明フラグ", true, esriFieldType.esriFieldTypeSmallInteger, 0, 0);
                    _gdb.AddField(table, "MapType", "地図種類", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "MapClass", "地図分類", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "Material", "地図材質", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "CreateDate", "地図作成年月日", true, esriFieldType.esriFieldTypeDate, 0, 0);
                    _gdb.AddField(table, "PublicationDate", "備付地図年月日", true, esriFieldType.esriFieldTypeDate, 0, 0);
                    // ConvertMain reads this field's length back and cuts the joined history text
                    // to fit it.
                    _gdb.AddField(table, "History", "分割図葉", true, esriFieldType.esriFieldTypeString, 200, 0);
                    break;

                case "筆":
                    _gdb.AddField(table, "BoundaryId", "ID", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "SectionCode1", "大字コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "SectionCode2", "丁目コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "SectionCode3", "小字コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "SectionCode4", "予備コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "SectionName1", "大字名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "SectionName2", "丁目名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "SectionName3", "小字名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "SectionName4", "予備名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "LotNumber", "地番", true, esriFieldType.esriFieldTypeString, 50, 0);
                    _gdb.AddField(table, "PrecisionClass", "精度区分", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "ValueType", "座標値種別", true, esriFieldType.esriFieldTypeString, 10, 0);
                    _gdb.AddField(table, "Version", "version", true, esriFieldType.esriFieldTypeString, 10, 0);
                    _gdb.AddField(table, "MapName", "地図名", true, esriFieldType.esriFieldTypeString, 100, 0);
                    _gdb.AddField(table, "CityCode", "市区町村コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "CityName", "市区町村名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "Coordinate", "座標系", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "GeodeticDistinction", "測地系判別", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "ProgramName", "変換プログラム", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "ProgramVersion", "変換プログラムバージョン", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "ParameterVersion", "変換パラメータバージョン", true, esriFieldType.esriFieldTypeString, 20, 0);
                    break;

                // Both line kinds share one schema that adds only a line-type field.
                case "筆界線":
                case "仮行政界線":
                    _gdb.AddField(table, "LineType", "線種別", true, esriFieldType.esriFieldTypeString, 20, 0);
                    break;

                case "筆界点":
                    _gdb.AddField(table, "PointId", "点番名", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "PointType", "境界標種別", true, esriFieldType.esriFieldTypeString, 20, 0);
                    break;

                case "基準点":
                    _gdb.AddField(table, "PointName", "基準点名称", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "PointType", "基準点種別", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "PlaceType", "埋標区分", true, esriFieldType.esriFieldTypeString, 20, 0);
                    break;

                case "図郭筆":
                    _gdb.AddField(table, "MapRefId", "図郭地図番号", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "BoundaryRefId", "筆ID", true, esriFieldType.esriFieldTypeString, 20, 0);
                    break;

                case "筆界未定構成筆":
                    _gdb.AddField(table, "BoundaryRefId", "筆ID", true, esriFieldType.esriFieldTypeString, 20, 0);
                    _gdb.AddField(table, "CityCode", "市区町村コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "CityName", "市区町村名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "SectionCode1", "大字コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "SectionCode2", "丁目コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "SectionCode3", "小字コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "SectionCode4", "予備コード", true, esriFieldType.esriFieldTypeString, 8, 0);
                    _gdb.AddField(table, "SectionName1", "大字名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "SectionName2", "丁目名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "SectionName3", "小字名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "SectionName4", "予備名", true, esriFieldType.esriFieldTypeString, 30, 0);
                    _gdb.AddField(table, "LotNumber", "地番", true, esriFieldType.esriFieldTypeString, 50, 0);
                    break;
            }

            return fc;
        }


        // XMLから各ジオメトリをキャッシュ
        private bool CacheGeometry()
        {
            // Reads the three groups in a fixed order: points, then curves, then surfaces, because
            // curves can take vertices from cached points and rings take vertices from cached
            // curves. Each group walks the same-named children of 空間属性 and then returns the
            // navigator to the parent so that the next MoveToChild starts there again. Returns
            // false when a cancel check after a group fails.
            if (_ndSpa.MoveToChild("GM_Point", _colNameSpace["zmn"]))
            {
                int cnt = 0;
                do
                {
                    // A repeated id makes Dictionary.Add throw, which ends the import.
                    string id = _ndSpa.GetAttribute("id", "");
                    ESRI.ArcGIS.Geometry.IPoint nodePoint = nodeToPoint(_ndSpa);
                    _bufPnts.Add(id, nodePoint);
                    cnt++;
                } while (_ndSpa.MoveToNext("GM_Point", _colNameSpace["zmn"]));

                // Without this step the navigator would stay on the last GM_Point, and the
                // GM_Curve search below would look under that point.
                _ndSpa.MoveToParent();

                if (TrackCancel != null)
                {
                    // Position is read before Continue and written back afterwards, so the
                    // progress shown after the check is the value it had before.
                    int pos = TrackCancel.Progressor != null ? ((IStepProgressor)TrackCancel.Progressor).Position : -1;
                    if (!TrackCancel.Continue())
                    {
                        return false;
                    }
                    if (pos >= 0)
                    {
                        ((IStepProgressor)TrackCancel.Progressor).Position = pos;
                    }
                }

                if (GPMessages != null)
                {
                    GPMessages.AddMessage("ポイントデータを取得（ " + cnt + " 件）");
                }
            }

            if (_ndSpa.MoveToChild("GM_Curve", _colNameSpace["zmn"]))
            {
                int cnt = 0;
                do
                {
                    string id = _ndSpa.GetAttribute("id", "");
                    ESRI.ArcGIS.Geometry.IPolyline nodeCurve = nodeToPolyline(_ndSpa);
                    // Building a polyline can throw for a curve with fewer than two vertices,
                    // which ends the whole import.
                    _bufLines.Add(id, nodeCurve);
                    cnt++;
                } while (_ndSpa.MoveToNext("GM_Curve", _colNameSpace["zmn"]));

                _ndSpa.MoveToParent();

                if (TrackCancel != null)
                {
                    int pos = TrackCancel.Progressor != null ? ((IStepProgressor)TrackCancel.Progressor).Position : -1;
                    if (!TrackCancel.Continue())
                    {
                        return false;
                    }
                    if (pos >= 0)
                    {
                        ((IStepProgressor)TrackCancel.Progressor).Position = pos;
                    }
                }
                if (GPMessages != null)
                {
                    GPMessages.AddMessage("ラインデータを取得（ " + cnt + " 件）");
                }
            }

            if (_ndSpa.MoveToChild("GM_Surface", _colNameSpace["zmn"]))
            {
                int cnt = 0;
                do
                {
                    string id = _ndSpa.GetAttribute("id", "");
                    ESRI.ArcGIS.Geometry.IPolygon nodePoly = nodeToPolygon(_ndSpa);
                    // Surfaces come last because nodeToPolygon reads curves from _bufLines.
                    _bufPolys.Add(id, nodePoly);
                    cnt++;
                } while (_ndSpa.MoveToNext("GM_Surface", _colNameSpace["zmn"]));

                _ndSpa.MoveToParent();

                if (TrackCancel != null)
                {
                    int pos = TrackCancel.Progressor != null ? ((IStepProgressor)TrackCancel.Progressor).Position : -1;
                    if (!TrackCancel.Continue())
                    {
                        return false;
                    }
                    if (pos >= 0)
                    {
                        ((IStepProgressor)TrackCancel.Progressor).Position = pos;
                    }
                }
                if (GPMessages != null)
                {
                    GPMessages.AddMessage("ポリゴンデータを取得（ " + cnt + " 件）");
                }
            }
            return true;
        }

        private bool ConvertMain()
        {
            // 中断した場合、falseを返す
            int pos;
            if (TrackCancel != null)
            {
                pos = TrackCancel.Progressor != null ? ((IStepProgressor)TrackCancel.Progressor).Position : -1;
                if (!TrackCancel.Continue())
                {
                    return false;
                }
                if (pos >= 0)
                {
                    ((IStepProgressor)TrackCancel.Progressor).Position = pos;
                }
            }

            // 変換用
            IFeatureBuffer fb = _gdElm.FeatureBuffer;
            // Feature kinds use fb and table kinds use rb. Both belong to the current element and
            // are refilled for each record.
            IRowBuffer rb = _gdElm.RowBuffer;

            XPathNodeIterator gmNodes = null;
            XPathNodeIterator nodes = null;

            switch (_dataType)
            {
                case "筆界点":
                case "基準点":
                    // Point records are direct children of 主題属性. 筆界点 and 基準点 share the point cache
                    // but get different attribute fields.
                    nodes = _ndRoot.Select("ns:" + _dataType, _mgr);
                    if (GPMessages != null)
                    {
                        this.GPMessages.AddMessage(_dataType + "を作成中（ " + nodes.Count + " 件）:" + _gdElm.FeatureClass.AliasName);
                    }
                    foreach (XPathNavigator n in nodes)
                    {
                        string pointRefId = n.SelectSingleNodeFast("ns:形状/@idref", this._mgr).Value;
                        fb.Shape = _bufPnts[pointRefId];
                        // The cached geometry receives the importer's spatial reference before it
                        // is stored.
                        fb.Shape.SpatialReference = _sr;

                        if (_dataType == "筆界点")
                        {
                            // Only the point identifier receives the CmbIdx text.
                            n.SetNodeRow("ns:点番名", _mgr, fb, "PointId", CmbIdx > 0 ? CmbIdx.ToString() + "_" : "");
                            n.SetNodeRow("ns:境界標種別", _mgr, fb, "PointType");
                        }
                        else
                        {
                            n.SetNodeRow("ns:名称", _mgr, fb, "PointName");
                            n.SetNodeRow("ns:基準点種別", _mgr, fb, "PointType");
                            n.SetNodeRow("ns:埋標区分", _mgr, fb, "PlaceType");
                        }
                        _gdElm.AddFeature();
                    }
                    break;

                case "筆界線":
                case "仮行政界線":
                    nodes = _ndRoot.Select("ns:" + _dataType, _mgr);
                    if (GPMessages != null)
                    {
                        this.GPMessages.AddMessage(_dataType + "を作成中（ " + nodes.Count + " 件）:" + _gdElm.FeatureClass.AliasName);
                    }
                    foreach (XPathNavigator n in nodes)
                    {
                        string lineRefId = n.SelectSingleNodeFast("ns:形状/@idref", _mgr).Value;
                        fb.Shape = _bufLines[lineRefId];
                        fb.Shape.SpatialReference = _sr;
                        n.SetNodeRow("ns:線種別", _mgr, fb, "LineType");
                        _gdElm.AddFeature();
                    }
                    break;

                case "図郭":
                    {
                        // 図郭 elements are children of 地図, not of 主題属性, and their shape is built
                        // from four corner points rather than taken from a cache.
                        nodes = _ndMap.Select("ns:" + _dataType, _mgr);

                        if (GPMessages != null)
                        {
                            this.GPMessages.AddMessage(_dataType + "を作成中（ " + nodes.Count + " 件）:" + _gdElm.FeatureClass.AliasName);
                        }

                        foreach (XPathNavigator n in nodes)
                        {
                            ESRI.ArcGIS.Geometry.IPolygon zumen = new ESRI.ArcGIS.Geometry.PolygonClass();
                            ESRI.ArcGIS.Geometry.IPointCollection pntCol = (ESRI.ArcGIS.Geometry.IPointCollection)zumen;
                            // The corners go lower-left, upper-left, upper-right, lower-right, and
                            // Close joins the last one back to the first.
                            pntCol.AddPoint(
                                getNodeAsPoint(n, "ns:左下座標", _mgr),
                                Missing.Value, Missing.Value);
                            pntCol.AddPoint(
                                getNodeAsPoint(n, "ns:左上座標", _mgr),
                                Missing.Value, Missing.Value);
                            pntCol.AddPoint(
                                getNodeAsPoint(n, "ns:右上座標", _mgr),
                                Missing.Value, Missing.Value);
                            pntCol.AddPoint(
                                getNodeAsPoint(n, "ns:右下座標", _mgr),
                                Missing.Value, Missing.Value);
                            zumen.Close();

                            fb.Shape = zumen;
                            fb.Shape.SpatialReference = _sr;

                            n.SetNodeRow("ns:地図番号", _mgr, fb, "MapId", CmbIdx > 0 ? CmbIdx.ToString() + "_" : "");
                            n.SetNodeRow("ns:縮尺分母", _mgr, fb, "Scale");
                            n.SetNodeRow("ns:方位不明フラグ", _mgr, fb, "DirectionFlag");
                            n.SetNodeRow("ns:地図種類", _mgr, fb, "MapType");
                            n.SetNodeRow("ns:地図分類", _mgr, fb, "MapClass");
                            n.SetNodeRow("ns:地図材質", _mgr, fb, "Material");
                            // Dates are stored from text built by getNodeAsDateString, which may
                            // hold only a year, or a year and month, or be null.
                            string strDate = getNodeAsDateString(n, "ns:地図作成年月日", _mgr);
                            strDate.SetRow(fb, fb.Fields.FindField("CreateDate"));
                            strDate = getNodeAsDateString(n, "ns:備付地図年月日", _mgr);
                            strDate.SetRow(fb, fb.Fields.FindField("PublicationDate"));

                            // Reassigning nodes does not disturb the loop over 図郭 elements,
                            // because foreach already holds its own enumerator.
                            nodes = n.Select("ns:分割図葉", _mgr);
                            List<string> hisList = new List<string>();
                            foreach (XPathNavigator n2 in nodes)
                            {
                                // Each 分割図葉 adds two entries, so two of them give four
                                // comma-joined values.
                                hisList.Add(getNodeAsDateString(n2, "ns:調査年月", _mgr));
                                hisList.Add(getNodeAsDateString(n2, "ns:測図年月", _mgr));
                            }

                            if (hisList.Count > 0)
                            {
                                int hisIdx = fb.Fields.FindField("History");
                                int hisMaxLen = fb.Fields.get_Field(hisIdx).Length;
                                string strHis = string.Join(",", hisList.ToArray());
                                // Example: with a 200-character field and 230 characters of joined
                                // text, the first 200 are kept.
                                if (strHis.Length > hisMaxLen)
                                {
                                    strHis = strHis.Remove(hisMaxLen);
                                }

                                strHis.SetRow(fb, hisIdx);
                            }

                            _gdElm.AddFeature();
                        }
                        break;
                    }
                case "図郭筆":
                    {
                        // Every 図郭 is visited and gives one row per 筆参照 child, pairing the map
                        // number with the referenced id. A 図郭 without 筆参照 gives no rows.
                        nodes = _ndMap.Select("ns:図郭", _mgr);

                        if (GPMessages != null)
                        {
                            this.GPMessages.AddMessage(_dataType + "を作成中（ " + nodes.Count + " 件）:" + ((IDataset)_gdElm.RowTable).Name);
                        }

                        foreach (XPathNavigator n in nodes)
                        {
                            gmNodes = n.Select("ns:筆参照", _mgr);
                            foreach (XPathNavigator gmNode in gmNodes)
                            {
                                n.SetNodeRow("ns:地図番号", _mgr, rb, "MapRefId", CmbIdx > 0 ? CmbIdx.ToString() + "_" : "");
                                gmNode.SetAttributeRow("idref", rb, "BoundaryRefId", CmbIdx > 0 ? CmbIdx.ToString() + "_" : "");
                                _gdElm.AddRow();

                            }
                        }
                        break;
                    }
                case "筆":
                    // Map-wide values from 地図 are copied onto every 筆 feature, so all features
                    // from one file share them.
                    nodes = _ndRoot.Select("ns:" + _dataType, _mgr);
                    if (GPMessages != null)
                    {
                        this.GPMessages.AddMessage(_dataType + "を作成中（ " + nodes.Count + " 件）:" + _gdElm.FeatureClass.AliasName);
                    }
                    foreach (XPathNavigator n in nodes)
                    {
                        string surfaceRefId = n.SelectSingleNodeFast("ns:形状/@idref", _mgr).Value;
                        fb.Shape = _bufPolys[surfaceRefId];
                        fb.Shape.SpatialReference = _sr;
                        // BoundaryId is the record's id attribute with the CmbIdx text, the same
                        // text given to BoundaryRefId in the 図郭筆 and 筆界未定構成筆 tables.
                        n.SetAttributeRow("id", fb, "BoundaryId", CmbIdx > 0 ? CmbIdx.ToString() + "_" : "");
                        n.SetNodeRow("ns:大字コード", _mgr, fb, "SectionCode1");
                        n.SetNodeRow("ns:丁目コード", _mgr, fb, "SectionCode2");
                        n.SetNodeRow("ns:小字コード", _mgr, fb, "SectionCode3");
                        n.SetNodeRow("ns:予備コード", _mgr, fb, "SectionCode4");
                        n.SetNodeRow("ns:大字名", _mgr, fb, "SectionName1");
                        n.SetNodeRow("ns:丁目名", _mgr, fb, "SectionName2");
                        n.SetNodeRow("ns:小字名", _mgr, fb, "SectionName3");
                        n.SetNodeRow("ns:予備名", _mgr, fb, "SectionName4");
                        n.SetNodeRow("ns:地番", _mgr, fb, "LotNumber");
                        n.SetNodeRow("ns:精度区分", _mgr, fb, "PrecisionClass");
                        n.SetNodeRow("ns:座標値種別", _mgr, fb, "ValueType");
                        _ndMap.SetNodeRow("ns:version", _mgr, fb, "Version");
                        _ndMap.SetNodeRow("ns:地図名", _mgr, fb, "MapName");
                        _ndMap.SetNodeRow("ns:市区町村コード", _mgr, fb, "CityCode");
                        _ndMap.SetNodeRow("ns:市区町村名", _mgr, fb, "CityName");
                        _ndMap.SetNodeRow("ns:座標系", _mgr, fb, "Coordinate");
                        _ndMap.SetNodeRow("ns:測地系判別", _mgr, fb, "GeodeticDistinction");
                        _ndMap.SetNodeRow("ns:変換プログラム", _mgr, fb, "ProgramName");
                        _ndMap.SetNodeRow("ns:変換プログラムバージョン", _mgr, fb, "ProgramVersion");
                        _ndMap.SetNodeRow("ns:変換パラメータバージョン", _mgr, fb, "ParameterVersion");
                        _gdElm.AddFeature();
                    }
                    break;

                case "筆界未定構成筆":
                    // Only 筆 records with at least one 筆界未定構成筆 child are selected. Each child
                    // becomes a row carrying the parent's id, the map-level city values and the
                    // child's section and lot values.
                    nodes = _ndRoot.Select("ns:筆[ns:筆界未定構成筆]", _mgr);
                    if (GPMessages != null)
                    {
                        this.GPMessages.AddMessage(_dataType + "を作成中（ " + nodes.Count + " 件）:" + ((IDataset)_gdElm.RowTable).Name);
                    }
                    foreach (XPathNavigator n in nodes)
                    {
                        gmNodes = n.Select("ns:筆界未定構成筆", _mgr);
                        foreach (XPathNavigator n2 in gmNodes)
                        {
                            // The parent's id is written for each child, so a 筆 with three such
                            // children gives three rows with the same BoundaryRefId.
                            n.SetAttributeRow("id", rb, "BoundaryRefId", CmbIdx > 0 ? CmbIdx.ToString() + "_" : "");
                            _ndMap.SetNodeRow("ns:市区町村コード", this._mgr, rb, "CityCode");
                            _ndMap.SetNodeRow("ns:市区町村名", this._mgr, rb, "CityName");
                            n2.SetNodeRow("ns:大字コード", _mgr, rb, "SectionCode1");
                            n2.SetNodeRow("ns:丁目コード", _mgr, rb, "SectionCode2");
                            n2.SetNodeRow("ns:小字コード", _mgr, rb, "SectionCode3");
                            n2.SetNodeRow("ns:予備コード", _mgr, rb, "SectionCode4");
                            n2.SetNodeRow("ns:大字名", _mgr, rb, "SectionName1");
                            n2.SetNodeRow("ns:丁目名", _mgr, rb, "SectionName2");
                            n2.SetNodeRow("ns:小字名", _mgr, rb, "SectionName3");
                            n2.SetNodeRow("ns:予備名", _mgr, rb, "SectionName4");
                            n2.SetNodeRow("ns:地番", _mgr, rb, "LotNumber");
                            _gdElm.AddRow();

                        }
                    }
                    break;

            }

            return true;
        }

        /// <summary>
        /// Swaps the axes: the XML X becomes the point's Y and the XML Y its X. So X 100 and Y 200
        /// give the point (200, 100).
        /// </summary>
        private ESRI.ArcGIS.Geometry.IPoint nodeToPoint(XPathNavigator gm_point)
        {
            double x, y;
            getGM_PointXY(gm_point, out x, out y);
            ESRI.ArcGIS.Geometry.IPoint pnt = new ESRI.ArcGIS.Geometry.PointClass();
            pnt.PutCoords(y, x);
            return pnt;
        }

        /// <summary>
        /// Reads the X and Y text of a GM_Point. A value that fails to parse becomes 0.0 instead of
        /// raising an error.
        /// </summary>
        private void getGM_PointXY(XPathNavigator gm_point, out double X, out double Y)
        {
            string sX = gm_point.SelectSingleNodeFast("zmn:GM_Point.position/zmn:DirectPosition/zmn:X", _mgr).Value;
            string sY = gm_point.SelectSingleNodeFast("zmn:GM_Point.position/zmn:DirectPosition/zmn:Y", _mgr).Value;
            double x;
            if (!double.TryParse(sX, out x))
            {
                x = 0.0;
            }

            double y;
            if (!double.TryParse(sY, out y))
            {
                y = 0.0;
            }

            X = x;
            Y = y;
        }

        /// <summary>
        /// Builds a polyline from a GM_Curve's control points.
        /// </summary>
        private ESRI.ArcGIS.Geometry.IPolyline nodeToPolyline(XPathNavigator gm_curve)
        {
            ESRI.ArcGIS.Geometry.IPolyline line = new ESRI.ArcGIS.Geometry.PolylineClass();
            ESRI.ArcGIS.Geometry.IPointCollection pntCol = (ESRI.ArcGIS.Geometry.IPointCollection)line;

            getGM_CurveToPoints(gm_curve, ref pntCol);
            // An empty or one-point curve throws with the curve's id, which aborts CacheGeometry
            // and Execute.
            if (pntCol.PointCount < 2)
            {
                throw new Exception("Polylineの構成点が不足しています(構成Curve:" + gm_curve.GetAttribute("id", "") + ")");
            }

            return line;
        }

        /// <summary>
        /// Appends a curve's vertices to pntCol, which may already hold vertices from earlier
        /// curves of a ring. Indirect references to GM_Point ids are tried first; direct positions
        /// are read only when no indirect vertex was added.
        /// </summary>
        private void getGM_CurveToPoints(XPathNavigator gm_curve, ref ESRI.ArcGIS.Geometry.IPointCollection pntCol)
        {
            int pntCnt = 0;
            string head = "zmn:GM_Curve.segment/zmn:GM_LineString/zmn:GM_LineString.controlPoint/zmn:GM_PointArray.column/";

            XPathNodeIterator nodes = gm_curve.Select(head + "zmn:GM_Position.indirect/zmn:GM_PointRef.point", _mgr);

            if (nodes != null)
            {
                foreach (XPathNavigator n in nodes)
                {
                    string idref = n.GetAttribute("idref", "");
                    // A point found in the cache is appended as it is, without comparing it to the
                    // previous vertex.
                    ESRI.ArcGIS.Geometry.IPoint pnt = _bufPnts[idref];

                    if (pnt == null)
                    {
                        // When the cache entry is null, the coordinates are read from the GM_Point
                        // with this id. The vertex is dropped if it equals the last one, so pntCnt
                        // counts only the vertices actually appended.
                        XPathNavigator gm_point = _ndSpa.SelectSingleNodeFast("zmn:GM_Point[@id='" + idref + "']", _mgr);
                        double x;
                        double y;
                        getGM_PointXY(gm_point, out x, out y);

                        int i = pntCol.PointCount;
                        if (i > 0 &&
                            pntCol.get_Point(i - 1).X == x &&
                            pntCol.get_Point(i - 1).Y == y
                            )
                        {
                            continue;
                        }
                        pnt = new ESRI.ArcGIS.Geometry.PointClass();
                        pnt.PutCoords(y, x);
                    }

                    pntCol.AddPoint(pnt, Missing.Value, Missing.Value);
                    pntCnt++;
                }

                // If every indirect reference was skipped, control falls through to the direct
                // positions.
                if (pntCnt > 0)
                {
                    return;
                }
            }

            nodes = gm_curve.Select(head + "zmn:GM_Position.direct", _mgr);
            if (nodes != null)
            {
                foreach (XPathNavigator n in nodes)
                {
                    // Direct positions are read with getNodeAsPoint, which swaps the axes the same
                    // way. A position equal to the previous vertex is skipped, so coordinates A,
                    // A, B give A, B.
                    ESRI.ArcGIS.Geometry.IPoint pnt = getNodeAsPoint(n, ".", _mgr);
                    int i = pntCol.PointCount;
                    if (i <= 0 ||
                        pntCol.get_Point(i - 1).X != pnt.X ||
                        pntCol.get_Point(i - 1).Y != pnt.Y
                        )
                    {
                        pntCol.AddPoint(pnt, Missing.Value, Missing.Value);
                    }
                }
            }
        }

        /// <summary>
        /// Builds a polygon from the exterior ring and any interior rings, sets _sr and simplifies
        /// it. If simplifying leaves it empty, it is rebuilt from the exterior ring alone without
        /// simplifying, so an empty result is never returned.
        /// </summary>
        private ESRI.ArcGIS.Geometry.IPolygon nodeToPolygon(XPathNavigator gm_surface)
        {
            ESRI.ArcGIS.Geometry.IGeometryCollection polyCol = new ESRI.ArcGIS.Geometry.PolygonClass();
            ESRI.ArcGIS.Geometry.IRing exRing;
            string head = "zmn:GM_Surface.patch/zmn:GM_Polygon/zmn:GM_Polygon.boundary/zmn:GM_SurfaceBoundary/";
            XPathNavigator n = gm_surface.SelectSingleNodeFast(head + "zmn:GM_SurfaceBoundary.exterior/zmn:GM_Ring", _mgr);

            getGM_RingToRing(n, out exRing);
            polyCol.AddGeometry(exRing, Missing.Value, Missing.Value);

            XPathNodeIterator nodes = gm_surface.Select(head + "zmn:GM_SurfaceBoundary.interior/zmn:GM_Ring", _mgr);
            foreach (XPathNavigator n2 in nodes)
            {
                ESRI.ArcGIS.Geometry.IRing inRing;
                getGM_RingToRing(n2, out inRing);
                polyCol.AddGeometry(inRing, Missing.Value, Missing.Value);
            }

            ESRI.ArcGIS.Geometry.IGeometry poly = (ESRI.ArcGIS.Geometry.IGeometry)polyCol;
            poly.SpatialReference = _sr;
            // The same geometry object is used through ITopologicalOperator4, so Simplify changes
            // poly in place and the IsEmpty check below sees the result.
            ESRI.ArcGIS.Geometry.ITopologicalOperator4 top4 = (ESRI.ArcGIS.Geometry.ITopologicalOperator4)poly;

            // 自己交差のないポリゴンにしておく
            top4.Simplify();

            if (poly.IsEmpty)
            {
                // 単純化で空になった場合は外周リングのみで作り直す
                polyCol = new ESRI.ArcGIS.Geometry.PolygonClass();
                // The exterior ring built earlier is reused in the new polygon.
                polyCol.AddGeometry(exRing, Missing.Value, Missing.Value);
                poly = (ESRI.ArcGIS.Geometry.IGeometry)polyCol;
                poly.SpatialReference = _sr;
            }

            return (ESRI.ArcGIS.Geometry.IPolygon)poly;
        }

        /// <summary>
        /// Joins, in order, the curves named by the GM_CompositeCurve.generator idrefs into one
        /// ring. Throws when fewer than three vertices result, and the message lists every curve id
        /// read.
        /// </summary>
        private void getGM_RingToRing(XPathNavigator gm_ring, out ESRI.ArcGIS.Geometry.IRing ring)
        {
            ring = new ESRI.ArcGIS.Geometry.RingClass();
            ESRI.ArcGIS.Geometry.IPointCollection pntCol = (ESRI.ArcGIS.Geometry.IPointCollection)ring;

            string refId = null;
            XPathNodeIterator nodes = gm_ring.Select("zmn:GM_CompositeCurve.generator", _mgr);
            foreach (XPathNavigator n in nodes)
            {
                string idref = n.GetAttribute("idref", "");
                // Example: idrefs c1 then c2 give refId "c1,c2".
                refId += string.IsNullOrEmpty(refId) ? idref : "," + idref;

                // A curve cached by CacheGeometry is copied vertex by vertex. Otherwise the
                // GM_Curve is looked up under 空間属性 and read with getGM_CurveToPoints into the same
                // collection.
                ESRI.ArcGIS.Geometry.IPointCollection crv = (ESRI.ArcGIS.Geometry.IPointCollection)_bufLines[idref];
                if (crv != null)
                {
                    // 次の曲線との接続点で座標が重複しないよう、
                    // 曲線を構成する点を1点ずつringに加える
                    for (var i = 0; i < crv.PointCount; i++)
                    {
                        var pnt = crv.get_Point(i);
                        var n2 = pntCol.PointCount;
                        // 最後の頂点と異なる場合のみ頂点を追加する
                        if (!(n2 > 0))
                        {
                            // Example: a first curve p1,p2,p3 and a second curve p3,p4,p1 give
                            // p1,p2,p3,p4,p1, with the shared p3 added once.
                            pntCol.AddPoint(pnt, Missing.Value, Missing.Value);
                        } else if (pntCol.get_Point(n2 - 1).X != pnt.X || pntCol.get_Point(n2 - 1).Y != pnt.Y) {
                            pntCol.AddPoint(pnt, Missing.Value, Missing.Value);
                        }
                    }
                }
                else
                {
                    XPathNavigator ndId = _ndSpa.SelectSingleNodeFast("zmn:GM_Curve[@id='" + idref + "']", _mgr);
                    getGM_CurveToPoints(ndId, ref pntCol);
                }
            }

            if (pntCol.PointCount < 3)
            {
                throw new Exception("Ringの構成点が不足しています(構成Curve:" + refId + ")");
            }

            // Close makes the ring end where it starts.
            ring.Close();
        }

        /// <summary>
        /// Builds "year/month/day" text from the 年, 月 and 日 children of name, stopping at the first
        /// missing part. Year Y and month M with no day give "Y/M". A missing year or a null
        /// nodeHead gives null.
        /// </summary>
        private string getNodeAsDateString(XPathNavigator nodeHead, string name, XmlNamespaceManager mgr)
        {
            string dateString = null;

            if (nodeHead == null)
            {
                return null;
            }

            XPathNavigator node = nodeHead.SelectSingleNodeFast(name + "/ns:年", mgr);
            if (node == null)
            {
                return dateString;
            }
            dateString += node.Value;

            node = nodeHead.SelectSingleNodeFast(name + "/ns:月", mgr);
            if (node == null)
            {
                return dateString;
            }
            dateString += "/" + node.Value;

            node = nodeHead.SelectSingleNodeFast(name + "/ns:日", mgr);
            if (node == null)
            {
                return dateString;
            }
            dateString += "/" + node.Value;

            return dateString;
        }

        /// <summary>
        /// Reads name/zmn:X and name/zmn:Y and swaps them as nodeToPoint does: the XML X goes to Y
        /// and the XML Y to X. Returns null for a null head, a missing element or text that does
        /// not parse, unlike getGM_PointXY, which falls back to 0.0.
        /// </summary>
        private ESRI.ArcGIS.Geometry.IPoint getNodeAsPoint(XPathNavigator nodeHead, string name, XmlNamespaceManager mgr)
        {
            ESRI.ArcGIS.Geometry.IPoint pnt = new ESRI.ArcGIS.Geometry.PointClass();

            if (nodeHead == null)
            {
                return null;
            }
            XPathNavigator node = nodeHead.SelectSingleNodeFast(name + "/zmn:X", mgr);
            if (node == null)
            {
                return null;
            }
            double val = 0.0;
            if (!double.TryParse(node.Value, out val))
            {
                return null;
            }
            pnt.Y = val;

            node = nodeHead.SelectSingleNodeFast(name + "/zmn:Y", mgr);
            if (node == null)
            {
                return null;
            }
            if (!double.TryParse(node.Value, out val))
            {
                return null;
            }
            pnt.X = val;

            return pnt;
        }

        /// <summary>
        /// 公共座標系判別
        /// 見つからない場合は-1を返す
        /// 任意座標系の場合は0を返す
        /// </summary>
        /// <param name="uri"></param>
        /// <returns></returns>
        public static int CheckSR(string uri)
        {
            // Scans only the start of the file for a 座標系 element and takes the node right after it
            // as its text. Any read error returns -1.
            using (XmlTextReader reader = new XmlTextReader(uri))
            {
                // With a null resolver the reader does not fetch external resources such as a DTD.
                reader.XmlResolver = null;
                try
                {
                    int cnt = 0;
                    while (reader.Read())
                    {
                        // The cnt++ > 100 test passes on reads 1 to 101 and returns -1 on the
                        // 102nd.
                        if (cnt++ > 100)
                        {
                            return -1;
                        }

                        if (reader.NodeType == XmlNodeType.Element && reader.LocalName.Equals("座標系"))
                        {
                            // Moves to the node after the start tag, expected to be its text. For
                            // 公共座標9系 the regex captures "9", and 9 is returned.
                            reader.Read();

                            if (reader.Value.Contains("任意座標"))
                            {
                                return 0;
                            }

                            var r = new Regex("公共座標(?<no>.*?)系");
                            var m = r.Match(reader.Value);
                            if (m.Success && m.Groups.Count > 0)
                            {
                                string strNo = m.Groups["no"].Value;
                                int No = 0;
                                if (int.TryParse(strNo, out No))
                                {
                                    return No;
                                }
                            }
                            // A 座標系 whose text matches neither form stops the scan and falls
                            // through to -1.
                            break;
                        }
                    }
                }
                catch (Exception)
                {
                    return -1;
                }
                finally
                {
                    if (reader != null)
                    {
                        reader.Close();
                    }
                }
                return -1;
            }
        }
    }
}

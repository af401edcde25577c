/*
 * Holds the shared state of one conversion run. For each DATA_TYPE value it keeps a BMapManager
 * filled with XMLConfig tag schemas, and an OrderedDictionary of input files grouped by tag name.
 * The constructor walks every DATA_TYPE value, creates both containers for it and calls
 * setxmlConfig to register that type's tags with their FieldConfig columns. The currentDataType
 * property then picks which pair the manager and InputFile properties return and which one
 * setInputFile writes into, so callers set it before using them. The remaining properties carry
 * run settings, a cancel tracker, a message sink, an output path and an output IName kept as a
 * serialized property set.
 */
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;

namespace OBVOZO.ArcGIS.KibanConverter
{
    // グローバル変数格納クラス
    public class clsMemory
    {
        /// <summary>
        /// Selects the per-type manager and input-file dictionary that the manager and InputFile
        /// properties and setInputFile use. It stays at FGD until a caller assigns currentDataType.
        /// </summary>
        private DATA_TYPE m_currentType = DATA_TYPE.FGD;

        /// <summary>
        /// One BMapManager per DATA_TYPE value, created and filled in the constructor. The manager
        /// property indexes this dictionary with m_currentType, so a type with no entry makes that
        /// getter throw KeyNotFoundException.
        /// </summary>
        private Dictionary<DATA_TYPE, BMapManager> m_colManager = new Dictionary<DATA_TYPE, BMapManager>();
        private bool m_outType1Layer;
        /// <summary>
        /// Running total of files accepted by setInputFile across every data type and tag.
        /// Duplicate IDs and calls that end in an exception do not raise it.
        /// </summary>
        private int m_inFileCnt;

        // 入力ファイル
        private Dictionary<DATA_TYPE, OrderedDictionary> m_colInputFile = new Dictionary<DATA_TYPE, OrderedDictionary>();

        // 出力タイプ
        private int m_outDataType;

        private IStream m_blob = new MemoryBlobStreamClass();
        private string m_outPath;
        /// <summary>
        /// Holds the variant exported by the OutiName setter, which is the output IName saved
        /// inside a property set and written to a memory blob stream. It stays null until that
        /// setter runs.
        /// </summary>
        private object m_val;

        /// <summary>
        /// Cancel tracker handed in by the caller. Like m_message below, it is null until assigned
        /// through its property, and this class only stores and returns it.
        /// </summary>
        private ITrackCancel m_trackCancel = null;
        private IGPMessages m_message = null;

        /// <summary>
        /// Builds both containers for every DATA_TYPE value in the order Enum.GetValues returns
        /// them. Each manager is filled with its tag schemas before any caller can switch types, so
        /// the manager property returns a complete schema set for any type built here.
        /// </summary>
        public clsMemory()
        {
            // An exception is only written to debug output. Because the catch sits outside the
            // loop, every type after the failing one gets no containers, and later lookups for
            // those types would not find a key.
            try
            {
                //　読み込むデータタイプを分ける
                foreach (DATA_TYPE l_type in Enum.GetValues(typeof(DATA_TYPE)))
                {
                    // The outer input dictionary for a type starts empty. setInputFile adds one
                    // inner OrderedDictionary per tag name the first time that tag appears.
                    m_colInputFile.Add(l_type, new OrderedDictionary());
                    // Must come before setxmlConfig below, because setxmlConfig indexes
                    // m_colManager[type]. Without this entry that indexer throws, and the catch in
                    // setxmlConfig swallows the error, leaving the type with no schemas.
                    m_colManager.Add(l_type, new BMapManager());

                    setxmlConfig(l_type);
                }

                // An int field already defaults to zero, so after construction the count is always
                // zero whether or not the loop finished.
                m_inFileCnt = 0;
            }
            catch (Exception e)
            {
                // Only the message is written. The caller still receives a constructed object,
                // possibly with fewer data types registered.
                System.Diagnostics.Debug.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Registers the tag schemas for one data type. For each tag it builds an XMLConfig with a
        /// tag name, geometry type and alias string, adds FieldConfig columns, then adds the config
        /// to that type's manager. The four if blocks test distinct values, so at most one runs,
        /// and a type matching none keeps an empty manager. An exception is written to debug output
        /// and leaves the configs added before it in place.
        /// </summary>
        private void setxmlConfig(DATA_TYPE type)
        {
            try
            {
                // Reused for every tag. It is reassigned to a new XMLConfig before each Add, so no
                // config object is shared between two tags or two data types.
                XMLConfig l_config = null;

                // 基盤地図情報の場合
                if (type == DATA_TYPE.FGD)
                {
                    // 基盤地図Feature
                    l_config = new XMLConfig("Feature", esriGeometryType.esriGeometryPoint, "基盤地図情報地物");
                    // Every FieldConfig here is built from a field name, an alias string, an esri
                    // field type and one or two numbers. String columns in this method receive 10,
                    // 50 or 255, integers receive 10, and doubles receive the pair 10 and 4.
                    l_config.Add(new FieldConfig("fid", "基盤地図情報レコードID", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("lfSpanFr", "整備データ登録日", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("lfSpanTo", "整備データ削除日", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("devDate", "整備完了日", esriFieldType.esriFieldTypeString, 10));
                    // orgGILvl appears in the Feature configs of all four data types with the same
                    // string type and the same number 10.
                    l_config.Add(new FieldConfig("orgGILvl", "情報ﾚﾍﾞﾙ", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("orgMDId", "ﾒﾀﾃﾞｰﾀID", esriFieldType.esriFieldTypeString, 10));
                    // vis is a string column in this FGD Feature config, while the DKGD configs
                    // that carry vis (AdmPt, RdEdg, RdCompt, RailTrCL) declare it as an integer.
                    l_config.Add(new FieldConfig("vis", "表示区分", esriFieldType.esriFieldTypeString, 10));

                    // The FGD Feature record ID column is named fid. The DKGD, DKGNI and KKGD
                    // Feature configs use rID instead, so code reading that column must choose the
                    // name by data type.
                    m_colManager[type].Add(l_config);

                    // GCP
                    l_config = new XMLConfig("GCP", esriGeometryType.esriGeometryPoint, "測量の基準点");
                    // The FGD GCP columns start with advNo. The DKGD and KKGD GCP configs start
                    // with type, so the column order differs between data types.
                    l_config.Add(new FieldConfig("advNo", "助言番号", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("orgName", "計画期間名", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("gcpClass", "等級種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("gcpCode", "基準点ｺｰﾄﾞ", esriFieldType.esriFieldTypeString, 50));
                    // The point-name column is called name in this FGD GCP config. The DKGD and
                    // KKGD GCP configs call it gcpName.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // B, L and alti are double columns built with the pair 10 and 4, the same pair
                    // every double column in this method receives.
                    l_config.Add(new FieldConfig("B", "緯度", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("L", "経度", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));
                    // FGD and DKGD GCP both declare altiAcc as an integer. The KKGD GCP config has
                    // no altiAcc column, and only the DKGD one adds ellpsdHgt.
                    l_config.Add(new FieldConfig("altiAcc", "標高有効小数桁", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // ElevPt
                    l_config = new XMLConfig("ElevPt", esriGeometryType.esriGeometryPoint, "標高点");
                    // ElevPt is a point tag with the same two columns, type and alti, in FGD, DKGD
                    // and KKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // Cntr
                    l_config = new XMLConfig("Cntr", esriGeometryType.esriGeometryPolyline, "等高線");
                    // Cntr is registered as a polyline but carries the same type and alti pair as
                    // the point tag ElevPt above.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // DEM
                    l_config = new XMLConfig("DEM", esriGeometryType.esriGeometryPolygon, "DEM");
                    // DEM and DGHM are registered only for FGD. Both are polygons with a string
                    // type column and a string mesh column.
                    l_config.Add(new FieldConfig("type", "DEM種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("mesh", "メッシュ番号", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // DGHM
                    l_config = new XMLConfig("DGHM", esriGeometryType.esriGeometryPolygon, "DGHM");
                    // Same layout as DEM above. Only the alias of the type column and the tag name
                    // differ.
                    l_config.Add(new FieldConfig("type", "DGHM種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("mesh", "メッシュ番号", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // AdmBdry
                    l_config = new XMLConfig("AdmBdry", esriGeometryType.esriGeometryPolyline, "行政区画線");
                    // AdmBdry is a polyline with a single string type column in FGD, DKGD and
                    // KKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // CommBdry
                    l_config = new XMLConfig("CommBdry", esriGeometryType.esriGeometryPolyline, "町字界線");
                    // CommBdry is registered only for FGD, with the same single type column as
                    // AdmBdry.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // AdmPt
                    l_config = new XMLConfig("AdmPt", esriGeometryType.esriGeometryPoint, "行政区画代表点");
                    // admCode is a string column here and in CommPt and AdmArea below. The DKGNI
                    // configs NRPt, NNFPt and PFPt declare admCode as an integer instead.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("admCode", "行政ｺｰﾄﾞ", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("admArea", "行政区画", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // CommPt
                    l_config = new XMLConfig("CommPt", esriGeometryType.esriGeometryPoint, "町字の代表点");
                    // Same four columns as AdmPt above. Only the geometry's alias string and the
                    // admCode alias text differ.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("admArea", "行政区画", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // AdmArea
                    l_config = new XMLConfig("AdmArea", esriGeometryType.esriGeometryPolygon, "行政区画");
                    // The FGD AdmArea polygon carries type, name, admCode and repPt. The DKGD
                    // AdmArea polygon carries only name and kana.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeString, 50));
                    // repPt is a string column here. The DKGD and KKGD Anno configs declare a
                    // repPt column as an integer.
                    l_config.Add(new FieldConfig("repPt", "代表点", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // SBBdry
                    l_config = new XMLConfig("SBBdry", esriGeometryType.esriGeometryPolyline, "街区線");

                    // SBBdry gets no FieldConfig, both here and in the DKGD block, so its config
                    // carries only the tag name, polyline geometry and alias.
                    m_colManager[type].Add(l_config);

                    // SBAPt
                    l_config = new XMLConfig("SBAPt", esriGeometryType.esriGeometryPoint, "街区の代表点");
                    // SBAPt has the same single sbNo string column in FGD and DKGD.
                    l_config.Add(new FieldConfig("sbNo", "街区符号", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // SBArea
                    l_config = new XMLConfig("SBArea", esriGeometryType.esriGeometryPolygon, "街区域");
                    // SBArea has the same type and sbNo columns in FGD and DKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("sbNo", "街区符号", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // Cstline
                    l_config = new XMLConfig("Cstline", esriGeometryType.esriGeometryPolyline, "海岸線");
                    // Cstline has the same type and name columns in all three blocks that register
                    // it.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // WL
                    l_config = new XMLConfig("WL", esriGeometryType.esriGeometryPolyline, "水涯線");
                    // WL mirrors Cstline: a polyline with type and name in FGD, DKGD and KKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // WA
                    l_config = new XMLConfig("WA", esriGeometryType.esriGeometryPolygon, "水域");
                    // WA is a polygon with type and name, identical across FGD, DKGD and KKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // WStrL
                    l_config = new XMLConfig("WStrL", esriGeometryType.esriGeometryPolyline, "水部構造物線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // WStrL is a polyline yet gets a surfA column here. The DKGD and KKGD WStrL
                    // configs replace surfA with a managing-body column.
                    l_config.Add(new FieldConfig("surfA", "面形状", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // WStrA
                    l_config = new XMLConfig("WStrA", esriGeometryType.esriGeometryPolygon, "水部構造物面");
                    // WStrA is registered only for FGD, as a polygon with type and name.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // RvrMgtBdry
                    l_config = new XMLConfig("RvrMgtBdry", esriGeometryType.esriGeometryPolyline, "河川区域界線");
                    // RvrMgtBdry is registered only for FGD and has a single name column.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // LeveeEdge
                    l_config = new XMLConfig("LeveeEdge", esriGeometryType.esriGeometryPolyline, "河川堤防表肩法線");
                    // LeveeEdge is registered only for FGD, as a polyline with a type column.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // BldL
                    l_config = new XMLConfig("BldL", esriGeometryType.esriGeometryPolyline, "建築物の外周線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // FGD BldL carries surfA. The DKGD BldL config carries drwOrder and uplayBlg
                    // instead.
                    l_config.Add(new FieldConfig("surfA", "面形状", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // BldA
                    l_config = new XMLConfig("BldA", esriGeometryType.esriGeometryPolygon, "建築物");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // compL exists only in this FGD BldA config. DKGD BldA has drwOrder and
                    // uplayBlg, and KKGD BldA has no columns.
                    l_config.Add(new FieldConfig("compL", "構成線", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // RdEdg
                    l_config = new XMLConfig("RdEdg", esriGeometryType.esriGeometryPolyline, "道路縁");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // The FGD road configs name this column admOffice. The DKGD road configs use
                    // admOfcRd for the same alias text.
                    l_config.Add(new FieldConfig("admOffice", "管理主体", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // RdCompt
                    l_config = new XMLConfig("RdCompt", esriGeometryType.esriGeometryPolyline, "道路構成線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // Same three columns as RdEdg above: type, name and admOffice.
                    l_config.Add(new FieldConfig("admOffice", "管理主体", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // RdASL
                    l_config = new XMLConfig("RdASL", esriGeometryType.esriGeometryPolyline, "道路域分割線");

                    // RdASL gets no FieldConfig and is registered only for FGD.
                    m_colManager[type].Add(l_config);

                    // RdArea
                    l_config = new XMLConfig("RdArea", esriGeometryType.esriGeometryPolygon, "道路域");
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // RdArea has no type column, only name and admOffice.
                    l_config.Add(new FieldConfig("admOffice", "管理主体", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // RdSgmtA
                    l_config = new XMLConfig("RdSgmtA", esriGeometryType.esriGeometryPolygon, "道路区分面");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // RdSgmtA repeats the RdEdg column set on a polygon geometry.
                    l_config.Add(new FieldConfig("admOffice", "管理主体", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);
                    
                    // RdMgtBdry
                    l_config = new XMLConfig("RdMgtBdry", esriGeometryType.esriGeometryPolyline, "道路区域界線");
                    // RdMgtBdry has a single name column in both FGD and DKGD.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // RailCL
                    l_config = new XMLConfig("RailCL", esriGeometryType.esriGeometryPolyline, "軌道の中心線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // FGD RailCL shares its alias string with the DKGD RailTrCL config. The DKGD
                    // and KKGD RailCL configs use a different alias and more columns.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                }

                // DKGD
                if (type == DATA_TYPE.DKGD)
                {
                    // Feature
                    l_config = new XMLConfig("Feature", esriGeometryType.esriGeometryPoint, "電子国土基本図地図情報地物");
                    // The DKGD Feature config has exactly the same eight columns, in the same
                    // order, as the KKGD Feature config further down.
                    l_config.Add(new FieldConfig("rID", "レコードID", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("lfSpanFr", "整備データ登録日", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("lfSpanTo", "整備データ削除日", esriFieldType.esriFieldTypeString, 10));
                    // tmpFlg is an integer column. ftCode and admCode in this Feature config are
                    // strings built with 10.
                    l_config.Add(new FieldConfig("tmpFlg", "暫定フラグ", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("orgGILvl", "出典地理情報レベル", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("ftCode", "地物種別コード", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("devDate", "整備完了日", esriFieldType.esriFieldTypeString, 10));

                    // Like the FGD one, this Feature config is registered with a point geometry.
                    m_colManager[type].Add(l_config);

                    // Anno
                    l_config = new XMLConfig("Anno", esriGeometryType.esriGeometryPoint, "注記");
                    // DKGD Anno carries noChar and charG. KKGD Anno instead has annoChar, dspPos,
                    // RepL, RepB and charNo, so the annotation columns differ by data type.
                    l_config.Add(new FieldConfig("annoCtg", "注記分類", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("knj", "漢字", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("kana", "読み", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("arrng", "字列", esriFieldType.esriFieldTypeInteger, 10));
                    // arrngAgl is the only double column in DKGD Anno, built with the pair 10 and
                    // 4.
                    l_config.Add(new FieldConfig("arrngAgl", "配置角度", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("repPt", "代表点表示", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("gaiji", "外字フラグ", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("noChar", "総文字数", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("charG", "文字グループ", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);


                    // AdmArea
                    l_config = new XMLConfig("AdmArea", esriGeometryType.esriGeometryPolygon, "行政区画");
                    // DKGD AdmArea has only name and kana, with no type or admCode column.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("kana", "読み", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // AdmBdry
                    l_config = new XMLConfig("AdmBdry", esriGeometryType.esriGeometryPolyline, "行政区画界線");
                    // Same single type column as the FGD and KKGD AdmBdry configs.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // AdmPt
                    l_config = new XMLConfig("AdmPt", esriGeometryType.esriGeometryPoint, "行政区画代表点");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("kana", "読み", esriFieldType.esriFieldTypeString, 255));
                    // vis is an integer here, while FGD Feature declares vis as a string.
                    l_config.Add(new FieldConfig("vis", "表示区分", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // SBArea
                    l_config = new XMLConfig("SBArea", esriGeometryType.esriGeometryPolygon, "街区域");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // Same columns as the FGD SBArea config.
                    l_config.Add(new FieldConfig("sbNo", "街区符号", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // SBBdry
                    l_config = new XMLConfig("SBBdry", esriGeometryType.esriGeometryPolyline, "街区線");

                    // No columns, as in the FGD SBBdry config.
                    m_colManager[type].Add(l_config);

                    // SBAPt
                    l_config = new XMLConfig("SBAPt", esriGeometryType.esriGeometryPoint, "街区の代表点");
                    // Single sbNo column, as in FGD.
                    l_config.Add(new FieldConfig("sbNo", "街区符号", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);


                    // RdEdg
                    l_config = new XMLConfig("RdEdg", esriGeometryType.esriGeometryPolyline, "道路縁");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // DKGD RdEdg adds state, drwOrder, orgMapSc and vis to the FGD set, and names
                    // the managing-body column admOfcRd.
                    l_config.Add(new FieldConfig("state", "道路状態", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("admOfcRd", "道路管理主体", esriFieldType.esriFieldTypeString, 50));
                    // drwOrder and orgMapSc are integer columns built with 10.
                    l_config.Add(new FieldConfig("drwOrder", "描画順", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("orgMapSc", "基図縮尺", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("vis", "表示区分", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // RdCompt
                    l_config = new XMLConfig("RdCompt", esriGeometryType.esriGeometryPolyline, "道路構成線");
                    // DKGD RdCompt keeps type and name, uses admOfcRd and adds an integer vis
                    // column.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("admOfcRd", "道路管理主体", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("vis", "表示区分", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // RdMgtBdry
                    l_config = new XMLConfig("RdMgtBdry", esriGeometryType.esriGeometryPolyline, "道路区域界線");
                    // Single name column, as in the FGD RdMgtBdry config.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);


                    // RdCL
                    l_config = new XMLConfig("RdCL", esriGeometryType.esriGeometryPolyline, "道路中心線");
                    // DKGD RdCL declares fifteen columns. The KKGD RdCL config declares ten,
                    // dropping comName, admOfcRd, Width, sectID, medSect and repLtdLvl and adding
                    // Dplace.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("rdCtg", "道路分類", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("state", "道路状態", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("lvOrder", "階層順", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("comName", "通称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("admOfcRd", "道路管理主体", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("rnkWidth", "幅員区分", esriFieldType.esriFieldTypeString, 50));
                    // Width and medSect are the only double columns in RdCL, each built with 10
                    // and 4. tollSect next to them is a string.
                    l_config.Add(new FieldConfig("Width", "実幅員", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("sectID", "区間ID", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("tollSect", "有料区分", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("medSect", "分離帯区分", esriFieldType.esriFieldTypeDouble, 10, 4));
                    // motorway and repLtdLvl are integer columns. KKGD RdCL keeps motorway as an
                    // integer but gives it a different alias string.
                    l_config.Add(new FieldConfig("motorway", "自動車専用道路", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("repLtdLvl", "表示限界地図情報レベル", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("rtCode", "路線コード", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // RailTrCL
                    l_config = new XMLConfig("RailTrCL", esriGeometryType.esriGeometryPolyline, "軌道の中心線");
                    // RailTrCL is registered only for DKGD. It carries railState, drwOrder,
                    // admOfcRT, vis and rtCode besides type and name.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("railState", "鉄道状態", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("drwOrder", "描画順", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("admOfcRT", "軌道管理主体", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("vis", "表示区分", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("rtCode", "路線コード", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // TrfSbl
                    l_config = new XMLConfig("TrfSbl", esriGeometryType.esriGeometryPoint, "交通施設記号");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // nRNo is an integer column here. KKGD TrfSbl declares nRNo as a string.
                    l_config.Add(new FieldConfig("nRNo", "国道番号", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // TrfTnnlEnt
                    l_config = new XMLConfig("TrfTnnlEnt", esriGeometryType.esriGeometryPolyline, "交通トンネル口");

                    // TrfTnnlEnt is a polyline with no columns, registered only for DKGD.
                    m_colManager[type].Add(l_config);


                    // TrfStrct
                    l_config = new XMLConfig("TrfStrct", esriGeometryType.esriGeometryPolygon, "交通構造物");
                    // TrfStrct is a polygon with type and an integer drwOrder, registered only for
                    // DKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("drwOrder", "描画順", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);


                    // BldA
                    l_config = new XMLConfig("BldA", esriGeometryType.esriGeometryPolygon, "建築物");
                    // DKGD BldA and BldL below get the same four columns: type, drwOrder, name and
                    // uplayBlg.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("drwOrder", "描画順", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // uplayBlg is an integer column, built with 10 like the other integer columns.
                    l_config.Add(new FieldConfig("uplayBlg", "上部建物フラグ", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // BldL
                    l_config = new XMLConfig("BldL", esriGeometryType.esriGeometryPolyline, "建築物の外周線");
                    // Same column list as DKGD BldA above, on a polyline geometry.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("drwOrder", "描画順", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("uplayBlg", "上部建物フラグ", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // BldSbl
                    l_config = new XMLConfig("BldSbl", esriGeometryType.esriGeometryPoint, "建物等記号");
                    // BldSbl has type and name in both DKGD and KKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // StrctSbl
                    l_config = new XMLConfig("StrctSbl", esriGeometryType.esriGeometryPoint, "構造物記号");
                    // DKGD StrctSbl has type and name. KKGD StrctSbl keeps only name.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // StrctLine
                    l_config = new XMLConfig("StrctLine", esriGeometryType.esriGeometryPolyline, "構造物線");
                    // StrctLine is registered only for DKGD, with one type column.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // StrctArea
                    l_config = new XMLConfig("StrctArea", esriGeometryType.esriGeometryPolygon, "構造物面");
                    // StrctArea has one type column in both DKGD and KKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // WA
                    l_config = new XMLConfig("WA", esriGeometryType.esriGeometryPolygon, "水域");
                    // Same type and name columns as the FGD and KKGD WA configs.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // Cstline
                    l_config = new XMLConfig("Cstline", esriGeometryType.esriGeometryPolyline, "海岸線");
                    // Cstline and WL below repeat the FGD column pair type and name.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // WL
                    l_config = new XMLConfig("WL", esriGeometryType.esriGeometryPolyline, "水涯線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // RvrCL
                    l_config = new XMLConfig("RvrCL", esriGeometryType.esriGeometryPolyline, "河川中心線");
                    // RvrCL has the same five columns in DKGD and KKGD, ending with rivCode.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("rivCtg", "河川分類", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("admOfcRiv", "河川管理主体", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("rivCode", "河川コード", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // WStrL
                    l_config = new XMLConfig("WStrL", esriGeometryType.esriGeometryPolyline, "水部構造物線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // The DKGD WStrL managing-body column is admOfcRiv. KKGD WStrL uses
                    // admOfcWStr, so the column name depends on data type.
                    l_config.Add(new FieldConfig("admOfcRiv", "河川管理主体", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // WfArea
                    l_config = new XMLConfig("WfArea", esriGeometryType.esriGeometryPoint, "滝");

                    // WfArea is a point config with no columns in both DKGD and KKGD.
                    m_colManager[type].Add(l_config);

                    // WRltLine
                    l_config = new XMLConfig("WRltLine", esriGeometryType.esriGeometryPolyline, "水部表記線");
                    // DKGD WRltLine has a type column. The KKGD WRltLine config has none.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // SpcfArea
                    l_config = new XMLConfig("SpcfArea", esriGeometryType.esriGeometryPolyline, "特定地区界");

                    // SpcfArea is a polyline with no columns in both DKGD and KKGD.
                    m_colManager[type].Add(l_config);

                    // Park
                    l_config = new XMLConfig("Park", esriGeometryType.esriGeometryPolygon, "公園");
                    // Park is registered only for DKGD, as a polygon with name and admOfcPk.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("admOfcPk", "公園管理主体", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // LUSbl
                    l_config = new XMLConfig("LUSbl", esriGeometryType.esriGeometryPoint, "土地利用記号");
                    // LUSbl has a single type column in DKGD and KKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // GCP
                    l_config = new XMLConfig("GCP", esriGeometryType.esriGeometryPoint, "測量の基準点");
                    // DKGD GCP declares eleven columns. Compared with KKGD's nine, it adds altiAcc
                    // and ellpsdHgt at the end.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("advNo", "助言番号", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("orgName", "計画期間名", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("gcpClass", "等級種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("gcpCode", "基準点コード", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("gcpName", "点名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("B", "緯度", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("L", "経度", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("altiAcc", "標高値有効小数桁", esriFieldType.esriFieldTypeInteger, 10));
                    // ellpsdHgt is a double column present only in this DKGD GCP config.
                    l_config.Add(new FieldConfig("ellpsdHgt", "楕円体高", esriFieldType.esriFieldTypeDouble, 10, 4));
                 
                    m_colManager[type].Add(l_config);

                    // ElevPt
                    l_config = new XMLConfig("ElevPt", esriGeometryType.esriGeometryPoint, "標高点");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // Same ElevPt pair, type and alti, as in FGD and KKGD.
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // Cntr
                    l_config = new XMLConfig("Cntr", esriGeometryType.esriGeometryPolyline, "等高線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // Same Cntr pair, type and alti, as in FGD and KKGD.
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // Isbt
                    l_config = new XMLConfig("Isbt", esriGeometryType.esriGeometryPolyline, "等深線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // Isbt uses depth as its double column instead of alti, in both DKGD and KKGD.
                    l_config.Add(new FieldConfig("depth", "水深値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // TpgphArea
                    l_config = new XMLConfig("TpgphArea", esriGeometryType.esriGeometryPolygon, "地形表記面");
                    // TpgphArea and TpgphLine each have one type column in DKGD and KKGD.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // TpgphLine
                    l_config = new XMLConfig("TpgphLine", esriGeometryType.esriGeometryPolyline, "地形表記線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // TpgphSbl
                    l_config = new XMLConfig("TpgphSbl", esriGeometryType.esriGeometryPoint, "地形記号");
                    // DKGD TpgphSbl has a type column. The KKGD TpgphSbl config has none.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // WAltiWDpth
                    l_config = new XMLConfig("WAltiWDpth", esriGeometryType.esriGeometryPoint, "水面標高_水深");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // altiDpth is a double column built with 10 and 4, in a tag registered only
                    // for DKGD.
                    l_config.Add(new FieldConfig("altiDpth", "標高値水深値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // PwrPlnt
                    l_config = new XMLConfig("PwrPlnt", esriGeometryType.esriGeometryPoint, "発電所等");
                    // PwrPlnt is a point config with a single name column, registered only for
                    // DKGD.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // VegeClassP
                    l_config = new XMLConfig("VegeClassP", esriGeometryType.esriGeometryPoint, "植生界");

                    // VegeClassP is a point config with no columns, and it shares its alias string
                    // with the polyline tag VegeClassL below.
                    m_colManager[type].Add(l_config);

                    // RTwr
                    l_config = new XMLConfig("RTwr", esriGeometryType.esriGeometryPoint, "電波塔");

                    // RTwr is a point config with no columns, registered only for DKGD.
                    m_colManager[type].Add(l_config);

                    // Monument
                    l_config = new XMLConfig("Monument", esriGeometryType.esriGeometryPoint, "記念碑");
                    // Monument has a single name column, registered only for DKGD.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // RailCL
                    l_config = new XMLConfig("RailCL", esriGeometryType.esriGeometryPolyline, "鉄道中心線");
                    // DKGD RailCL carries rtCode. KKGD RailCL drops rtCode and adds the integer
                    // columns opeState and Dplace.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("snglDbl", "単複", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("railState", "鉄道状態", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("lvOrder", "階層順", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("staCode", "駅コード", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("rtCode", "路線コード", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);


                    // PwrTrnsmL
                    l_config = new XMLConfig("PwrTrnsmL", esriGeometryType.esriGeometryPolyline, "送電線");

                    // PwrTrnsmL, VegeClassL and WoodRes below are registered with no columns.
                    m_colManager[type].Add(l_config);

                    // VegeClassL
                    l_config = new XMLConfig("VegeClassL", esriGeometryType.esriGeometryPolyline, "植生界");

                    m_colManager[type].Add(l_config);

                    // WoodRes
                    l_config = new XMLConfig("WoodRes", esriGeometryType.esriGeometryPolygon, "樹木に囲まれた居住地");

                    // WoodRes is the only polygon among these column-free DKGD configs.
                    m_colManager[type].Add(l_config);


                    // VLine
                    l_config = new XMLConfig("VLine", esriGeometryType.esriGeometryPolyline, "補助線");
                    // DKGD VLine has rltFtrType and an integer drwOrder. KKGD VLine keeps only
                    // rltFtrType.
                    l_config.Add(new FieldConfig("rltFtrType", "対象種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("drwOrder", "描画順", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);
                }

                // 電子国土基本図（地名情報）
                if (type == DATA_TYPE.DKGNI)
                {
                    // Feature
                    l_config = new XMLConfig("Feature", esriGeometryType.esriGeometryPoint, "電子国土基本図地名情報地物");
                    // The DKGNI Feature config adds giid after rID and has five columns in all,
                    // fewer than the DKGD and KKGD Feature configs.
                    l_config.Add(new FieldConfig("rID", "レコードID", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("giid", "地理識別子", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("lfSpanFr", "整備データ登録日", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("lfSpanTo", "整備データ削除日", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("orgGILvl", "出典地理情報レベル", esriFieldType.esriFieldTypeString, 10));

                    m_colManager[type].Add(l_config);

                    // NRPt
                    l_config = new XMLConfig("NRPt", esriGeometryType.esriGeometryPoint, "居住地名");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    // admCode is an integer column in all three DKGNI configs that carry it,
                    // unlike the string admCode in FGD, DKGD and KKGD.
                    l_config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("preName", "都道府県名称", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("citName", "市区町村名称", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("preN_kana", "都道府県名称のよみ", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("citN_kana", "市区町村名称のよみ", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("kana", "名称のよみ", esriFieldType.esriFieldTypeString, 255));
                    // tobichiFlg and gaijiFlg are string columns here, while the Anno configs
                    // declare gaiji as an integer.
                    l_config.Add(new FieldConfig("tobichiFlg", "飛地フラグ", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("gaijiFlg", "外字フラグ", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // NNFPt
                    l_config = new XMLConfig("NNFPt", esriGeometryType.esriGeometryPoint, "自然地名");
                    // NNFPt repeats the NRPt location columns and adds rj, Aname, Akana and Arj,
                    // all strings built with 255.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("preName", "都道府県名称", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("citName", "市区町村名称", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("kana", "名称のよみ", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("rj", "名称のローマ字", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("Aname", "別称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("Akana", "別称のよみ", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("Arj", "別称のローマ字", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("gaijiFlg", "外字フラグ", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // PFPt
                    l_config = new XMLConfig("PFPt", esriGeometryType.esriGeometryPoint, "公共施設");
                    // PFPt has four columns, with pfName and Address as strings built with 255.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("pfName", "施設名", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("Address", "住所", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // CSPt
                    l_config = new XMLConfig("CSPt", esriGeometryType.esriGeometryPoint, "信号交差点");
                    // CSPt has no type column. conDate is a string built with 10, like the date
                    // columns lfSpanFr and lfSpanTo.
                    l_config.Add(new FieldConfig("csCode", "信号交差点コード", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("ptName", "地点名", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("conDate", "確認日", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("drmCode", "対応コード", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);
                }

                // KKGD
                if (type == DATA_TYPE.KKGD)
                {
                    // Feature
                    l_config = new XMLConfig("Feature", esriGeometryType.esriGeometryPoint, "電子国土基本図地図情報地物");
                    // Identical to the DKGD Feature config, column for column, including alias
                    // strings and numbers.
                    l_config.Add(new FieldConfig("rID", "レコードID", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("lfSpanFr", "整備データ登録日", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("lfSpanTo", "整備データ削除日", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("tmpFlg", "暫定フラグ", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("orgGILvl", "出典地理情報レベル", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("ftCode", "地物種別コード", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeString, 10));
                    l_config.Add(new FieldConfig("devDate", "整備完了日", esriFieldType.esriFieldTypeString, 10));

                    m_colManager[type].Add(l_config);


                    // AdmBdry
                    l_config = new XMLConfig("AdmBdry", esriGeometryType.esriGeometryPolyline, "行政区画界線");
                    // Same single type column as the other AdmBdry configs.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);


                    // RdCL
                    l_config = new XMLConfig("RdCL", esriGeometryType.esriGeometryPolyline, "道路中心線");
                    // KKGD RdCL declares ten columns and, unlike DKGD RdCL, ends with the integer
                    // column Dplace.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("rdCtg", "道路分類", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("state", "道路状態", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("lvOrder", "階層順", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("rnkWidth", "幅員区分", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("tollSect", "有料区分", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("motorway", "高速道路", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("rtCode", "路線コード", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("Dplace", "転位", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // RailCL
                    l_config = new XMLConfig("RailCL", esriGeometryType.esriGeometryPolyline, "鉄道中心線");
                    // KKGD RailCL adds opeState and Dplace and has no rtCode column.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("snglDbl", "単複", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("railState", "鉄道状態", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("opeState", "営業状態", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("lvOrder", "階層順", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("staCode", "駅コード", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("Dplace", "転位", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);


                    // TrfSbl
                    l_config = new XMLConfig("TrfSbl", esriGeometryType.esriGeometryPoint, "交通施設記号");
                    // In KKGD TrfSbl, nRNo and uRNo are strings built with 50, and a name column
                    // is added.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("nRNo", "国道番号", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("uRNo", "都市高速道路番号", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);


                    // BldA
                    l_config = new XMLConfig("BldA", esriGeometryType.esriGeometryPolygon, "建築物");

                    // KKGD BldA is a polygon with no columns, unlike the FGD and DKGD BldA
                    // configs.
                    m_colManager[type].Add(l_config);


                    // BldSbl
                    l_config = new XMLConfig("BldSbl", esriGeometryType.esriGeometryPoint, "建物等記号");
                    // Same type and name columns as DKGD BldSbl.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // StrctSbl
                    l_config = new XMLConfig("StrctSbl", esriGeometryType.esriGeometryPoint, "構造物記号");
                    // KKGD StrctSbl has only a name column.
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // StrctArea
                    l_config = new XMLConfig("StrctArea", esriGeometryType.esriGeometryPolygon, "構造物面");
                    // Same single type column as DKGD StrctArea.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // WA
                    l_config = new XMLConfig("WA", esriGeometryType.esriGeometryPolygon, "水域");
                    // WA, Cstline and WL below repeat the type and name pair used in the other
                    // data types.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // Cstline
                    l_config = new XMLConfig("Cstline", esriGeometryType.esriGeometryPolyline, "海岸線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // WL
                    l_config = new XMLConfig("WL", esriGeometryType.esriGeometryPolyline, "水涯線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));

                    m_colManager[type].Add(l_config);

                    // RvrCL
                    l_config = new XMLConfig("RvrCL", esriGeometryType.esriGeometryPolyline, "河川中心線");
                    // Same five columns as DKGD RvrCL.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("rivCtg", "河川分類", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("admOfcRiv", "河川管理主体", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("rivCode", "河川コード", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // WStrL
                    l_config = new XMLConfig("WStrL", esriGeometryType.esriGeometryPolyline, "水部構造物線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                    // KKGD WStrL names its managing-body column admOfcWStr, while DKGD uses
                    // admOfcRiv.
                    l_config.Add(new FieldConfig("admOfcWStr", "水部構造物管理主体", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // WfArea
                    l_config = new XMLConfig("WfArea", esriGeometryType.esriGeometryPoint, "滝");

                    // WfArea, WRltLine and SpcfArea below are registered with no columns in KKGD.
                    m_colManager[type].Add(l_config);

                    // WRltLine
                    l_config = new XMLConfig("WRltLine", esriGeometryType.esriGeometryPolyline, "水部表記線");

                    m_colManager[type].Add(l_config);

                    // SpcfArea
                    l_config = new XMLConfig("SpcfArea", esriGeometryType.esriGeometryPolyline, "特定地区界");

                    m_colManager[type].Add(l_config);


                    // LUSbl
                    l_config = new XMLConfig("LUSbl", esriGeometryType.esriGeometryPoint, "土地利用記号");
                    // Same single type column as DKGD LUSbl.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // GCP
                    l_config = new XMLConfig("GCP", esriGeometryType.esriGeometryPoint, "測量の基準点");
                    // KKGD GCP declares nine columns, ending at alti, with no altiAcc or
                    // ellpsdHgt.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("advNo", "助言番号", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("orgName", "計画期間名", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("gcpClass", "等級種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("gcpCode", "基準点コード", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("gcpName", "点名称", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("B", "緯度", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("L", "経度", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));
                    m_colManager[type].Add(l_config);

                    // ElevPt
                    l_config = new XMLConfig("ElevPt", esriGeometryType.esriGeometryPoint, "標高点");
                    // ElevPt, Cntr and Isbt below repeat the DKGD column sets.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // Cntr
                    l_config = new XMLConfig("Cntr", esriGeometryType.esriGeometryPolyline, "等高線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // Isbt
                    l_config = new XMLConfig("Isbt", esriGeometryType.esriGeometryPolyline, "等深線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("depth", "水深値", esriFieldType.esriFieldTypeDouble, 10, 4));

                    m_colManager[type].Add(l_config);

                    // TpgphArea
                    l_config = new XMLConfig("TpgphArea", esriGeometryType.esriGeometryPolygon, "地形表記面");
                    // TpgphArea and TpgphLine below keep one type column each.
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // TpgphLine
                    l_config = new XMLConfig("TpgphLine", esriGeometryType.esriGeometryPolyline, "地形表記線");
                    l_config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                    // TpgphSbl
                    l_config = new XMLConfig("TpgphSbl", esriGeometryType.esriGeometryPoint, "地形記号");

                    // KKGD TpgphSbl is a point config with no columns.
                    m_colManager[type].Add(l_config);

                    // Anno
                    l_config = new XMLConfig("Anno", esriGeometryType.esriGeometryPoint, "注記");
                    // KKGD Anno carries twelve columns, including annoChar, dspPos, RepL, RepB and
                    // charNo, which are not in DKGD Anno.
                    l_config.Add(new FieldConfig("annoCtg", "注記分類", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("annoChar", "注記文字列", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("knj", "漢字", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("kana", "読み", esriFieldType.esriFieldTypeString, 255));
                    l_config.Add(new FieldConfig("arrng", "字列", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("arrngAgl", "配置角度", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("dspPos", "表示位置", esriFieldType.esriFieldTypeString, 50));
                    l_config.Add(new FieldConfig("repPt", "代表点表示", esriFieldType.esriFieldTypeInteger, 10));
                    l_config.Add(new FieldConfig("gaiji", "外字フラグ", esriFieldType.esriFieldTypeInteger, 10));
                    // RepL and RepB are double columns built with 10 and 4, like arrngAgl above
                    // them.
                    l_config.Add(new FieldConfig("RepL", "注記代表点経度座標", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("RepB", "注記代表点緯度座標", esriFieldType.esriFieldTypeDouble, 10, 4));
                    l_config.Add(new FieldConfig("charNo", "文字番号", esriFieldType.esriFieldTypeInteger, 10));

                    m_colManager[type].Add(l_config);

                    // VLine
                    l_config = new XMLConfig("VLine", esriGeometryType.esriGeometryPolyline, "補助線");
                    // KKGD VLine keeps only rltFtrType, without the drwOrder column of DKGD VLine.
                    l_config.Add(new FieldConfig("rltFtrType", "対象種別", esriFieldType.esriFieldTypeString, 50));

                    m_colManager[type].Add(l_config);

                }
            }
            catch (Exception e)
            {
                // Only the message is written, and configs added before the failure stay
                // registered in the manager.
                Debug.WriteLine(e.Message);
            }
        }

        // 指定したタグ名称に埋め込まれたXMLファイルを辞書に貯める
        public bool setInputFile(string pInputFile, string pTagName, string pFileId, string pGeoCoord)
        {
            // Uses the dictionary of m_currentType, so currentDataType must be set first. Stores
            // the entry under data type, then tag name, then file ID. Returns true only when the
            // ID is new for that tag. A repeated ID returns false and keeps the first stored
            // value. Any exception, such as a null tag name or file ID rejected by
            // OrderedDictionary, is written to debug output and also returns false.
            try
            {
                OrderedDictionary l_fileDic = null;

                // Creates the tag's inner dictionary the first time a tag name is seen, so the
                // lookup below finds an entry.
                if (!m_colInputFile[m_currentType].Contains(pTagName))
                {
                    l_fileDic = new OrderedDictionary();
                    m_colInputFile[m_currentType].Add(pTagName, l_fileDic);
                }

                // The stored value is the OrderedDictionary added just above or by an earlier call
                // with the same tag.
                l_fileDic = m_colInputFile[m_currentType][pTagName] as OrderedDictionary;

                // The duplicate check is per tag. The same file ID under two different tag names
                // is accepted twice and counted twice.
                if (!l_fileDic.Contains(pFileId))
                {
                    // Joins path and coordinate text with one comma. For example, input "a.xml"
                    // with coordinate text "G" is stored as "a.xml,G". The indexer adds a new key
                    // here because Contains just returned false.
                    l_fileDic[pFileId] = pInputFile  + "," + pGeoCoord;
                    // Counted only on insertion. Two calls with the same tag and ID raise the
                    // count by one, and the second call returns false.
                    m_inFileCnt++;
                }
                else
                {
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                Debug.WriteLine(e.Message);
                return false;
            }
        }

        #region "プロパティー"
        /// <summary>
        /// Switches the active data type, which InputFile, manager and setInputFile all follow.
        /// Nothing checks the value, so for a value with no entry from the constructor, the two
        /// getters throw KeyNotFoundException and setInputFile returns false.
        /// </summary>
        public DATA_TYPE currentDataType
        {
            get { return this.m_currentType; }
            set { this.m_currentType = value; }
        }

        public bool outType1Layer
        {
            get { return m_outType1Layer; }
            set { m_outType1Layer = value; }
        }

        /// <summary>
        /// Returns the current type's per-tag dictionary itself, not a copy, so changes made
        /// through it are seen by setInputFile. Keys are tag names, and values are inner
        /// OrderedDictionary objects keyed by file ID.
        /// </summary>
        public OrderedDictionary InputFile
        {
            get { return m_colInputFile[m_currentType]; }
        }

        // Name
        public IName OutiName
        {
            // Keeps the name in serialized form rather than holding the object passed in. The
            // setter puts it in a new property set under the key NAME, persists the set into a
            // fresh memory blob stream and exports that stream to a variant in m_val.
            set
            {
                IMemoryBlobStreamVariant pBlob = new MemoryBlobStreamClass();
                IPropertySet setting = new PropertySetClass();
                setting.SetProperty("NAME", value);
                IPersistStream stream = setting as IPersistStream;
                // The 0 passed as the second argument leaves the property set's dirty flag as it
                // is after saving.
                stream.Save(pBlob as IStream, 0);
                pBlob.ExportToVariant(out m_val);
            }
            // Builds a new property set from m_val on every read, so each get returns an IName
            // loaded from the saved bytes rather than the instance given to the setter. Reading
            // before any set passes a null m_val to ImportFromVariant.
            get
            {
                IPropertySet setting = new PropertySetClass();
                IPersistStream stream = setting as IPersistStream;
                IMemoryBlobStreamVariant pBlob = new MemoryBlobStreamClass();
                pBlob.ImportFromVariant(m_val);
                stream.Load(pBlob as IStream);
                // The as cast yields null if the stored NAME property is not an IName.
                return setting.GetProperty("NAME") as IName;
            }

        }

        /// <summary>
        /// Returns the schema set that setxmlConfig built for the current type in the constructor.
        /// Changing currentDataType changes which tags and columns callers see.
        /// </summary>
        public BMapManager manager
        {
            get { return m_colManager[m_currentType]; }
        }

        /// <summary>
        /// Null until a caller assigns it, and the class only stores and returns it.
        /// </summary>
        public ITrackCancel TrackCancel
        {
            get { return this.m_trackCancel; }
            set { this.m_trackCancel = value; }
        }

        /// <summary>
        /// Null until a caller assigns it, and the class only stores and returns it.
        /// </summary>
        public IGPMessages Message
        {
            get { return this.m_message; }
            set { this.m_message = value; }
        }

    /// <summary>
    /// Read-only total of accepted input files over all data types and tags. Only setInputFile
    /// raises it, and no code here lowers it after construction.
    /// </summary>
    public int inFileCnt
    {
      get { return m_inFileCnt; }
    }

    /// <summary>
    /// Stored as a plain int with no range check.
    /// </summary>
    public int OutDataType
    {
      get { return m_outDataType; }
      set { m_outDataType = value; }
    }

    /// <summary>
    /// Stored as given, with no check on the path text.
    /// </summary>
    public string OutPath
    {
      get { return m_outPath; }
      set { m_outPath = value; }
    }
    #endregion
  }
}

/*
 * Imports one DM file into a geodatabase workspace. Execute opens the workspace that OutType
 * selects. ReadDM walks the file record by record and sends each record kind to AddFeature,
 * AddGrid or AddTin. Pending inserts, the TIN and optional layer files are then saved before Reset
 * closes everything. GetFC opens or creates one feature class and one buffered insert cursor per
 * record kind on first use, cached in m_colFC and m_colCursor for the current file only.
 * m_lstCreated, m_lstLyr and m_lngGridCnt are cleared only when First is true, so later files of a
 * run append to the data the first file created instead of replacing it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace OBVOZO.ArcGIS.DMImporter
{
    /// <summary>
    /// DM 取込ストラテジ
    /// <para>1 ファイルの DM を読み、要素の種類ごとのフィーチャクラス (データセット OutDS の中の OutDS_M, OutDS_E1 … OutDS_E7)、
    /// グリッド (ラスタ OutDS_G1 …)、三角網 (TIN OutDS_T) に書き込む</para>
    /// </summary>
    internal class DMImporter : IStrategyImporter
    {
        #region Field

        /// <summary>フィーチャクラスにする記録の種類 (グループ レイヤの表示順)</summary>
        private static readonly string[] s_strTypes = { "E7", "E6", "E5", "E4", "E3", "E2", "E1", "M" };

        /// <summary>
        /// Helper through which every workspace, dataset, feature class, raster and TIN operation
        /// in this class goes.
        /// </summary>
        private clsGDB m_pGDB = new clsGDB();
        private clsAoLayer m_pLayer = new clsAoLayer();
        private clsAoNumeric m_pNum = new clsAoNumeric();
        /// <summary>
        /// Reader for the file being imported; ReadDM creates it and Reset releases it, and
        /// AddFeature takes the map-sheet id of the last read M record from it.
        /// </summary>
        private clsDM m_pDM = null;
        /// <summary>
        /// Opened at the start of each Execute and closed and released by Reset.
        /// </summary>
        private IWorkspace2 m_pWS = null;
        /// <summary>
        /// Feature dataset named OutDS; GetFC opens or creates it the first time a new feature
        /// class is needed, and Reset clears it.
        /// </summary>
        private IFeatureDataset m_pFD = null;

        private OutTypeEnum m_OutType = OutTypeEnum.OUT_FGDB;
        private string m_strInFile = "";
        private string m_strOutWS = "";
        private IPropertySet m_pOutWSP = null;
        private string m_strDS = "";
        private string m_strFC = "";
        /// <summary>
        /// Spatial reference given to every geometry and new dataset; Reset sets it to null, so
        /// OutPrj must be assigned again before each Execute.
        /// </summary>
        private ISpatialReference m_pSR = null;
        private string m_strInLang = "SJIS";
        /// <summary>
        /// Replaced by the M record's scale when that scale is positive, and used as the annotation
        /// reference scale when the E7 class is created.
        /// </summary>
        private double m_dblRefScale = 0;
        /// <summary>
        /// When true, data of the same name that was not created earlier in this run is deleted
        /// (feature classes, rasters) or emptied (TIN) before writing.
        /// </summary>
        private bool m_OverWrite = true;
        /// <summary>
        /// Checked before each line in ReadDM; setting it stops reading, but the records already
        /// inserted are still flushed and saved.
        /// </summary>
        private bool m_Abort = false;
        private string m_strInLayerFolder = "";
        private string m_strOutLayerFolder = "";

        /// <summary>
        /// True for the first file of a run; Execute then clears the lists of created data, so
        /// OverWrite applies again.
        /// </summary>
        private bool m_blFirst = true;
        private bool m_blKbn99 = false;
        private double m_dblMaskSize = 0;
        private IList<string> m_lstLayers3D = new List<string>();

        /// <summary>今回の取込 (先頭ファイルから) で作成したデータの名前</summary>
        private List<string> m_lstCreated = new List<string>();
        /// <summary>今回の取込で出力したレイヤ ファイル</summary>
        private List<string> m_lstLyr = new List<string>();
        /// <summary>今回の取込のグリッド数</summary>
        private long m_lngGridCnt = 0;

        /// <summary>このファイルで開いたフィーチャクラスと挿入カーソル (記録の種類ごと)</summary>
        private Dictionary<string, IFeatureClass> m_colFC = new Dictionary<string, IFeatureClass>();
        private Dictionary<string, IFeatureCursor> m_colCursor = new Dictionary<string, IFeatureCursor>();
        /// <summary>
        /// Created by the first T record of a file and saved to m_strTinPath at the end of Execute.
        /// </summary>
        private ITinEdit m_pTinEdit = null;
        private string m_strTinPath = "";

        #endregion

        #region Properties

        public OutTypeEnum OutType { get => m_OutType; set => m_OutType = value; }
        public string InFile { get => m_strInFile; set => m_strInFile = value; }
        public string OutWS { get => m_strOutWS; set => m_strOutWS = value; }
        public IPropertySet OutWSP { get => m_pOutWSP; set => m_pOutWSP = value; }
        public string OutDS { get => m_strDS; set => m_strDS = value; }
        public string OutFC { get => m_strFC; set => m_strFC = value; }
        public ISpatialReference OutPrj { get => m_pSR; set => m_pSR = value; }
        public string InLang { get => m_strInLang; set => m_strInLang = value; }
        public double RefScale { get => m_dblRefScale; set => m_dblRefScale = value; }
        public bool OverWrite { set => m_OverWrite = value; }
        public bool Abort { set => m_Abort = value; }
        public string InLayerFolder { get => m_strInLayerFolder; set => m_strInLayerFolder = value; }
        public string OutLayerFolder { get => m_strOutLayerFolder; set => m_strOutLayerFolder = value; }

        /// <summary>先頭ファイル (false: 先頭ファイルが作ったデータに追加する)</summary>
        public bool First { get => m_blFirst; set => m_blFirst = value; }

        /// <summary>図形区分 99 にシンボルを適用 (レイヤ テンプレート "種類_99.lyr" を使う)</summary>
        public bool Kbn99 { get => m_blKbn99; set => m_blKbn99 = value; }

        /// <summary>注記の縁取りサイズ</summary>
        public double MaskSize { get => m_dblMaskSize; set => m_dblMaskSize = value; }

        /// <summary>3次元で作成する記録の種類 (E1 … E6)</summary>
        public IList<string> Layers3D { get => m_lstLayers3D; set => m_lstLayers3D = value; }

        #endregion

        #region Public Methods

        /// <summary>
        /// 取込実行
        /// </summary>
        public bool Execute()
        {
            // An exception propagates without reaching Reset, so the workspace and cursors stay
            // open until Reset or Importer.Dispose is called.
            try
            {
                //出力種類からワークスペースを開く
                switch (m_OutType)
                {
                    case OutTypeEnum.OUT_GDB:
                        // OutWS is a full path; it is split into folder and database name for the
                        // lookup.
                        m_pWS = m_pGDB.FindGDB(Path.GetDirectoryName(m_strOutWS), Path.GetFileName(m_strOutWS));
                        break;
                    case OutTypeEnum.OUT_FGDB:
                        m_pWS = m_pGDB.FindFGDB(Path.GetDirectoryName(m_strOutWS), Path.GetFileName(m_strOutWS));
                        break;
                    // An empty OutWS means the connection is given as a property set (Importer's
                    // SDE overload sets OutWS to ""), otherwise OutWS is a connection file path.
                    case OutTypeEnum.OUT_SDE:
                        if (string.IsNullOrEmpty(m_strOutWS))
                            m_pWS = m_pGDB.FindSDE(m_pOutWSP);
                        else
                            m_pWS = m_pGDB.FindSDE(m_strOutWS);
                        break;
                }
                //データベースにアクセスできなければFalse
                if (m_pWS == null) return false;

                //先頭ファイルでは作成済みデータの記録を消す
                if (m_blFirst)
                {
                    // These three survive between Execute calls; clearing them here lets the first
                    // file overwrite existing data while later files append to it.
                    m_lstCreated.Clear();
                    m_lstLyr.Clear();
                    m_lngGridCnt = 0;
                }
                // Runs before any geometry or class is created, so all of them use the spatial
                // reference as adjusted here (passed by ref, so it can be replaced).
                m_pGDB.CreateXYDomain(ref m_pSR);

                //DMファイル読み込み
                ReadDM();

                //挿入内容を保存
                foreach (IFeatureCursor pCursor in m_colCursor.Values) pCursor.Flush();
                // A TIN exists only if the file held T records; it is written to disk only here.
                if (m_pTinEdit != null)
                {
                    // SaveAs takes its overwrite flag as a ref object, hence the boxed local.
                    object objTrue = true;
                    m_pTinEdit.SaveAs(m_strTinPath, ref objTrue);
                }

                //レイヤファイル作成
                if (!string.IsNullOrEmpty(m_strOutLayerFolder)) CreateLayerFiles();

                //ワークスペース閉じる & メモリ解放
                Reset();
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        /// <summary>
        /// 動作リセット
        /// </summary>
        public bool Reset()
        {
            // Cursors are released before the dataset and workspace references are dropped and the
            // workspace is closed.
            m_pSR = null;
            foreach (IFeatureCursor pCursor in m_colCursor.Values)
            {
                // Releasing the COM reference now, rather than at garbage collection, lets the
                // workspace close while this object lives on for the next file.
                if (Marshal.IsComObject(pCursor)) Marshal.ReleaseComObject(pCursor);
            }
            m_colCursor.Clear();
            m_colFC.Clear();
            m_pFD = null;
            m_pTinEdit = null;
            if (m_pDM != null)
            {
                m_pDM.Reset();
                m_pDM = null;
            }
            //ワークスペースを閉じて、解放する
            if (m_pWS != null)
            {
                // Closed through the helper first, then the COM reference itself is released.
                m_pGDB.CloseWorkspace(m_pWS);
                if (Marshal.IsComObject(m_pWS)) Marshal.ReleaseComObject(m_pWS);
                m_pWS = null;
            }
            return true;
        }

        /// <summary>
        /// 出力データ名を作る ("dm" + 図郭識別番号、記号は "_" に置き換える)
        /// </summary>
        public static string DefaultName(string strId)
        {
            // Builds the name "dm" + id and replaces, in place, each character that IsKigo flags
            // with '_'; the length never changes.
            clsString oString = new clsString();
            StringBuilder sb = new StringBuilder("dm" + strId);
            for (int i = 0; i < sb.Length; i++)
            {
                // IsKigo gets the current text and an index, so it sees replacements already made
                // at earlier positions.
                if (oString.IsKigo(sb.ToString(), i)) sb[i] = '_';
            }
            return sb.ToString();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// DMファイルを読み、記録ごとに出力する
        /// </summary>
        private void ReadDM()
        {
            // A new reader per file, using the encoding chosen by InLang.
            m_pDM = new clsDM();
            m_pDM.InLang = m_strInLang;
            m_pDM.OpenRead(m_strInFile);

            // ReadLine returns false at the end of the file; Abort is tested before each record.
            while (!m_Abort && m_pDM.ReadLine(true))
            {
                string strType = m_pDM.ReadDataType();
                int intRet = m_pDM.ReadData(strType);
                // ReadData returns 0 for a record kind it does not handle; such records are
                // reported with their text and skipped.
                if (intRet == 0)
                {
                    AddWarning("未対応のレコードです:" + m_pDM.CurrentRead);
                    continue;
                }
                // 図郭記録は値の不適切でも -1 になるため、読めた値で出力する
                if (intRet < 0 && strType != "M")
                {
                    // The warning gives the reader's line position and the raw record text.
                    AddWarning("レコードを読み込めませんでした(" + m_pDM.PosRead.ToString() + "行目):" + m_pDM.CurrentRead);
                    continue;
                }

                // Polygons for M and E1, polylines for E2 to E4, points for E5 to E7; G and T go
                // to a raster and a TIN instead.
                switch (strType)
                {
                    case "M":
                        //出力データ名が無い場合は図郭識別番号から作る
                        if (string.IsNullOrEmpty(m_strDS)) m_strDS = DefaultName(m_pDM.m_M.strId);
                        // When OutDS is empty the name comes from the first M record, so element
                        // records need that record read before them for GetFC to build their class
                        // names.
                        if (m_pDM.m_M.lngScale > 0) m_dblRefScale = m_pDM.m_M.lngScale;
                        // The map-sheet outline is always 2D, and null data tells AddFeature to
                        // write the map-sheet fields.
                        AddFeature("M", CreateShape(m_pDM.m_M.pPoly, true, false), null);
                        break;

                    case "E1":
                        // E1 areas become polygons; Z is used only when Layers3D lists the kind.
                        AddFeature(strType, CreateShape(m_pDM.m_E1.pPoly, true, Is3D(strType)), m_pDM.m_E1);
                        break;

                    case "E2":
                        // E2, E3 and E4 are all built as polylines through their listed points.
                        AddFeature(strType, CreateShape(m_pDM.m_E2.pPoly, false, Is3D(strType)), m_pDM.m_E2);
                        break;

                    case "E3":
                        AddFeature(strType, CreateShape(m_pDM.m_E3.pPoly, false, Is3D(strType)), m_pDM.m_E3);
                        break;

                    case "E4":
                        AddFeature(strType, CreateShape(m_pDM.m_E4.pPoly, false, Is3D(strType)), m_pDM.m_E4);
                        break;

                    case "E5":
                        // E5 is a single point record.
                        clsDMPoint pPnt = m_pDM.m_E5.pPnt;
                        AddFeature(strType, CreatePoint(pPnt.dblX, pPnt.dblY, pPnt.dblZ, Is3D(strType)), m_pDM.m_E5);
                        break;

                    case "E6":
                        // 方向記録は先頭の点 (図形部が無ければ要素記録の座標) に置く
                        clsDMPoly pPoly = m_pDM.m_E6.pPoly;
                        // When E6 has no shape points, the element's own coordinate is used with Z
                        // 0.
                        if (pPoly.PCnt > 0)
                            AddFeature(strType, CreatePoint(pPoly.GetX(0), pPoly.GetY(0), pPoly.GetZ(0), Is3D(strType)), m_pDM.m_E6);
                        else
                            AddFeature(strType, CreatePoint(m_pDM.m_E6.pPnt.dblX, m_pDM.m_E6.pPnt.dblY, 0, Is3D(strType)), m_pDM.m_E6);
                        break;

                    case "E7":
                        // Annotation points are always 2D, whatever Layers3D holds.
                        AddFeature(strType, CreatePoint(m_pDM.m_E7.pPnt.dblX, m_pDM.m_E7.pPnt.dblY, 0, false), m_pDM.m_E7);
                        break;

                    case "G":
                        AddGrid(m_pDM.m_G);
                        break;

                    case "T":
                        AddTin(m_pDM.m_T);
                        break;
                }
            }
            // Reached after the end of the file or an abort, but not after an exception.
            m_pDM.CloseRead();
        }

        /// <summary>
        /// 3次元で作成する種類か
        /// </summary>
        private bool Is3D(string strType)
        {
            // A null list means every kind is 2D.
            return (m_lstLayers3D != null && m_lstLayers3D.Contains(strType));
        }

        /// <summary>
        /// 点を作る (DM の X は北方向、Y は東方向なので入れ替える)
        /// </summary>
        private IPoint CreatePoint(double dblX, double dblY, double dblZ, bool blZ)
        {
            // Example: DM X 100 (north), Y 200 (east) gives the point x=200, y=100.
            IPoint pPnt = new PointClass();
            ((IZAware)pPnt).ZAware = blZ;
            pPnt.PutCoords(dblY, dblX);
            // Z is written only on a Z-aware point; otherwise dblZ is ignored.
            if (blZ) pPnt.Z = dblZ;
            pPnt.SpatialReference = m_pSR;
            return pPnt;
        }

        /// <summary>
        /// 座標列からポリゴンまたはポリラインを作る
        /// </summary>
        private IGeometry CreateShape(clsDMPoly pPoly, bool blPolygon, bool blZ)
        {
            // Passing Missing for both before and after appends each point at the end.
            object Missing = Type.Missing;
            IPointCollection pPC;
            if (blPolygon)
                pPC = (IPointCollection)new PolygonClass();
            else
                pPC = (IPointCollection)new PolylineClass();
            ((IZAware)pPC).ZAware = blZ;

            // A record with no points yields an empty geometry.
            for (int i = 0; i < pPoly.PCnt; i++)
            {
                pPC.AddPoint(CreatePoint(pPoly.GetX(i), pPoly.GetY(i), pPoly.GetZ(i), blZ), ref Missing, ref Missing);
            }

            IGeometry pGeom = (IGeometry)pPC;
            pGeom.SpatialReference = m_pSR;
            // Close adds the closing vertex and Simplify corrects ring orientation and
            // self-intersections, giving the feature class a valid polygon.
            if (blPolygon)
            {
                //閉じて単純化する
                ((IPolygon)pGeom).Close();
                ((ITopologicalOperator)pGeom).Simplify();
            }
            return pGeom;
        }

        /// <summary>
        /// 記録の種類のフィーチャクラスを開く (今回の取込で未作成なら作り直す)
        /// </summary>
        private IFeatureClass GetFC(string strType)
        {
            // Each kind is resolved only once per file; later calls reuse the cached class and its
            // cursor.
            if (m_colFC.ContainsKey(strType)) return m_colFC[strType];

            string strName = m_strDS + "_" + strType;
            IFeatureClass pFC = m_pGDB.OpenFeatureClass(m_pWS, strName);
            // An existing class is deleted only when OverWrite is on and this run has not created
            // it yet. Example: the first file creates dmX_E1 and records it, so a second file with
            // the same name appends to it.
            if (pFC != null && m_OverWrite && !m_lstCreated.Contains(strName))
            {
                m_pGDB.DeleteFeatureClass(m_pWS, pFC);
                pFC = null;
            }

            if (pFC == null)
            {
                //データセット
                if (m_pFD == null) m_pFD = m_pGDB.OpenFeatureDataset(m_pWS, m_strDS);
                // The dataset is created with m_pSR when it does not exist yet.
                if (m_pFD == null) m_pFD = m_pGDB.CreateFeatureDataset(m_pWS, m_strDS, m_pSR);

                // E7 becomes an annotation class using the current reference scale and mask size,
                // so an M record with a scale must already be read for that scale to apply.
                if (strType == "E7")
                {
                    //注記
                    pFC = m_pGDB.CreateAnnoFClass(m_pWS, m_pFD, (ISpatialReference2)m_pSR, strName, GetAlias(strType), m_dblRefScale, m_dblMaskSize);
                }
                else
                {
                    // E5 and E6 keep this point type; M and E1 are polygons; E2, E3 and E4 are
                    // polylines.
                    esriGeometryType enmType = esriGeometryType.esriGeometryPoint;
                    if (strType == "M" || strType == "E1") enmType = esriGeometryType.esriGeometryPolygon;
                    else if (strType == "E2" || strType == "E3" || strType == "E4") enmType = esriGeometryType.esriGeometryPolyline;

                    // The shape field is Z-aware only for kinds listed in Layers3D.
                    IFields pFields = m_pGDB.CreateBasicFields(enmType, false, Is3D(strType), m_pSR);
                    pFC = m_pGDB.CreateFeatureClass(m_pWS, m_pFD, strName, GetAlias(strType), pFields, "");
                }
                // Attribute fields are added to new classes only; an existing class is assumed to
                // have them already.
                AddFields((ITable)pFC, strType);
                if (!m_lstCreated.Contains(strName)) m_lstCreated.Add(strName);
            }

            // Insert(true) gives a buffered cursor, so rows reach the table only when Execute
            // flushes it.
            m_colFC.Add(strType, pFC);
            m_colCursor.Add(strType, pFC.Insert(true));
            return pFC;
        }

        /// <summary>
        /// 記録の種類の別名
        /// </summary>
        private string GetAlias(string strType)
        {
            // Alias used for new classes and as the layer name in layer files.
            switch (strType)
            {
                case "M": return "図郭";
                case "E1": return "面";
                case "E2": return "線";
                case "E3": return "円";
                case "E4": return "円弧";
                case "E5": return "点";
                case "E6": return "方向";
                case "E7": return "注記";
            }
            // An unknown kind falls back to its own code.
            return strType;
        }

        /// <summary>
        /// DM の値のフィールドを追加する
        /// </summary>
        private void AddFields(ITable pTbl, string strType)
        {
            // Short names for the field types used in the calls below.
            const esriFieldType fSht = esriFieldType.esriFieldTypeSmallInteger;
            const esriFieldType fLng = esriFieldType.esriFieldTypeInteger;
            const esriFieldType fDbl = esriFieldType.esriFieldTypeDouble;
            const esriFieldType fStr = esriFieldType.esriFieldTypeString;

            // Every kind gets the map-sheet id field.
            m_pGDB.AddField(pTbl, "MID", "図郭識別番号", true, fStr, 8, 0, 0);

            // M records get the map-sheet fields and none of the element fields.
            if (strType == "M")
            {
                // 図郭記録
                m_pGDB.AddField(pTbl, "NAME", "モデル名", true, fStr, 20, 0, 0);
                m_pGDB.AddField(pTbl, "SCALE", "地図情報レベル", true, fLng, 0, 0, 0);
                m_pGDB.AddField(pTbl, "TITLE", "地図名称", true, fStr, 30, 0, 0);
                m_pGDB.AddField(pTbl, "EDITCNT", "修正回数", true, fSht, 0, 0, 0);
                m_pGDB.AddField(pTbl, "VER", "データバージョン", true, fSht, 0, 0, 0);
                m_pGDB.AddField(pTbl, "ELMCNT", "要素数", true, fLng, 0, 0, 0);
                m_pGDB.AddField(pTbl, "RECCNT", "レコード数", true, fLng, 0, 0, 0);
                m_pGDB.AddField(pTbl, "UNIT", "座標値の単位", true, fSht, 0, 0, 0);
                // Creates NID1 to NID8, matching the eight neighbour ids written in AddFeature.
                for (int i = 1; i <= 8; i++)
                {
                    m_pGDB.AddField(pTbl, "NID" + i.ToString(), "隣接図郭識別番号" + i.ToString(), true, fStr, 8, 0, 0);
                }
                m_pGDB.AddField(pTbl, "CRYYMM", "作成年月", true, fStr, 4, 0, 0);
                m_pGDB.AddField(pTbl, "INYYMM", "現地調査年月", true, fStr, 4, 0, 0);
                m_pGDB.AddField(pTbl, "INPMC", "", true, fStr, 30, 0, 0);
                m_pGDB.AddField(pTbl, "APPNO", "", true, fStr, 30, 0, 0);
                m_pGDB.AddField(pTbl, "SPRFCD", "測地成果識別コード", true, fSht, 0, 0, 0);
                m_pGDB.AddField(pTbl, "SEPCD", "図郭識別コード", true, fSht, 0, 0, 0);
                m_pGDB.AddField(pTbl, "CNVCD", "変換手法識別コード", true, fSht, 0, 0, 0);
                m_pGDB.AddField(pTbl, "OGNZ", "", true, fStr, 40, 0, 0);
                return;
            }

            // 要素記録
            m_pGDB.AddField(pTbl, "RECTYPE", "", true, fStr, 2, 0, 0);
            m_pGDB.AddField(pTbl, "LAYER", "", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "CODE", "", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "AREACD", "", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "INFOCD", "情報コード", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "ELMNO", "要素番号", true, fLng, 0, 0, 0);
            m_pGDB.AddField(pTbl, "LVL", "階層レベル", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "FIGKBN", "図形区分", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "DATAKBN", "データ種類", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "PRCKBN", "加工", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "ANTKBN", "注記有無", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "INVKBN", "線種", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "LFLAG", "Lフラグ", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "DATACNT", "データ数", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "RECCNT", "レコード数", true, fLng, 0, 0, 0);
            m_pGDB.AddField(pTbl, "VALUE", "標高", true, fStr, 7, 0, 0);
            m_pGDB.AddField(pTbl, "ELEV", "", true, fDbl, 0, 0, 0);
            m_pGDB.AddField(pTbl, "ATBKBN", "属性管理定義", true, fSht, 0, 0, 0);
            m_pGDB.AddField(pTbl, "ATBFMT", "属性フォーマット", true, fStr, 7, 0, 0);
            m_pGDB.AddField(pTbl, "INSYYMM", "日付-登録", true, fStr, 4, 0, 0);
            m_pGDB.AddField(pTbl, "UPDYYMM", "日付-更新", true, fStr, 4, 0, 0);
            m_pGDB.AddField(pTbl, "DELYYMM", "日付-削除", true, fStr, 4, 0, 0);

            if (strType == "E6")
            {
                m_pGDB.AddField(pTbl, "ANGLE", "方向角", true, fDbl, 0, 0, 0);
            }
            if (strType == "E7")
            {
                m_pGDB.AddField(pTbl, "DIRECTION", "方向", true, fSht, 0, 0, 0);
                // 注記の Angle フィールドと別の名前にする
                m_pGDB.AddField(pTbl, "TXTANGLE", "角度", true, fDbl, 0, 0, 0);
                // Text layout values of the E7 record, stored as plain attributes beside the
                // annotation element.
                m_pGDB.AddField(pTbl, "SIZE", "", true, fDbl, 0, 0, 0);
                m_pGDB.AddField(pTbl, "SPACE", "", true, fDbl, 0, 0, 0);
                m_pGDB.AddField(pTbl, "LINESIZE", "", true, fSht, 0, 0, 0);
                m_pGDB.AddField(pTbl, "TEXT", "", true, fStr, 255, 0, 0);
            }
        }

        /// <summary>
        /// フィールドに値を設定する (null は空)
        /// </summary>
        private void SetValue(IFeatureBuffer pBuf, string strField, object objVal)
        {
            // The field is looked up by name on each call, so these names must match those added
            // in AddFields; null is stored as DBNull.
            pBuf.set_Value(pBuf.Fields.FindField(strField), (objVal == null) ? DBNull.Value : objVal);
        }

        /// <summary>
        /// フィーチャを追加する
        /// </summary>
        private void AddFeature(string strType, IGeometry pGeom, clsDM_E pData)
        {
            // On the first record of a kind this creates or opens the class and its cursor.
            IFeatureClass pFC = GetFC(strType);
            IFeatureBuffer pBuf = pFC.CreateFeatureBuffer();
            // Every kind records the id of the most recently read M record.
            SetValue(pBuf, "MID", m_pDM.m_M.strId);

            // Null data marks the M record.
            if (pData == null)
            {
                // 図郭記録
                clsDM_M pM = m_pDM.m_M;
                pBuf.Shape = pGeom;
                SetValue(pBuf, "NAME", pM.strName);
                // The long counts are cast to int to fit the Integer fields.
                SetValue(pBuf, "SCALE", (int)pM.lngScale);
                SetValue(pBuf, "TITLE", pM.strTitle);
                SetValue(pBuf, "EDITCNT", pM.shtEditCnt);
                SetValue(pBuf, "VER", pM.shtVer);
                SetValue(pBuf, "ELMCNT", (int)pM.lngElmCnt);
                SetValue(pBuf, "RECCNT", (int)pM.lngRecCnt);
                SetValue(pBuf, "UNIT", pM.shtUnit);
                // The eight neighbour ids map in order to NID1 to NID8.
                string[] strNid = { pM.strNid1, pM.strNid2, pM.strNid3, pM.strNid4, pM.strNid5, pM.strNid6, pM.strNid7, pM.strNid8 };
                for (int i = 0; i < strNid.Length; i++)
                {
                    SetValue(pBuf, "NID" + (i + 1).ToString(), strNid[i]);
                }
                SetValue(pBuf, "CRYYMM", pM.strCrYYMM);
                SetValue(pBuf, "INYYMM", pM.strInYYMM);
                SetValue(pBuf, "INPMC", pM.strInpMc);
                SetValue(pBuf, "APPNO", pM.strAppNo);
                SetValue(pBuf, "SPRFCD", pM.shtSprfCd);
                SetValue(pBuf, "SEPCD", pM.shtSepCd);
                SetValue(pBuf, "CNVCD", pM.shtCnvCd);
                SetValue(pBuf, "OGNZ", pM.strOgnz);
                // M records are inserted here and skip the element part below.
                m_colCursor[strType].InsertFeature(pBuf);
                return;
            }

            // 要素記録
            SetValue(pBuf, "RECTYPE", pData.strRecType);
            SetValue(pBuf, "LAYER", pData.LAYER);
            SetValue(pBuf, "CODE", pData.CODE);
            SetValue(pBuf, "AREACD", pData.shtAreaCd);
            SetValue(pBuf, "INFOCD", pData.shtInfoCd);
            SetValue(pBuf, "ELMNO", (int)pData.lngElmNo);
            SetValue(pBuf, "LVL", pData.shtLvl);
            SetValue(pBuf, "FIGKBN", pData.shtFigKbn);
            SetValue(pBuf, "DATAKBN", pData.shtDataKbn);
            SetValue(pBuf, "PRCKBN", pData.shtPrcKbn);
            SetValue(pBuf, "ANTKBN", pData.shtAntKbn);
            SetValue(pBuf, "INVKBN", pData.shtInvKbn);
            SetValue(pBuf, "LFLAG", pData.LFLAG);
            SetValue(pBuf, "DATACNT", pData.shtDataCnt);
            SetValue(pBuf, "RECCNT", (int)pData.lngRecCnt);
            SetValue(pBuf, "VALUE", pData.strValue);
            SetValue(pBuf, "ELEV", pData.ELEV);
            SetValue(pBuf, "ATBKBN", pData.shtAtbKbn);
            SetValue(pBuf, "ATBFMT", pData.strAtbFmt);
            SetValue(pBuf, "INSYYMM", pData.strInsYYMM);
            SetValue(pBuf, "UPDYYMM", pData.strUpdYYMM);
            SetValue(pBuf, "DELYYMM", pData.strDelYYMM);

            // The E6 angle is taken from the reader's current E6 record, which is the same record
            // passed in as pData.
            if (strType == "E6")
            {
                // 先頭の点から2点目への方向角 (度)
                clsDMPoly pPoly = m_pDM.m_E6.pPoly;
                double dblAngle = 0;
                // East and north are passed in swapped order to match CreatePoint, and radians
                // become degrees (π/2 gives 90). With fewer than two points the angle stays 0.
                if (pPoly.PCnt > 1) dblAngle = m_pNum.LineAngle(pPoly.GetY(0), pPoly.GetX(0), pPoly.GetY(1), pPoly.GetX(1)) * 180 / Math.PI;
                SetValue(pBuf, "ANGLE", dblAngle);
            }

            if (strType == "E7")
            {
                // Only E7 data reaches this branch, so the cast holds.
                clsDM_E7 pE7 = (clsDM_E7)pData;
                // 254バイトを超える文字列は切り詰める
                string strText = pE7.strText;
                // Example: a 300-byte Shift_JIS text is cut to its first 254 bytes, which fits the
                // 255-character TEXT field.
                Encoding pEnc = Encoding.GetEncoding("shift_jis");
                if (pEnc.GetByteCount(strText) > 254)
                {
                    byte[] bytText = pEnc.GetBytes(strText);
                    strText = pEnc.GetString(bytText, 0, 254);
                }
                SetValue(pBuf, "DIRECTION", pE7.shtDirection);
                SetValue(pBuf, "TXTANGLE", pE7.dblAngle);
                SetValue(pBuf, "SIZE", pE7.dblSize);
                SetValue(pBuf, "SPACE", pE7.dblSpace);
                SetValue(pBuf, "LINESIZE", pE7.LINESIZE);
                SetValue(pBuf, "TEXT", strText);

                //注記エレメント
                ITextElement pTxtElm = new TextElementClass();
                // ScaleText makes the text size follow the class's reference scale.
                pTxtElm.ScaleText = true;
                pTxtElm.Text = strText;
                IElement pElm = (IElement)pTxtElm;
                pElm.Geometry = pGeom;
                IGroupSymbolElement pGrpSym = (IGroupSymbolElement)pTxtElm;
                // 記号 1:横書き 2:縦書き
                pGrpSym.SymbolID = (pE7.shtDirection == 1) ? 2 : 1;
                // 文字サイズ(mm)を基準縮尺でのポイントにする
                if (pE7.dblSize > 0) pGrpSym.Size = m_pNum.mm_to_point(pE7.dblSize);
                // 回転 (度)
                if (pE7.dblAngle != 0) ((ITransform2D)pTxtElm).Rotate((IPoint)pGeom, pE7.dblAngle / 180 * Math.PI);

                ((IAnnotationFeature)pBuf).Annotation = pElm;
            }
            else
            {
                // Non-annotation kinds store the geometry directly as the feature shape.
                pBuf.Shape = pGeom;
            }
            // Shared insert for all element kinds, using the cursor GetFC opened.
            m_colCursor[strType].InsertFeature(pBuf);
        }

        /// <summary>
        /// グリッド記録をラスタにする (DM の X 方向を行、Y 方向を列とし、左上を原点とする)
        /// </summary>
        private void AddGrid(clsDM_G pG)
        {
            // The counter is not reset between files unless First is set, so a run produces names
            // such as dmX_G1, dmX_G2 across files.
            m_lngGridCnt++;
            string strName = m_strDS + "_G" + m_lngGridCnt.ToString();
            IRasterDataset pRD = m_pGDB.OpenRaster(m_pWS, strName);
            // An existing raster of the same name is deleted whenever OverWrite is on.
            if (pRD != null && m_OverWrite) m_pGDB.DeleteRaster(m_pWS, pRD);

            // DM X counts become raster rows and DM Y counts become columns.
            int intCols = (int)pG.lngCntY;
            int intRows = (int)pG.lngCntX;
            clsGDB.RasterPrms pPrms = new clsGDB.RasterPrms();
            pPrms.intBands = 1;
            pPrms.enmPixelType = rstPixelType.PT_DOUBLE;
            // Cell sizes are swapped the same way: DM Y spacing is the width, DM X spacing is the
            // height.
            pPrms.dblCellSizeX = pG.dblCellY;
            pPrms.dblCellSizeY = pG.dblCellX;
            // 格子点をセルの中心とする
            pPrms.dblOriginX = pG.pPnt.dblY - pG.dblCellY / 2;
            // Example: 3 rows, X spacing 10, Y spacing 5, first grid point X=1000, Y=2000 gives
            // origin x=1997.5 and y=1000+2.5×10=1025, half a cell above the northernmost grid
            // point at 1020.
            pPrms.dblOriginY = pG.pPnt.dblX + (intRows - 0.5) * pG.dblCellX;
            // The raster is created with the file's spatial reference.
            pRD = m_pGDB.CreateRaster(m_pWS, m_pSR, strName, pPrms, "");

            // [列, 行] の配列 (行は北から)
            double[,] aryVal = new double[intCols, intRows];
            // Raster row 0 is the north edge, so it takes the last DM X row: with 3 rows,
            // aryVal[c,0] = aryZ[2,c].
            for (int c = 0; c < intCols; c++)
            {
                for (int r = 0; r < intRows; r++)
                {
                    aryVal[c, r] = pG.aryZ[intRows - 1 - r, c];
                }
            }

            // The single band is written through its raw pixel interface.
            IRawPixels pRawPxl = (IRawPixels)((IRasterBandCollection)pRD).Item(0);
            IPnt pOffset = new PntClass();
            // An offset of 0,0 and a block of the full raster size write every cell in one call.
            pOffset.SetCoords(0, 0);
            IPnt pSize = new PntClass();
            pSize.SetCoords(intCols, intRows);
            IPixelBlock3 pPB = (IPixelBlock3)pRawPxl.CreatePixelBlock(pSize);
            pPB.set_PixelData(0, aryVal);
            pRawPxl.Write(pOffset, (IPixelBlock)pPB);
        }

        /// <summary>
        /// 三角網記録を TIN に追加する (TIN は出力ジオデータベースのフォルダ、SDE の場合は入力ファイルのフォルダに作る)
        /// </summary>
        private void AddTin(clsDM_T pT)
        {
            // The first T record of a file creates or opens the TIN; later records add to the same
            // one.
            if (m_pTinEdit == null)
            {
                string strName = m_strDS + "_T";
                // OutWS is empty for property-set SDE connections, so the input file's folder is
                // used instead.
                string strDir = string.IsNullOrEmpty(m_strOutWS) ? Path.GetDirectoryName(m_strInFile) : Path.GetDirectoryName(m_strOutWS);
                m_strTinPath = Path.Combine(strDir, strName);

                // The TIN is created in the chosen folder with the file's spatial reference.
                ITin pTin = m_pGDB.CreateTin(strDir, m_pSR, strName);
                m_pTinEdit = (ITinEdit)pTin;
                // 今回の取込で未作成なら空にする
                if (m_OverWrite && !m_lstCreated.Contains(strName))
                {
                    m_pTinEdit.InitNew(pTin.Extent);
                    m_pTinEdit.SetSpatialReference(m_pSR);
                    m_lstCreated.Add(strName);
                }
            }

            // The vertices of each triangle are added as Z mass points through a Z-aware polygon.
            foreach (clsDMPoly pPoly in pT.lstPoly)
            {
                object objTrue = true;
                m_pTinEdit.AddShapeZ(CreateShape(pPoly, true, true), esriTinSurfaceType.esriTinMassPoint, 0, ref objTrue);
            }
        }

        /// <summary>
        /// フィーチャクラスごとのレイヤファイルとグループレイヤファイルを作る
        /// </summary>
        private void CreateLayerFiles()
        {
            // s_strTypes order is the group layer's display order, from annotation at the top down
            // to the map-sheet outline.
            foreach (string strType in s_strTypes)
            {
                // Only kinds opened for this file get a layer file written.
                if (!m_colFC.ContainsKey(strType)) continue;

                string strLyr = Path.Combine(m_strOutLayerFolder, m_strDS + "_" + strType + ".lyr");
                // テンプレートは "種類.lyr"、図形区分 99 にシンボルを適用する場合は "種類_99.lyr"
                string strTmp = Path.Combine(m_strInLayerFolder, strType + (m_blKbn99 ? "_99" : "") + ".lyr");
                // When the template cannot be applied, a warning is issued and a plain layer is
                // created instead.
                if (!m_pLayer.ReplaceDataSource(strTmp, strLyr, GetAlias(strType), m_colFC[strType]))
                {
                    AddWarning("レイヤ テンプレートがありません:" + strTmp);
                    m_pLayer.CreateLayer(strLyr, GetAlias(strType), m_colFC[strType]);
                }
                // m_lstLyr keeps layer files from earlier files of the run.
                if (!m_lstLyr.Contains(strLyr)) m_lstLyr.Add(strLyr);
            }

            //グループレイヤ
            List<string> lstLyr = new List<string>();
            // The group lists every layer of this name written in the run, in display order,
            // including those written by earlier files.
            foreach (string strType in s_strTypes)
            {
                string strLyr = Path.Combine(m_strOutLayerFolder, m_strDS + "_" + strType + ".lyr");
                if (m_lstLyr.Contains(strLyr)) lstLyr.Add(strLyr);
            }
            // The group layer file is named after the dataset and replaced on each file.
            m_pLayer.CreateGrpLayer(Path.Combine(m_strOutLayerFolder, m_strDS + ".lyr"), m_strDS, lstLyr);
        }

        /// <summary>
        /// 警告を出力する
        /// </summary>
        private void AddWarning(string msg)
        {
            // Both sinks are static on Importer and either may be unset.
            if (null != Importer.GPMessages) Importer.GPMessages.AddWarning(msg);
            if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Warning);
        }

        #endregion
    }
}

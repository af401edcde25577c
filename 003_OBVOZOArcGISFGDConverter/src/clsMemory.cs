/*
 * Holds the state shared across one conversion run: a tag-to-feature-class-name map filled from
 * Const, a BMapManager loaded with one XMLConfig per tag that gives its geometry type and
 * attribute fields, a two-level table of registered input files, a running file count, and output
 * settings. The constructor builds the name map first and then the field configurations.
 * setInputFile and deleteInputFile keep the file table and the count in step. OutiName keeps an
 * IName only in serialised form as a variant. The lookup and registration methods turn exceptions
 * into null or false results instead of throwing.
 */
using System;
using System.Collections;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;

namespace OBVOZO.ArcGIS.FGDConverter
{
    /// <summary>
    /// メモリ変数を格納する
    /// </summary>
    public class clsMemory
    {

        /// <summary>
        /// Receives every XMLConfig built in setxmlConfig and is exposed read-only through the
        /// manager property.
        /// </summary>
        private BMapManager m_manager;
        /// <summary>
        /// 変換情報が格納されています
        /// Key:タグ名
        /// Value:フィーチャクラス名
        /// </summary>
        private Hashtable m_htClassName;
        /// <summary>
        /// 入力ファイル名一覧が格納されています
        /// Key:frmCheckListで选择している文件名称
        /// Value: 同时有OutType1Layer 和 非1情况的
        /// 　　　Hashtable内的keys:geometry类型-----values:入力文件名称
        /// 　　　其他情况： keys:jpgntgs------values:入力文件名称
        /// </summary>
        private Hashtable m_htInputFile;

        //输出单一文件的情况判定
        private bool m_outType1Layer;

        /// <summary>
        /// 入力ファイルの数を格納しています
        /// </summary>
        private int m_inFileCnt;
        /// <summary>
        /// Stored and returned unchanged by OutDataType; no range check is applied.
        /// </summary>
        private int m_outDataType;
        /// <summary>
        /// Stored and returned unchanged by OutPath; the path is not validated here.
        /// </summary>
        private string m_outPath;
        /// <summary>
        /// Variant holding the bytes written by the OutiName setter; it stays null until that
        /// setter has run.
        /// </summary>
        private object m_val;

        // ArcGIS10.1时的变化
        private ESRI.ArcGIS.esriSystem.ITrackCancel m_trackCancel; // process bar用
        /// <summary>
        /// Supplied by the caller through the Message property; this class only stores it.
        /// </summary>
        private ESRI.ArcGIS.Geodatabase.IGPMessages m_message; // 增加Message

        // UnICode対応
        private ESRI.ArcGIS.esriSystem.IStream m_blob = new ESRI.ArcGIS.esriSystem.MemoryBlobStreamClass();
        /// <summary>
        /// Constructor
        /// </summary>
        public clsMemory()
        {
            // Any exception here is swallowed, so a failure part-way leaves the later steps
            // undone; if filling the name map throws, setxmlConfig is never reached and manager
            // holds no configurations.
            try
            {
                //フィーチャクラス名格納用変数の初期化
                m_htClassName = new Hashtable();

                //入力ファイル一覧格納用変数の初期化
                m_htInputFile = new Hashtable();

                // The manager must exist before setxmlConfig runs, because every configuration is
                // added to it.
                m_manager = new BMapManager();
                //入力ファイルの個数を０に付置する
                m_inFileCnt = 0;

                //出力クラスの変換情報と入力ファイル名を付置する
                for (int c = 0; c < Const.CheckListValues.Length; c++)
                {
                    // A repeated Type would overwrite the earlier Name; with the current table
                    // each of the 29 tags maps to its own Name, for example WL to 水涯線.
                    this.m_htClassName[Const.CheckListValues[c].Type] = Const.CheckListValues[c].Name;
                }
                // The field configurations do not read the name map, so the two sets of tags are
                // independent: DEMPt gets a configuration here but has no name-map entry, and
                // getClassName("DEMPt") returns null.
                setxmlConfig();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Registers one XMLConfig per tag on m_manager, each built from the tag, a geometry type
        /// and a display name, then filled with FieldConfig entries giving source field name,
        /// alias, field type and size. Configurations are added in the order written. If any
        /// constructor or Add call throws, the catch ends the method and the configurations already
        /// added stay registered.
        /// </summary>
        private void setxmlConfig()
        {
            try
            {
                // FGDFeature
                XMLConfig config = new XMLConfig("FGDFeature", esriGeometryType.esriGeometryPoint, "基盤地図情報地物");
                // String fields take their length as the last argument, here 50 or 10 and
                // elsewhere 255 for names; the same source name, such as type or name, is
                // configured afresh for each tag that uses it.
                config.Add(new FieldConfig("fid", "地物ID", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("lfSpanFr", "存在期間F", esriFieldType.esriFieldTypeString, 10));
                config.Add(new FieldConfig("lfSpanTo", "存在期間T", esriFieldType.esriFieldTypeString, 10));
                config.Add(new FieldConfig("devDate", "整備完了日", esriFieldType.esriFieldTypeString, 10));
                config.Add(new FieldConfig("orgGILvl", "情報ﾚﾍﾞﾙ", esriFieldType.esriFieldTypeString, 10));
                config.Add(new FieldConfig("orgMDId", "ﾒﾀﾃﾞｰﾀID", esriFieldType.esriFieldTypeString, 10));
                config.Add(new FieldConfig("vis", "表示区分", esriFieldType.esriFieldTypeString, 10));
                this.m_manager.Add(config);

                // GCP
                config = new XMLConfig("GCP", esriGeometryType.esriGeometryPoint, "測量の基準点");
                config.Add(new FieldConfig("advNo", "助言番号", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("orgName", "計画期間名", esriFieldType.esriFieldTypeString, 255));
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("gcpClass", "等級種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("gcpCode", "基準点ｺｰﾄﾞ", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                // Double fields pass a second number after the length, here 10 and 4; B, L and
                // alti in GCP are the only double fields configured, and altiAcc is the only
                // integer field.
                config.Add(new FieldConfig("B", "緯度", esriFieldType.esriFieldTypeDouble, 10, 4));
                config.Add(new FieldConfig("L", "軽度", esriFieldType.esriFieldTypeDouble, 10, 4));
                config.Add(new FieldConfig("alti", "標高", esriFieldType.esriFieldTypeDouble, 10, 4));
                config.Add(new FieldConfig("altiAcc", "標高有効桁", esriFieldType.esriFieldTypeInteger, 10));
                this.m_manager.Add(config);

                // ElevPt
                config = new XMLConfig("ElevPt", esriGeometryType.esriGeometryPoint, "標高点");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                // Unlike GCP, where alti is a double, ElevPt and Cntr store alti as a 50-character
                // string.
                config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // Cntr
                config = new XMLConfig("Cntr", esriGeometryType.esriGeometryPolyline, "等高線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // DEM
                config = new XMLConfig("DEM", esriGeometryType.esriGeometryPolygon, "DEM区画");
                // DEM is configured with polygon geometry and DEMPt below with point geometry;
                // both use the same type field name and alias.
                config.Add(new FieldConfig("type", "DEM種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("mesh", "メッシュ番号", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // DEMPt
                config = new XMLConfig("DEMPt", esriGeometryType.esriGeometryPoint, "DEM構成点");
                config.Add(new FieldConfig("type", "DEM種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("alti", "標高値", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // AdmBdry
                config = new XMLConfig("AdmBdry", esriGeometryType.esriGeometryPolyline, "行政区画線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // CommBdry
                config = new XMLConfig("CommBdry", esriGeometryType.esriGeometryPolyline, "町字界線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // AdmPt
                config = new XMLConfig("AdmPt", esriGeometryType.esriGeometryPoint, "行政区画代表点");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                config.Add(new FieldConfig("admCode", "行政ｺｰﾄﾞ", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("admArea", "行政区画", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // CommPt
                config = new XMLConfig("CommPt", esriGeometryType.esriGeometryPoint, "町字の代表点");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("admArea", "行政区画", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // AdmArea
                config = new XMLConfig("AdmArea", esriGeometryType.esriGeometryPolygon, "行政区画");
                // repPt is configured as a 50-character string field, while the layer itself is
                // declared with polygon geometry.
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                config.Add(new FieldConfig("admCode", "行政コード", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("repPt", "代表点", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // SBBdry
                config = new XMLConfig("SBBdry", esriGeometryType.esriGeometryPolyline, "街区線");
                // SBBdry is registered with geometry only and no attribute fields; RdASL below is
                // registered the same way.
                this.m_manager.Add(config);

                // SBAPt
                config = new XMLConfig("SBAPt", esriGeometryType.esriGeometryPoint, "街区の代表点");
                // sbNo is configured for both SBAPt and SBArea with the same alias and length.
                config.Add(new FieldConfig("sbNo", "街区符号", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // SBArea
                config = new XMLConfig("SBArea", esriGeometryType.esriGeometryPolygon, "街区域");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("sbNo", "街区符号", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // Cstline
                config = new XMLConfig("Cstline", esriGeometryType.esriGeometryPolyline, "海岸線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                this.m_manager.Add(config);

                // WL
                config = new XMLConfig("WL", esriGeometryType.esriGeometryPolyline, "水涯線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                this.m_manager.Add(config);

                // WA
                config = new XMLConfig("WA", esriGeometryType.esriGeometryPolygon, "水域");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                this.m_manager.Add(config);

                // WStrL
                config = new XMLConfig("WStrL", esriGeometryType.esriGeometryPolyline, "水部構造物線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                // WStrL and BldL each carry a surfA string field alongside their polyline
                // geometry.
                config.Add(new FieldConfig("surfA", "面形状", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // WStrA
                config = new XMLConfig("WStrA", esriGeometryType.esriGeometryPolygon, "水部構造物面");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                this.m_manager.Add(config);

                // RvrMgtBdry
                config = new XMLConfig("RvrMgtBdry", esriGeometryType.esriGeometryPolyline, "河川区域界線");
                // RvrMgtBdry, like RdMgtBdry further down, carries only a name field of length
                // 255.
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                this.m_manager.Add(config);

                // LeveeEdge
                config = new XMLConfig("LeveeEdge", esriGeometryType.esriGeometryPolyline, "河川堤防表肩法線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // BldL
                config = new XMLConfig("BldL", esriGeometryType.esriGeometryPolyline, "建築物の外周線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                config.Add(new FieldConfig("surfA", "面形状", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // BldA
                config = new XMLConfig("BldA", esriGeometryType.esriGeometryPolygon, "建築物");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                // BldA adds compL as a string field; it is configured separately from the BldL
                // polyline configuration above.
                config.Add(new FieldConfig("compL", "構成線", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // RdEdg
                config = new XMLConfig("RdEdg", esriGeometryType.esriGeometryPolyline, "道路縁");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                // admOffice appears only in the road configurations: RdEdg, RdCompt, RdArea and
                // RdSgmtA.
                config.Add(new FieldConfig("admOffice", "管理主体", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // RdCompt
                config = new XMLConfig("RdCompt", esriGeometryType.esriGeometryPolyline, "道路構成線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                config.Add(new FieldConfig("admOffice", "管理主体", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // RdASL
                config = new XMLConfig("RdASL", esriGeometryType.esriGeometryPolyline, "道路域分割線");
                this.m_manager.Add(config);

                // RdArea
                config = new XMLConfig("RdArea", esriGeometryType.esriGeometryPolygon, "道路域");
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                config.Add(new FieldConfig("admOffice", "管理主体", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // RdSgmtA
                config = new XMLConfig("RdSgmtA", esriGeometryType.esriGeometryPolygon, "道路区分面");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                config.Add(new FieldConfig("admOffice", "管理主体", esriFieldType.esriFieldTypeString, 50));
                this.m_manager.Add(config);

                // RdMgtBdry
                config = new XMLConfig("RdMgtBdry", esriGeometryType.esriGeometryPolyline, "道路区域界線");
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                this.m_manager.Add(config);

                // RailCL
                config = new XMLConfig("RailCL", esriGeometryType.esriGeometryPolyline, "軌道の中心線");
                config.Add(new FieldConfig("type", "種別", esriFieldType.esriFieldTypeString, 50));
                config.Add(new FieldConfig("name", "名称", esriFieldType.esriFieldTypeString, 255));
                this.m_manager.Add(config);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// 指定のタグ名のフィーチャクラス名を返す
        /// </summary>
        /// <param name="pTagName">タグ名</param>
        /// <returns>フィーチャクラス名（見つからない場合はnull）</returns>
        public string getClassName(string pTagName)
        {
            try
            {
                // A tag missing from the map yields a null entry whose ToString throws
                // NullReferenceException, and a null tag makes the Hashtable indexer throw
                // ArgumentNullException; both land in the catch and return null. For example,
                // getClassName("BldA") returns 建築物.
                return this.m_htClassName[pTagName].ToString();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// 指定のタグ名に入力ファイルを登録する
        /// </summary>
        /// <param name="pInputFile">入力ファイル名</param>
        /// <param name="pTagName">タグ名</param>
        /// <param name="pFileData">測地系</param>
        /// <returns>
        /// 登録できた場合true、同じ測地系が既に登録されている場合false
        /// </returns>
        public bool setInputFile(string pInputFile, string pTagName, string pFileData)
        {
            // The trim keeps Length - 11 characters starting at index 5, so it drops 5 characters
            // from the front and 6 from the end; a 30-character value keeps indexes 5 to 23. A
            // null value, or one shorter than 11 characters, throws, and the method returns false
            // without registering anything.
            try
            {
                //删除KEY值的前五位和后五位的GEOGCS[ 和末尾的]号
                string newfileData = pFileData.Substring(5, pFileData.Length - 11);


                //Hashtable格納用hashTableの初期化
                //一番外側のHashtable MemoryからdeleteInputFileから見ると成分違うのでこれでないといけない
                if (this.m_htInputFile == null)
                {
                    // Guard for a missing outer table; the constructor normally creates it, and
                    // nothing in this class sets it back to null.
                    this.m_htInputFile = new Hashtable();
                }

                //nullの場合、格納を行う
                if (m_htInputFile[pTagName] == null)
                {
                    // First file for this tag: creates the inner table keyed by the trimmed
                    // coordinate-system text and counts one more input file.
                    Hashtable smallHash = new Hashtable();
                    smallHash[newfileData] = pInputFile;
                    this.m_htInputFile[pTagName] = smallHash;

                    this.m_inFileCnt++;
                }
                else
                {
                    //表示対象属性記入.
                    Hashtable x = this.m_htInputFile[pTagName] as Hashtable;
                    // Reached when the tag's entry is not a Hashtable; it is replaced by a fresh
                    // inner table holding only this file, and the count still goes up by one.
                    if (x == null)
                    {
                        Hashtable smallHash = new Hashtable();
                        smallHash[newfileData] = pInputFile;
                        this.m_htInputFile[pTagName] = smallHash;
                        this.m_inFileCnt++;
                    }
                    else
                    {
                        // A further file under the same tag is accepted only if its trimmed
                        // coordinate text is new; registering a.xml and then b.xml for WL with the
                        // same pFileData returns true and then false, and adds one to the count
                        // once.
                        if (x[newfileData] == null)//先控制投影坐标系统
                        {
                            x[newfileData] = pInputFile;
                            this.m_htInputFile[pTagName] = x;
                            this.m_inFileCnt++;
                        }
                        else//已经有该投影坐标系统，添加重复的警告
                        {
                            // The duplicate leaves the existing file name in place and does not
                            // change the count.
                            return false;
                        }
                    }
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// 指定のタグ名と入力ファイル名をを削除する
        /// </summary>
        /// <param name="pInputFile">入力ファイル名</param>
        /// <param name="pTagName">タグ名</param>
        /// <returns>削除できた場合、または登録がない場合true</returns>
        public bool deleteInputFile(string pInputFile, string pTagName)
        {
            // A missing outer table or tag counts as success. The method returns false when the
            // tag's inner table holds no entry with this file name, and also when a stored value
            // is null, because ToString then throws into the catch.
            try
            {
                //nullの場合、処理を抜ける
                if (m_htInputFile == null)
                {
                    return true;
                }

                if (m_htInputFile[pTagName] == null)
                {
                    return true;
                }

                Hashtable x = this.m_htInputFile[pTagName] as Hashtable;
                if (x != null)
                {
                    // Matches on the stored file name, not on the coordinate-system key, and
                    // removes only the first match in Hashtable enumeration order.
                    foreach (string sKey in x.Keys)
                    {
                        ////处理
                        if (x[sKey].ToString() == pInputFile)
                        {
                            x.Remove(sKey);
                            this.m_inFileCnt--;
                            // Returning right after Remove stops the foreach before it moves on,
                            // since continuing to enumerate a Hashtable after changing it throws
                            // InvalidOperationException. The inner table stays in place even when
                            // it becomes empty.
                            return true;
                        }
                    }
                }
                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        //输出单一文件的情况判定
        public bool outType1Layer
        {
            // Plain stored flag; setting it does not touch the file table or the count.
            get
            {
                return this.m_outType1Layer;
            }
            set
            {
                this.m_outType1Layer = value;
            }
        }

        /// <summary>
        /// 入力ファイル一覧のゲット
        /// </summary>
        public Hashtable InputFile
        {
            // Returns the live outer table rather than a new one, so entries added or removed
            // through it do not adjust inFileCnt.
            get
            {
                return this.m_htInputFile;
            }
        }

        /// <summary>
        /// outDirトレースを格納用ストリームのゲット or セット
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName OutiName
        {

            // Reverses the setter: imports the stored variant into a new memory blob stream, loads
            // a new property set from it and reads the NAME property back. The key must match the
            // one the setter uses, and the as cast gives null if the property is not an IName.
            get
            {

                ESRI.ArcGIS.esriSystem.IPropertySet propertySet = new ESRI.ArcGIS.esriSystem.PropertySetClass();
                ESRI.ArcGIS.esriSystem.IPersistStream persistStream = propertySet as ESRI.ArcGIS.esriSystem.IPersistStream;
                ESRI.ArcGIS.esriSystem.IMemoryBlobStreamVariant blobStream = new ESRI.ArcGIS.esriSystem.MemoryBlobStreamClass();
                blobStream.ImportFromVariant(this.m_val);
                persistStream.Load(blobStream as ESRI.ArcGIS.esriSystem.IStream);
                return propertySet.GetProperty("NAME") as ESRI.ArcGIS.esriSystem.IName;


            }
            // Puts the name into a property set under the key NAME, persists that set into a
            // memory blob stream and exports the stream's contents as a variant into m_val; the
            // object passed in is not kept in any field.
            set
            {


                ESRI.ArcGIS.esriSystem.IMemoryBlobStreamVariant blobStream = new ESRI.ArcGIS.esriSystem.MemoryBlobStreamClass();
                ESRI.ArcGIS.esriSystem.IPropertySet propertySet = new ESRI.ArcGIS.esriSystem.PropertySetClass();
                propertySet.SetProperty("NAME", value);
                ESRI.ArcGIS.esriSystem.IPersistStream persistStream = propertySet as ESRI.ArcGIS.esriSystem.IPersistStream;
                persistStream.Save(blobStream as ESRI.ArcGIS.esriSystem.IStream, 0);
                blobStream.ExportToVariant(out this.m_val);

            }
        }

        /// <summary>
        /// Returns the manager filled by setxmlConfig, which holds only the configurations added
        /// before any exception in the constructor or in setxmlConfig.
        /// </summary>
        public BMapManager manager
        {
            get
            {
                return m_manager;
            }
        }
        /// <summary>
        /// ArcGIS10.1からの変化　进度条用
        /// </summary>
        public ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel
        {
            // Stored as given with no null check; this class never calls it.
            get
            {
                return m_trackCancel;
            }
            set
            {
                m_trackCancel = value;
            }
        }

        /// <summary>
        /// ArcGIS10.1からの変化　Message
        /// </summary>
        public ESRI.ArcGIS.Geodatabase.IGPMessages Message
        {
            get
            {
                return m_message;
            }
            set
            {
                m_message = value;
            }
        }

        /// <summary>
        /// 入力ファイルの個数のゲット
        /// </summary>
        public int inFileCnt
        {
            // Changed only by setInputFile and deleteInputFile within this class, and counts
            // entries across all tags; two files under WL and one under BldA give 3.
            get
            {
                return m_inFileCnt;
            }
        }

        /// <summary>
        /// 输出数据类型的设定
        /// </summary>
        public int OutDataType
        {
            get { return this.m_outDataType; }
            set { this.m_outDataType = value; }
        }

        /// <summary>
        /// 输出路径
        /// </summary>
        public string OutPath
        {
            get { return this.m_outPath; }
            set { this.m_outPath = value; }
        }
    }
}

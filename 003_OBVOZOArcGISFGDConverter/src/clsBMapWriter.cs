/*
 * Turns the features of one feature class into an XML exchange file built from a template.
 * BMapWriterMain first calls setBaseParameter to pick the template and log a start message for the
 * data type, then calls writeXMLFile. writeXMLFile loads the template from beside the assembly,
 * fills the header through setXML_Header and saves it to the output path. setXML_innerHtml then
 * reads that saved file back, rewrites every line except the last, and appends a dataset section.
 * Inside that section, getDetlXML writes one element per non-empty feature, using getBaseAttribute
 * for the opening part and getAttribute for the closing part. All steps share m_parameter and
 * m_memory, which supplies the cancel tracker, the message log and the XML configuration lookup.
 */
using System;
using System.Xml;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Text;
using ESRI.ArcGIS.Catalog;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesRaster;

namespace OBVOZO.ArcGIS.FGDConverter
{
    #region "クラス clsBMapWriter"
    /// <summary>
    /// 出力用クラス
    /// </summary>
    public class clsBMapWriter
    {
        //共通メモリー
        public clsMemory m_memory;
        //開始・終了フラグ
        private bool endSw;
        //処理パラメータ格納
        public WriterParameter m_parameter;

        /// <summary>
        /// WriterParameter is a struct, so this getter returns a copy. Changing a field on the
        /// returned value does not reach m_parameter until the whole struct is assigned back
        /// through the setter.
        /// </summary>
        public WriterParameter OutPath
        {
            get { return m_parameter; }
            set { m_parameter = value; }
        }

        /// <summary>
        /// This is a relative path that writeXMLFile combines with the executing assembly's
        /// directory. setBaseParameter copies it into tmpleteXMLName on every run and swaps "1_0"
        /// for "3_0" when Schema 3.0 is selected.
        /// </summary>
        private string Temp_Schema = "template\\Schema1_0.xml";

        #region "処理パラメータ構造"
        /// <summary>
        /// Carries every input for one conversion. featureClassOut is the feature class that
        /// getDetlXML actually reads. The values in IDField are expected to have the form
        /// "prefix_number", because the geometry ids are built by splitting on "_" and adding
        /// offsets to the number.
        /// </summary>
        public struct WriterParameter
        {
            /// <summary>
            /// 入力ファイル
            /// </summary>
            public string InputFile;
            /// <summary>
            /// 出力ファイル
            /// </summary>
            public string OutputFile;
            //スキーマ
            public string Schema;
            //データの型
            public string DataType;
            //データ名
            public string DataName;
            //データ作成年月日
            public string CreateDate;
            //メタデータID
            public string MetaID;
            //メタデータ作成年月日
            public string MetaCreateDate;
            //IDのフィールド名
            public string IDField;
            //UUIDのフィールド名
            public string UUIDField;
            //地図情報レベルのフィールド名
            public string MapLevel;
            //地図情報レベルのテキスト
            public string MapLevelText;
            //地図情報レベルの値固定
            public bool MapLevelFixed;
            //メタIDのフィールド名
            public string MetaIDField;
            //成立年月日のフィールド名
            public string ExistenceStart;
            //消滅年月日のフィールド名
            public string ExistenceEnd;
            //整備年月日のフィールド名
            public string MaintenanceDate;
            //ジオメトリの型
            public int GeometryType;
            //テンプレートのファイル名
            public string tmpleteXMLName;
            //輸出クラス
            public IFeatureClass featureClassOut;
            //データセット
            public IGxDataset pGxDataset;

            /// <summary>
            /// Inserted into every CRS reference as "fguuid:" + value + ".bl". An empty value still
            /// produces the element, just with an empty middle part.
            /// </summary>
            public string GeographicCoordinate;
        }
        #endregion

        #region "出力開始"
        /// <summary>
        /// 出力開始
        /// </summary>
        /// <returns></returns>
        public bool BMapWriterMain()
        {
            try
            {
                // endSw makes the writer run only once. After any finished attempt, whether it
                // succeeded, failed or threw, later calls return true without doing any work.
                if ( endSw )
                {
                    return true;
                }
                // Cancelling before the start returns true and leaves endSw unset, so a later call
                // can still perform the conversion.
                if( m_memory.TrackCancel != null )
                {
                    if ( !m_memory.TrackCancel.Continue() )
                    {
                        return true;
                    }
                }

                //必要な変数の初期値を設定
                setBaseParameter();

                // The ComReleaser is handed down to getDetlXML, which registers the feature cursor
                // with it. Leaving this using block releases the cursor's COM object after the
                // file is fully written, or after writing has failed.
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    //出力用XMLファイル作成
                    if (!writeXMLFile(comReleaser))
                    {
                        endSw = true;
                        return false;
                    }
                }
                // endSw is set only after writeXMLFile returns. This also covers the case where a
                // step was cancelled part-way and still reported true.
                endSw = true;
                return true;
            }
            catch (System.Exception e)
            {
                m_memory.Message.AddError(-1, e.ToString());
                endSw = true;
                return false;
            }
        }
        #endregion

        #region "入力パラメータのチェック"
        /// <summary>
        /// 入力パラメータのチェック
        /// </summary>
        /// <returns></returns>
        public bool chkInputParameter()
        {
            // Returns false if OutputFile, Schema or DataType is null. It also returns false if
            // the geometry type in the configuration entry for DataType differs from the shape
            // type of the feature class opened from m_memory.OutiName. An exception, including the
            // null dereference that happens when no configuration entry matches, is logged and
            // gives false.
            try
            {
                //出力ファイルが設定されていなければエラー
                if (m_parameter.OutputFile == null)
                {
                    return false;
                }

                //スキーマが指定されていなければエラー
                if (m_parameter.Schema == null)
                {
                    return false;
                }

                //データの型が指定されていなければエラー
                if (m_parameter.DataType == null)
                {
                    return false;
                }

                //ポインタの階層不一致があるか(ポイントファイルで出力対象となる地物がポイントファイル以外ならエラー)
                IFeatureClass featureClass = (IFeatureClass)m_memory.OutiName.Open();
                // getMemory matches DataType against either a configuration key or its alias name,
                // and returns null when nothing matches.
                XMLConfig lstMemory = getMemory(m_parameter.DataType);

                // For example, a line data type checked against a point feature class fails here,
                // and no error message is logged for it.
                if (lstMemory.GeometryType != featureClass.ShapeType)
                {
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                m_memory.Message.AddError(-1, ex.ToString());
                return false;
            }
        }
        #endregion

        #region "処理に必要なパラメータのスクリーニング"
        /// <summary>
        /// 処理に必要なパラメータのスクリーニング
        /// </summary>
        private void setBaseParameter()
        {
            // The template name is reset from Temp_Schema on every call, so the "1_0" to "3_0"
            // replacement below never stacks up across repeated runs.
            m_parameter.tmpleteXMLName = Temp_Schema;
            // Each known DataType stores a geometry type code in m_parameter.GeometryType and logs
            // a start message. The code is either the ESRI point enum value or a literal number,
            // and the switch only records it; the output layout later follows
            // featureClass.ShapeType.
            switch (m_parameter.DataType)
            {
                case "GCP":
                    m_parameter.GeometryType = (int)esriGeometryType.esriGeometryPoint;
                    m_memory.Message.AddMessage("測量の基準点の変換処理開始");
                    break;
                case "ElevPt":
                    m_parameter.GeometryType = (int)esriGeometryType.esriGeometryPoint;
                    m_memory.Message.AddMessage("標高点の変換処理開始");
                    break;
                case "Cntr":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("等高線の変換処理開始");
                    break;
                case "AdmBdry":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("行政区画線の変換処理開始");
                    break;
                case "CommBdry":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("町字界線の変換処理開始");
                    break;
                case "AdmPt":
                    m_parameter.GeometryType = (int)esriGeometryType.esriGeometryPoint;
                    m_memory.Message.AddMessage("行政区画代表点の変換処理開始");
                    break;
                case "CommPt":
                    m_parameter.GeometryType = (int)esriGeometryType.esriGeometryPoint;
                    m_memory.Message.AddMessage("町字の代表点の変換処理開始");
                    break;
                case "AdmArea":
                    m_parameter.GeometryType = 3;
                    m_memory.Message.AddMessage("行政区画の変換処理開始");
                    break;
                case "SBBdry":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("街区線の変換処理開始");
                    break;
                case "SBAPt":
                    m_parameter.GeometryType = (int)esriGeometryType.esriGeometryPoint;
                    m_memory.Message.AddMessage("街区の代表点の変換処理開始");
                    break;
                case "SBArea":
                    m_parameter.GeometryType = 3;
                    m_memory.Message.AddMessage("街区域の変換処理開始");
                    break;
                case "Cstline":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("海岸線の変換処理開始");
                    break;
                case "WL":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("水涯線の変換処理開始");
                    break;
                case "WA":
                    m_parameter.GeometryType = 3;
                    m_memory.Message.AddMessage("水域の変換処理開始");
                    break;
                case "RvrMgtBdry":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("河川区域界線の変換処理開始");
                    break;
                case "LeveeEdge":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("河川堤防表肩法線の変換処理開始");
                    break;
                case "BldL":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("建築物の外周線の変換処理開始");
                    break;
                case "BldA":
                    m_parameter.GeometryType = 3;
                    m_memory.Message.AddMessage("建築物の変換処理開始");
                    break;
                case "RdEdg":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("道路縁の変換処理開始");
                    break;
                case "RdCompt":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("道路構成線の変換処理開始");
                    break;
                case "RdASL":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("道路域分割線の変換処理開始");
                    break;
                case "RdArea":
                    m_parameter.GeometryType = 3;
                    m_memory.Message.AddMessage("道路域の変換処理開始");
                    break;
                case "RdSgmtA":
                    m_parameter.GeometryType = 3;
                    m_memory.Message.AddMessage("道路区分面の変換処理開始");
                    break;
                case "RdMgtBdry":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("道路区域界線の変換処理開始");
                    break;
                case "RailCL":
                    m_parameter.GeometryType = 2;
                    m_memory.Message.AddMessage("軌道の中心線の変換処理開始");
                    break;
                case "DEM":
                    m_parameter.GeometryType = 4;
                    m_memory.Message.AddMessage("DEM区画の変換処理開始");
                    break;
                case "DEMPt":
                    m_parameter.GeometryType = (int)esriGeometryType.esriGeometryPoint;
                    m_memory.Message.AddMessage("DEM構成点の変換処理開始");
                    break;
                // An unrecognised DataType is only written to the console. GeometryType keeps
                // whatever value it had, and no start message is logged.
                default:
                    System.Console.WriteLine("Default case");
                    break;
            }
            // The comparison is an exact string match on "Schema 3.0". Any other value, including
            // different casing or spacing, keeps the Schema1_0 template.
            if (m_parameter.Schema == "Schema 3.0")
            {
                m_parameter.tmpleteXMLName = this.m_parameter.tmpleteXMLName.Replace("1_0", "3_0");
            }
        }
        #endregion
    
        #region "出力用のXMLファイル作成"
        /// <summary>
        /// 出力用のXMLファイル作成
        /// </summary>
        /// <returns></returns>
        private bool writeXMLFile(ComReleaser comReleaser)
        {
            try
            {
                XmlDocument templateDoc = new XmlDocument();
                // The template is looked up next to the executing assembly rather than in the
                // current directory. Moving the template folder away from the binaries makes every
                // conversion stop at the check below.
                string execPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                // When the template is missing, the logged message is a generic "not a convertible
                // format" error, and no output file is created.
                if (!System.IO.File.Exists(System.IO.Path.Combine(execPath, m_parameter.tmpleteXMLName)))
                {
                    m_memory.Message.AddError(-1, "変換可能な形式ではありません。");
                    return false;
                }
                templateDoc.Load(System.IO.Path.Combine(execPath, m_parameter.tmpleteXMLName));
                // The header values must be placed before Save, because the detail pass below
                // reads the saved file back as text instead of using this XmlDocument.
                if (!setXML_Header(templateDoc))
                {
                    return false;
                }
                // Save overwrites OutputFile with the filled template. setXML_innerHtml depends on
                // this file already existing, so the order of these two calls cannot be swapped.
                templateDoc.Save(m_parameter.OutputFile);
                if (!setXML_innerHtml(templateDoc, comReleaser))
                {
                    return false;
                }
                return true;
            }
            catch (System.Exception e)
            {
                m_memory.Message.AddError(-1, e.ToString());
                return false;
            }
        }
        #endregion

        #region "ヘッダー部分の書き込み"
        /// <summary>
        /// ヘッダー部分の書き込み
        /// </summary>
        /// <param name="templateDoc"></param>
        /// <returns></returns>
        private bool setXML_Header(XmlDocument templateDoc)
        {
            XmlNode xmlLcd = null;

            try
            {
                // A cancellation here returns true, which is the same value as success.
                // writeXMLFile then saves the unfilled template and moves on to the detail pass.
                if ( m_memory.TrackCancel != null ) 
                {
                    if ( !m_memory.TrackCancel.Continue() )
                    {
                        return true;
                    }
                }

                // Replace acts on every "1.0" in the whole inner markup of the GI element, not
                // only on a version attribute. Any other "1.0" text in the template changes as
                // well.
                if (m_parameter.Schema == "Schema 3.0")
                {
                    xmlLcd = SelectSingleNode(templateDoc, "GI");
                    xmlLcd.InnerXml = xmlLcd.InnerXml.Replace("1.0","3.0");
                }

                if (!String.IsNullOrEmpty(m_parameter.DataName))
                {
                    // Each path step must match a child's qualified name exactly, prefix included.
                    // A missing node makes SelectSingleNode return null, and the resulting
                    // exception is caught below.
                    xmlLcd = SelectSingleNode(templateDoc, "GI/exchangeMetadata/jps:datasetCitation/jps:title");
                    xmlLcd.InnerXml = m_parameter.DataName;
                }

                if (!String.IsNullOrEmpty(m_parameter.CreateDate))
                {
                    xmlLcd = SelectSingleNode(templateDoc, "GI/exchangeMetadata/jps:datasetCitation/jps:date/jps:date");
                    // Values are assigned through InnerXml, so they are parsed as markup and not
                    // escaped. A date or name containing "<" or "&" would be read as XML.
                    xmlLcd.InnerXml = m_parameter.CreateDate;
                }

                if (!String.IsNullOrEmpty(m_parameter.MetaID))
                {
                    xmlLcd = SelectSingleNode(templateDoc, "GI/exchangeMetadata/jps:metadataCitation/jps:title");
                    // Unlike the other header fields, MetaID is appended to the template's
                    // existing title text instead of replacing it.
                    xmlLcd.InnerXml = xmlLcd.InnerXml + m_parameter.MetaID;
                }

                if (!String.IsNullOrEmpty(m_parameter.MetaCreateDate))
                {
                    xmlLcd = SelectSingleNode(templateDoc, "GI/exchangeMetadata/jps:metadataCitation/jps:date/jps:date");
                    xmlLcd.InnerXml = m_parameter.MetaCreateDate;
                }

                return true;
            }
            catch (System.Exception e)
            {
                m_memory.Message.AddError(-1, e.ToString());
                return true;
            }
        }
        #endregion

        #region "Detailの部分の書き込み"
        /// <summary>
        /// Detailの部分の書き込み
        /// </summary>
        /// <param name="templateDoc"></param>
        /// <returns></returns>
        private bool setXML_innerHtml(XmlDocument templateDoc, ComReleaser comReleaser)
        {
            try
            {
                if (m_memory.TrackCancel != null)
                {
                    if (!m_memory.TrackCancel.Continue())
                    {
                        return true;
                    }
                }
                string s = templateDoc.OuterXml.ToString();

                //要素の成立時間、消滅時間、メンテナンス日を出力する。
                ArrayList list = new ArrayList();
                // The saved file is read as Shift_JIS, one line at a time, into memory. The same
                // encoding is used to rewrite it below, so the header lines go back out
                // byte-for-byte in that encoding.
                System.IO.StreamReader sr = new System.IO.StreamReader(m_parameter.OutputFile
                                                                        , System.Text.Encoding.GetEncoding("shift_jis"));
                while (sr.Peek() > -1)
                {
                    list.Add(sr.ReadLine().ToString());
                }
                sr.Close();

                using (System.IO.StreamWriter writer = new System.IO.StreamWriter(m_parameter.OutputFile
                                                                        , false, System.Text.Encoding.GetEncoding("shift_jis")))
                {
                    //ファイルの中身から終了タグ(終了ループ条件)を除いて作る。
                    for (int i = 0; i < list.Count - 1; i++)
                    {
                        if (m_memory.TrackCancel != null)
                        {
                            if (!m_memory.TrackCancel.Continue())
                            {
                                // Cancelling mid-copy returns true, and the using block then
                                // closes a file that holds only the lines written so far.
                                return true;
                            }
                        }
                        writer.WriteLine(list[i].ToString());
                    }
                    //indicatorへの項目追加
                    string strDText = System.Environment.NewLine;//改行
                    // Combined with WriteLine, this emits an empty line followed by "<dataset>" on
                    // its own line.
                    strDText += "<dataset>";
                    writer.WriteLine(strDText);
                    // The feature elements are streamed straight into this writer. If getDetlXML
                    // fails, the file is closed without its dataset and GI closing tags.
                    if (!getDetlXML(comReleaser, writer))
                    {
                        writer.Close();
                        return false;
                    }
                    writer.WriteLine("</dataset>");
                    writer.WriteLine("</GI>");
                    writer.Close();
                }

                return true;
            }
            catch (System.Exception e)
            {
                m_memory.Message.AddError(-1, e.ToString());
                return false;
            }
        }
        #endregion

        #region "詳細情報の取得"
        /// <summary>
        /// 詳細情報の取得
        /// </summary>
        /// <returns></returns>
        private bool getDetlXML(ComReleaser comReleaser, StreamWriter w)
        {
            try
            {
                if (m_memory.TrackCancel != null)
                {
                    if (!m_memory.TrackCancel.Continue())
                    {
                        return true;
                    }
                }
                string strBasText = "";
                string strPText = "";
                string strLcdText = "";
                IFeatureClass featureClass = m_parameter.featureClassOut;
                // Passing a null filter reads every feature. With recycling set to true, the
                // cursor reuses one feature object, so pFeature is only valid until the next call
                // to NextFeature. The code uses each feature before moving on.
                IFeatureCursor fCursor = featureClass.Search(null, true);
                comReleaser.ManageLifetime(fCursor);
                IFeature pFeature;
                XMLConfig lstMemory = getMemory(this.m_parameter.DataType);
                // The common-feature configuration entry is looked up by alias. Its field list
                // decides which shared tags, such as fid, get a source field resolved.
                XMLConfig lstMemoryE = getMemory("基盤地図情報地物");
                string lstUUID = "";
                for (int i = 0; i < lstMemoryE.Fields.Count; i++)
                {
                    if (m_memory.TrackCancel != null)
                    {
                        if (!m_memory.TrackCancel.Continue())
                        {
                            return true;
                        }
                    }
                    // The UUID source field is resolved once, before the loop, by comparing name
                    // and alias case-insensitively. lstUUID stays empty when UUIDField is null or
                    // no field matches, and then uuid attributes are written empty.
                    if (lstMemoryE.Fields[i].TagName == "fid" && this.m_parameter.UUIDField != null)
                    {
                        for (int j = 0; j < featureClass.Fields.FieldCount; j++)
                        {
                            if (featureClass.Fields.get_Field(j).AliasName.ToLower() == this.m_parameter.UUIDField.ToLower() ||
                                featureClass.Fields.get_Field(j).Name.ToLower() == this.m_parameter.UUIDField.ToLower() ||
                                featureClass.Fields.get_Field(j).AliasName.ToLower() == this.m_parameter.UUIDField.ToLower() ||
                                featureClass.Fields.get_Field(j).Name.ToLower() == this.m_parameter.UUIDField.ToLower())
                            {
                                lstUUID = featureClass.Fields.get_Field(j).Name;
                                break;
                            }
                        }
                    }
                }
                string outLine = null;
                int vCnt = 0;
                // For each feature the output is built in three parts. getBaseAttribute opens the
                // feature element, this method adds the geometry body, and getAttribute closes the
                // geometry and adds the attribute tags.
                while ((pFeature = fCursor.NextFeature()) != null)
                {
                    if (m_memory.TrackCancel != null)
                    {
                        if (!m_memory.TrackCancel.Continue())
                        {
                            return true;
                        }
                    }
                    // Features with an empty shape are skipped completely: no element is written
                    // for them and their ids are not used.
                    if (!pFeature.Shape.IsEmpty)
                    {
                        vCnt++;
                        strLcdText = getBaseAttribute(comReleaser, featureClass, pFeature, lstMemory);

                        #region "geometry情報の取得"
                        //pos
                        if (featureClass.ShapeType == esriGeometryType.esriGeometryPoint)
                        {
                            IPoint gmPoint = (IPoint)pFeature.Shape;
                            // The id value is split on "_", and the number part plus 1 becomes the
                            // pos id. For example, "P1_5" gives "P1_6". A value without "_" or
                            // without a numeric second part throws, which makes the whole method
                            // return false.
                            string[] ID = pFeature.get_Value(featureClass.FindField(m_parameter.IDField)).ToString().Split("_".ToCharArray());
                            int intID = int.Parse(ID[1]);
                            intID = intID + 1;
                            strPText += "<pos id=\"";
                            strPText += ID[0] + "_" + intID.ToString();
                            strPText += "\" uuid=\"";
                            if (lstUUID != "")
                            {
                                // The geometry uuid is the feature's UUID value followed by "-g",
                                // so it stays distinct from the feature's own uuid written by
                                // getBaseAttribute.
                                strPText += pFeature.get_Value(featureClass.FindField(lstUUID)).ToString() + "-g\">";
                            }
                            else
                            {
                                strPText += "\">";
                            }
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:CRS uuidref=\"fguuid:" + m_parameter.GeographicCoordinate + ".bl\"/>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:position>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:coordinate>";
                            // Coordinates are written Y first and then X, separated by a space,
                            // using the default ToString formatting of the doubles.
                            strPText += gmPoint.Y.ToString() + " " + gmPoint.X.ToString();
                            strPText += "</jps:coordinate>";
                            strPText += System.Environment.NewLine;
                            strPText += "</jps:position>";
                            strPText += System.Environment.NewLine;
                        }
                        //loc
                        else if (featureClass.ShapeType == esriGeometryType.esriGeometryPolyline)
                        {
                            // All vertices of the polyline are listed in one LineString in
                            // collection order. A multipart line is therefore written as a single
                            // point sequence. The opening loc tag comes from getBaseAttribute, and
                            // the closing tags come from getAttribute.
                            IPointCollection gmPointCol = (IPointCollection)pFeature.Shape;
                            strPText += "<jps:segment>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:GM_LineString>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:interpolation>linear</jps:interpolation>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:controlPoint>";
                            strPText += System.Environment.NewLine;
                            for (int ii = 0; ii < gmPointCol.PointCount; ii++)
                            {
                                IPoint pPoint = gmPointCol.get_Point(ii);
                                strPText += "<jps:column>";
                                strPText += System.Environment.NewLine;
                                strPText += "<jps:direct>";
                                strPText += System.Environment.NewLine;
                                strPText += "<jps:coordinate>";
                                strPText += pPoint.Y.ToString() + " " + pPoint.X.ToString();
                                strPText += "</jps:coordinate>";
                                strPText += System.Environment.NewLine;
                                strPText += "</jps:direct>";
                                strPText += System.Environment.NewLine;
                                strPText += "</jps:column>";
                                strPText += System.Environment.NewLine;
                            }
                        }
                        else if (featureClass.ShapeType == esriGeometryType.esriGeometryPolygon)
                        {
                            IPolygon4 gmPolygon = (IPolygon4)pFeature.Shape;                            

                            IGeometryCollection gReocollection = gmPolygon.ExteriorRingBag as IGeometryCollection;
                            // Only the first exterior ring and that ring's interior rings are
                            // written. Any further exterior rings of a multipart polygon do not
                            // appear in the output.
                            IGeometry exGeo = gReocollection.get_Geometry(0);
                                
                            string[] ID = pFeature.get_Value(featureClass.FindField(m_parameter.IDField)).ToString().Split("_".ToCharArray());
                            int intID = int.Parse(ID[1]);

                            //patch                                      
                            strPText += "<jps:patch>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:GM_Polygon>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:interpolation>planar</jps:interpolation>";
                            strPText += System.Environment.NewLine;

                            // The interior ring count fixes the id layout. For an id "F4_3" with
                            // one interior ring, the area is 4, the exterior is 5, its curve is 6,
                            // the interior is 7, the interior's curve is 8 and the boundary is 3 +
                            // (1 + 1) * 2 + 2 = 9. With no interior rings the boundary gets 7.
                            int interior = gmPolygon.get_InteriorRingCount(exGeo as IRing);                            
                            strPText += "<jps:boundary id=\"";
                            intID = int.Parse(ID[1]) + ((interior + 1) * 2 + 2);
                            strPText += ID[0] + "_" + intID.ToString();
                            strPText += "\">";
                            strPText += System.Environment.NewLine;

                            strPText += "<jps:element idref=\"";
                            // The boundary lists the exterior at number + 2 and then each interior
                            // k (counting from 1) at number + 2 + 2k. These must match the ids
                            // that getAttribute gives the interior elements, so the two formulas
                            // have to change together.
                            intID = int.Parse(ID[1]) + 2;
                            strPText += ID[0] + "_" + intID.ToString();
                            strPText += "\"/>";
                            strPText += System.Environment.NewLine;

                            if (interior > 0)
                            {
                                for (int i = 0; i < interior; i++)
                                {
                                    strPText += "<jps:element idref=\"";
                                    intID = int.Parse(ID[1]) + 2 + ((i + 1) * 2);
                                    strPText += ID[0] + "_" + intID.ToString();
                                    strPText += "\"/>";
                                    strPText += System.Environment.NewLine;
                                }
                            }
                            strPText += System.Environment.NewLine;

                            //External                                               
                            strPText += "<jps:exterior id=\"";
                            intID = int.Parse(ID[1]) + 2;
                            strPText += ID[0] + "_" + intID.ToString();
                            strPText += "\">";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:orientation>+</jps:orientation>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:primitive idref=\"";
                            intID = int.Parse(ID[1]) + 2;
                            strPText += ID[0] + "_" + intID.ToString();
                            strPText += "\"/>";
                            strPText += System.Environment.NewLine;
                            
                            strPText += "<jps:generator idref=\"";
                            // The exterior curve takes number + 3, sitting between the exterior at
                            // number + 2 and the first interior at number + 4.
                            intID = int.Parse(ID[1]) + 3;
                            strPText += ID[0] + "_" + intID.ToString();
                            strPText += "\">";
                            strPText += System.Environment.NewLine;
                            
                            strPText += "<jps:GM_OrientableCurve id=\"";
                            intID = int.Parse(ID[1]) + 3;
                            strPText += ID[0] + "_" + intID.ToString();
                            strPText += "\">";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:CRS uuidref=\"fguuid:" + m_parameter.GeographicCoordinate + ".bl\"/>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:orientation>+</jps:orientation>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:primitive idref=\"";
                            intID = int.Parse(ID[1]) + 3;
                            strPText += ID[0] + "_" + intID.ToString();
                            strPText += "\"/>";
                            strPText += System.Environment.NewLine;


                            // The exterior ring's vertices are written in ring order, and for a
                            // closed ring that includes the repeated closing point. The closing
                            // tags for this segment and for the exterior are added by
                            // getAttribute.
                            IPointCollection pPCol = (IPointCollection)exGeo;

                            strPText += "<jps:segment>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:GM_LineString>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:interpolation>linear</jps:interpolation>";
                            strPText += System.Environment.NewLine;
                            strPText += "<jps:controlPoint>";
                            strPText += System.Environment.NewLine;
                            for (int ii = 0; ii < pPCol.PointCount; ii++)
                            {
                                IPoint pPoint = pPCol.get_Point(ii);
                                strPText += "<jps:column>";
                                strPText += System.Environment.NewLine;
                                strPText += "<jps:direct>";
                                strPText += System.Environment.NewLine;
                                strPText += "<jps:coordinate>";
                                strPText += pPoint.Y.ToString() + " " + pPoint.X.ToString();
                                strPText += "</jps:coordinate>";
                                strPText += System.Environment.NewLine;
                                strPText += "</jps:direct>";
                                strPText += System.Environment.NewLine;
                                strPText += "</jps:column>";
                                strPText += System.Environment.NewLine;
                            }
                        }

                        #endregion

                        // getAttribute adds the geometry closing tags and the interior rings,
                        // followed by the attribute tags and the feature's closing tag. It returns
                        // null after logging an error, and concatenating null adds nothing.
                        strBasText = getAttribute(comReleaser, featureClass, pFeature, lstMemory);
                        outLine += strLcdText;
                        outLine += System.Environment.NewLine;
                        outLine += strPText;
                        outLine += System.Environment.NewLine;
                        outLine += strBasText;
                        outLine += System.Environment.NewLine;
                        // Each feature is written as soon as it is built, and the buffers are
                        // cleared so that the next feature starts empty.
                        w.WriteLine(outLine);
                        outLine = "";
                        strLcdText = "";
                        strPText = "";
                        strBasText = "";

                    }
                }
                return true;
            }
            catch (System.Exception e)
            {
                m_memory.Message.AddError(-1, e.ToString());
                return false;
            }
        }

        #endregion
        //"指定のメモリのを取得"
        #region "指定のメモリのを取得"
        /// <summary>
        /// 指定のメモリのを取得
        /// </summary>
        /// <returns></returns>
        private XMLConfig getMemory(string MemoryNm)
        {
            // The first configuration entry whose key or AliasName equals the requested name is
            // returned, in the dictionary's enumeration order.
            foreach (string s in m_memory.manager.XMLConfig.Keys)
            {
                if (m_memory.manager.XMLConfig[s].AliasName == MemoryNm ||
                    s == MemoryNm)
                {
                    return m_memory.manager.XMLConfig[s];
                }
            }
            // A null result makes every caller that uses the entry throw, and each of those
            // callers catches, logs and fails.
            return null;
        }
        #endregion

        #region "地物情報用のBaseを取得する処理"
        /// <summary>
        /// 地物情報用のBaseを取得する処理
        /// </summary>
        private string getBaseAttribute(ComReleaser comReleaser, IFeatureClass featureClass, IFeature feature, XMLConfig lstMemory)
        {
            try
            {
                string strBasText = "";
                XMLConfig lstMemoryE = getMemory("基盤地図情報地物");

                // The element name comes from the configuration entry, and its id is the raw
                // IDField value, for example "F4_3". The geometry ids derived from that number
                // must stay consistent with it.
                strBasText = "<" + lstMemory.Name + " id=\"";
                strBasText += feature.get_Value(featureClass.FindField(m_parameter.IDField)).ToString();
                string strFieldUUID = "";
                string strFieldLfSpanFr = "";
                string strFieldLfSpanTo = "";
                string strFieldDevDate = "";
                string strFieldOrgGILvl = "";
                string strFieldOrgMDId = "";
                for (int j = 0; j < lstMemoryE.Fields.Count; j++)
                {
                    // For each shared tag in the common-feature configuration, the source field
                    // given in m_parameter is resolved to an actual field name by comparing name
                    // or alias case-insensitively. A null parameter or a name with no match leaves
                    // the matching string empty, and that tag is then written empty.
                    if (lstMemoryE.Fields[j].TagName == "fid" && this.m_parameter.UUIDField != null)
                    {
                        for (int i = 0; i < featureClass.Fields.FieldCount; i++)
                        {
                            if (featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.UUIDField.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.UUIDField.ToLower() ||
                                featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.UUIDField.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.UUIDField.ToLower())
                            {
                                strFieldUUID = featureClass.Fields.get_Field(i).Name;
                                break;
                            }
                        }
                    }
                    if (lstMemoryE.Fields[j].TagName == "lfSpanFr" && this.m_parameter.ExistenceStart != null)
                    {
                        for (int i = 0; i < featureClass.Fields.FieldCount; i++)
                        {
                            if (featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.ExistenceStart.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.ExistenceStart.ToLower() ||
                                featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.ExistenceStart.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.ExistenceStart.ToLower())
                            {
                                strFieldLfSpanFr = featureClass.Fields.get_Field(i).Name;
                                break;
                            }
                        }
                    }
                    if (lstMemoryE.Fields[j].TagName == "lfSpanTo" && this.m_parameter.ExistenceEnd != null)
                    {
                        for (int i = 0; i < featureClass.Fields.FieldCount; i++)
                        {
                            if (featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.ExistenceEnd.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.ExistenceEnd.ToLower() ||
                                featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.ExistenceEnd.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.ExistenceEnd.ToLower())
                            {
                                strFieldLfSpanTo = featureClass.Fields.get_Field(i).Name;
                                break;
                            }
                        }
                    }
                    if (lstMemoryE.Fields[j].TagName == "devDate" && this.m_parameter.MaintenanceDate != null)
                    {
                        for (int i = 0; i < featureClass.Fields.FieldCount; i++)
                        {
                            if (featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.MaintenanceDate.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.MaintenanceDate.ToLower() ||
                                featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.MaintenanceDate.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.MaintenanceDate.ToLower())
                            {
                                strFieldDevDate = featureClass.Fields.get_Field(i).Name;
                                break;
                            }
                        }
                    }
                    if (lstMemoryE.Fields[j].TagName == "orgGILvl" && this.m_parameter.MapLevel != null)
                    {
                        for (int i = 0; i < featureClass.Fields.FieldCount; i++)
                        {
                            if (featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.MapLevel.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.MapLevel.ToLower() ||
                                featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.MapLevel.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.MapLevel.ToLower())
                            {
                                strFieldOrgGILvl = featureClass.Fields.get_Field(i).Name;
                                break;
                            }
                        }
                    }
                    if (lstMemoryE.Fields[j].TagName == "orgMDId" && this.m_parameter.MetaIDField != null)
                    {
                        for (int i = 0; i < featureClass.Fields.FieldCount; i++)
                        {
                            if (featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.MetaIDField.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.MetaIDField.ToLower() ||
                                featureClass.Fields.get_Field(i).AliasName.ToLower() == this.m_parameter.MetaIDField.ToLower() ||
                                featureClass.Fields.get_Field(i).Name.ToLower() == this.m_parameter.MetaIDField.ToLower())
                            {
                                strFieldOrgMDId = featureClass.Fields.get_Field(i).Name;
                                break;
                            }
                        }
                    }
                }
                // The uuid attribute is closed even when no UUID field was resolved, so the
                // opening tag always stays well formed.
                strBasText += "\" uuid=\"";
                if (strFieldUUID != "")
                {
                    strBasText += feature.get_Value(featureClass.FindField(strFieldUUID)).ToString() + "\">";
                }
                else
                {
                    strBasText += "\">";
                }
                strBasText += System.Environment.NewLine;
                if (strFieldUUID != "")
                {
                    strBasText += "<fid>" + feature.get_Value(featureClass.FindField(strFieldUUID)).ToString();
                }
                else
                {
                    strBasText += "<fid>";
                }
                strBasText += "</fid>";
                strBasText += System.Environment.NewLine;
                // The lifespan start, lifespan end and maintenance dates are each wrapped in
                // position and date8601 elements. The field value is inserted exactly as ToString
                // returns it, with no date formatting or XML escaping.
                strBasText += "<lfSpanFr>";
                strBasText += System.Environment.NewLine;
                strBasText += "<jps:position>";
                strBasText += System.Environment.NewLine;
                strBasText += "<jps:date8601>";
                if (strFieldLfSpanFr != "")
                {
                    strBasText += feature.get_Value(featureClass.FindField(strFieldLfSpanFr)).ToString();
                }
                strBasText += "</jps:date8601>";
                strBasText += System.Environment.NewLine;
                strBasText += "</jps:position>";
                strBasText += System.Environment.NewLine;
                strBasText += "</lfSpanFr>";
                strBasText += System.Environment.NewLine;
                strBasText += "<lfSpanTo>";
                strBasText += System.Environment.NewLine;
                strBasText += "<jps:position>";
                strBasText += System.Environment.NewLine;
                strBasText += "<jps:date8601>";
                if (strFieldLfSpanTo != "")
                {
                    strBasText += feature.get_Value(featureClass.FindField(strFieldLfSpanTo)).ToString();
                }
                strBasText += "</jps:date8601>";
                strBasText += System.Environment.NewLine;
                strBasText += "</jps:position>";
                strBasText += System.Environment.NewLine;
                strBasText += "</lfSpanTo>";
                strBasText += System.Environment.NewLine;
                strBasText += "<devDate>";
                strBasText += System.Environment.NewLine;
                strBasText += "<jps:position>";
                strBasText += System.Environment.NewLine;
                strBasText += "<jps:date8601>";
                if (strFieldDevDate != "")
                {
                    strBasText += feature.get_Value(featureClass.FindField(strFieldDevDate)).ToString();
                }
                strBasText += "</jps:date8601>";
                strBasText += System.Environment.NewLine;
                strBasText += "</jps:position>";
                strBasText += System.Environment.NewLine;
                strBasText += "</devDate>";
                strBasText += System.Environment.NewLine;
                strBasText += "<orgGILvl>";
                if (strFieldOrgGILvl != "")
                {
                    strBasText += feature.get_Value(featureClass.FindField(strFieldOrgGILvl)).ToString();
                }
                strBasText += "</orgGILvl>";
                strBasText += System.Environment.NewLine;
                strBasText += "<orgMDId>";
                if (strFieldOrgMDId != "")
                {
                    strBasText += feature.get_Value(featureClass.FindField(strFieldOrgMDId)).ToString();
                }
                strBasText += "</orgMDId>";
                strBasText += System.Environment.NewLine;
                // Points get no opening tag here, because getDetlXML writes the pos element
                // itself. Polylines open a loc element and polygons open an area element.
                if (featureClass.ShapeType != esriGeometryType.esriGeometryPoint)
                {
                    if (featureClass.ShapeType == esriGeometryType.esriGeometryPolyline)
                    {
                        strBasText += "<loc id=\"";
                    }
                    else
                    {
                        strBasText += "<area id=\"";
                    }
                    //<area id="F4_3">
                    int id = 0;
                    String[] ID = new string[1];
                    // The geometry id is the id number plus 1, for example "F4_3" gives "F4_4",
                    // and the primitive idref below repeats it. When IDField is not a field of the
                    // class, the id part is left out of the id attribute.
                    if (featureClass.FindField(m_parameter.IDField) != -1)
                    {
                        ID = feature.get_Value(featureClass.FindField(m_parameter.IDField)).ToString().Split("_".ToCharArray());
                        id = int.Parse(ID[1]);
                        id = id + 1;
                        strBasText += ID[0] + "_" + id.ToString();
                    }
                    strBasText += "\" uuid=\"";
                    if (strFieldUUID != "")
                    {
                        strBasText += feature.get_Value(featureClass.FindField(strFieldUUID)).ToString() + "-g\">";
                    }
                    else
                    {
                        strBasText += "\">";
                    }
                    strBasText += System.Environment.NewLine;
                    strBasText += "<jps:CRS uuidref=\"fguuid:" + m_parameter.GeographicCoordinate + ".bl\"/>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "<jps:orientation>+</jps:orientation>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "<jps:primitive idref=\"";
                    if (ID[0] != "")
                    {
                        strBasText += ID[0] + "_" + id.ToString();
                    }
                    strBasText += "\" />";
                    strBasText += System.Environment.NewLine;
                }
                return strBasText;
            }
            catch (System.Exception e)
            {
                m_memory.Message.AddError(-1, e.ToString());
                // On an exception, the error is logged and null is returned. getDetlXML then
                // carries on with an output line that lacks this opening part.
                return null;
            }
        }

        #endregion

        #region "属性情報取得の処理"
        /// <summary>
        /// 属性情報取得の処理
        /// </summary>
        private string getAttribute(ComReleaser comReleaser, IFeatureClass featureClass, IFeature feature, XMLConfig lstMemory)
        {
            try
            {
                string strBasText = "";
                
                //create end Text
                #region "属性情報用の終了文字を作成"
                if (featureClass.ShapeType == esriGeometryType.esriGeometryPoint)
                {
                    // This closes the pos element opened in getDetlXML. Points have no further
                    // geometry to close.
                    strBasText = "</pos>";
                    strBasText += System.Environment.NewLine;
                }
                else if (featureClass.ShapeType == esriGeometryType.esriGeometryPolyline)
                {
                    // This closes the nesting that getDetlXML opened and also the loc element
                    // opened by getBaseAttribute.
                    strBasText = "</jps:controlPoint>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:GM_LineString>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:segment>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</loc>";
                    strBasText += System.Environment.NewLine;
                }
                else if (featureClass.ShapeType == esriGeometryType.esriGeometryPolygon)
                {
                    // These tags close the exterior ring's segment, curve, generator and exterior.
                    // The interior rings must come after this point and before the boundary
                    // closes.
                    strBasText = "</jps:controlPoint>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:GM_LineString>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:segment>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:GM_OrientableCurve>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:generator>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:exterior>";
                    strBasText += System.Environment.NewLine;

                    IPolygon4 gmPolygon = (IPolygon4)feature.Shape;
                    IGeometryCollection exRinCol = gmPolygon.ExteriorRingBag as IGeometryCollection;
                    IGeometry exGeo = exRinCol.get_Geometry(0);

                    int interior = gmPolygon.get_InteriorRingCount(exGeo as IRing);
                    if (interior > 0)
                    {
                        // Interior rings are taken from the same first exterior ring that
                        // getDetlXML used, so the counts and ids match what the boundary element
                        // refers to.
                        IGeometryBag ovrRingBag = gmPolygon.get_InteriorRingBag(exGeo as IRing);
                        IGeometryCollection ovrRingCol = ovrRingBag as IGeometryCollection;
                        string[] ID = feature.get_Value(featureClass.FindField(m_parameter.IDField)).ToString().Split("_".ToCharArray());
                        int intID = int.Parse(ID[1]);

                        for (int i = 0; i < interior; i++)
                        {
                            IPointCollection pPCol = (IPointCollection)ovrRingCol.get_Geometry(i);
                            strBasText += "<jps:interior id=\"";
                            // Interior k (counting from 1) gets id number + 2 + 2k, and its curve
                            // gets number + 3 + 2k. For "F4_3", the first interior is "F4_7" and
                            // its curve is "F4_8", which matches the element idrefs written in
                            // getDetlXML.
                            intID = int.Parse(ID[1]) + 2 + ((i + 1) * 2);
                            strBasText += ID[0] + "_" + intID.ToString();
                            strBasText += "\">";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:orientation>+</jps:orientation>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:primitive idref=\"";
                            intID = int.Parse(ID[1]) + 2 + ((i + 1) * 2);
                            strBasText += ID[0] + "_" + intID.ToString();
                            strBasText += "\"/>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:generator idref=\"";
                            intID = int.Parse(ID[1]) + 3 + ((i + 1) * 2);
                            strBasText += ID[0] + "_" + intID.ToString();
                            strBasText += "\">";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:GM_OrientableCurve id=\"";
                            intID = int.Parse(ID[1]) + 3 + ((i + 1) * 2);
                            strBasText += ID[0] + "_" + intID.ToString();
                            strBasText += "\">";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:CRS uuidref=\"fguuid:" + m_parameter.GeographicCoordinate + ".bl\"/>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:orientation>+</jps:orientation>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:primitive idref=\"";
                            intID = int.Parse(ID[1]) + 3 + ((i + 1) * 2);
                            strBasText += ID[0] + "_" + intID.ToString();
                            strBasText += "\"/>";
                            strBasText += System.Environment.NewLine;

                            strBasText += "<jps:segment>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:GM_LineString>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:interpolation>linear</jps:interpolation>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "<jps:controlPoint>";
                            strBasText += System.Environment.NewLine;
                            for (int ii = 0; ii < pPCol.PointCount; ii++)
                            {
                                IPoint pPoint = pPCol.get_Point(ii);
                                strBasText += "<jps:column>";
                                strBasText += System.Environment.NewLine;
                                strBasText += "<jps:direct>";
                                strBasText += System.Environment.NewLine;
                                strBasText += "<jps:coordinate>";
                                strBasText += pPoint.Y.ToString() + " " + pPoint.X.ToString();
                                strBasText += "</jps:coordinate>";
                                strBasText += System.Environment.NewLine;
                                strBasText += "</jps:direct>";
                                strBasText += System.Environment.NewLine;
                                strBasText += "</jps:column>";
                                strBasText += System.Environment.NewLine;
                            }
                            strBasText += "</jps:controlPoint>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "</jps:GM_LineString>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "</jps:segment>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "</jps:GM_OrientableCurve>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "</jps:generator>";
                            strBasText += System.Environment.NewLine;
                            strBasText += "</jps:interior>";
                            strBasText += System.Environment.NewLine;
                        }
                    }
                    // The boundary, polygon, patch and area are closed only after every interior
                    // ring has been written.
                    strBasText += "</jps:boundary>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:GM_Polygon>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</jps:patch>";
                    strBasText += System.Environment.NewLine;
                    strBasText += "</area>";
                    strBasText += System.Environment.NewLine;
                }
                #endregion

                //属性サインを作る
                #region "属性サインを作る"
                for(int i=0;i< lstMemory.Fields.Count;i++)
                {
                    string strFld = "";
                    string strTag = lstMemory.Fields[i].TagName;
                    // A configuration field is matched when a feature-class field's name or alias
                    // equals either the configured FieldName or the TagName, ignoring case. The
                    // first such field wins. Entries with a null FieldName are not matched at all.
                    if (lstMemory.Fields[i].FieldName != null)
                    {
                        for (int j = 0; j < featureClass.Fields.FieldCount; j++)
                        {
                            if (featureClass.Fields.get_Field(j).AliasName.ToLower() == lstMemory.Fields[i].FieldName.ToLower() ||
                                featureClass.Fields.get_Field(j).Name.ToLower() == lstMemory.Fields[i].FieldName.ToLower()||
                                featureClass.Fields.get_Field(j).AliasName.ToLower() == lstMemory.Fields[i].TagName.ToLower() ||
                                featureClass.Fields.get_Field(j).Name.ToLower() == lstMemory.Fields[i].TagName.ToLower())
                            {
                                strFld = featureClass.Fields.get_Field(j).Name;
                                break;
                            }
                        }
                    }
                    // FindField must return more than zero, so the field at position 0 is never
                    // written. Neither is an unresolved name or a field named "pos".
                    if (strFld != null && strFld.ToLower() != "pos" && featureClass.FindField(strFld) > 0)
                    {
                        // The value is escaped with SecurityElement.Escape, so characters such as
                        // "&" and "<" become entities. The tag itself comes straight from the
                        // configuration.
                        strBasText += "<" + strTag + ">" + System.Security.SecurityElement.Escape(feature.get_Value(featureClass.FindField(strFld)).ToString());
                        strBasText += "</" + strTag + ">";
                        strBasText += System.Environment.NewLine;
                    }
                }
                //強制規定で終了文字を付ける
                strBasText += "</" + lstMemory.Name + ">";
                strBasText += System.Environment.NewLine;
                #endregion
                return strBasText;
            }
            catch (System.Exception e)
            {
                m_memory.Message.AddError(-1, e.ToString());
                return null;
            }
        }
        #endregion

        #region "FeatureClass取得の処理"
        /// <summary>
        /// FeatureClass取得の処理
        /// </summary>
        private static IFeatureClass OpenFeatureClass
            (string stringWorkspace, string stringFeatureClass)
        {
            // Create a workspace name.
            IWorkspaceName workspaceName =
                new WorkspaceName() as IWorkspaceName;
            // Builds name objects for a shapefile workspace at the given path and a feature class
            // within it, then opens the class through IName.Open. Failures propagate to the
            // caller, because nothing is caught here.
            workspaceName.PathName = stringWorkspace;
            workspaceName.WorkspaceFactoryProgID =
                "esriDataSourcesFile.ShapefileWorkspaceFactory";

            // Create a dataset name.
            IDatasetName featureClassName =
                new FeatureClassName() as IDatasetName;
            featureClassName.Name = stringFeatureClass;
            featureClassName.WorkspaceName = workspaceName;

            // This does the actual open.
            IName name = (IName)featureClassName;
            return (IFeatureClass)name.Open();
        }
        #endregion

        #region "noteネームの取得"
        /// <summary>
        /// noteネームの取得
        /// </summary>
        private XmlNode SelectSingleNode(XmlNode node, string xPath)
        {
            //XPathクエリを/で区切った、ノード名の配列にする
            string[] names = xPath.Split("/".ToCharArray());

            // The path is walked one segment at a time from the given node, taking the first child
            // whose Name equals the segment. Names keep their prefix, as in "jps:title", and the
            // comparison is case-sensitive.
            XmlNode parentNode = node;
            XmlNode childNode = null;
            for (int nodeIndex = 0; nodeIndex < names.Length; nodeIndex++)
            {
                // Empty segments, such as those produced by leading, trailing or doubled slashes,
                // are skipped.
                if (names[nodeIndex].Length > 0)
                {
                    childNode = null;
                    //親ノードを順次たどっていく
                    for (int i = 0; i < parentNode.ChildNodes.Count; i++)
                    {
                        //ノード名がnames[nodeIndex]と一致すれば子ノードを取得して、抜ける
                        if (parentNode.ChildNodes[i].Name == names[nodeIndex])
                        {
                            //最後のノードでない時は親ノードを切り替える
                            childNode = parentNode.ChildNodes[i] as XmlElement;
                            // A matching child that is not an element becomes null through the
                            // cast, so it is treated as not found, and the method returns null for
                            // the whole path.
                            break;
                        }
                    }
                    //子ノードがnullであれば、見つからなかったと言うこと
                    if (childNode == null)
                        return null;
                    else
                        parentNode = childNode;
                }

            }
            // When a path contains no non-empty segments, the result is null and not the starting
            // node.
            return childNode;
        }

        #endregion

    }
    #endregion
}

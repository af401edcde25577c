/*
 * Public entry point around one DMImporter. Property setters and the two Execute overloads copy
 * settings into it and run it. ReadDataSprf, ReadDataMID, ReadDataVer, Check3D and CheckJIS open
 * their own readers to inspect a file before import. Check3D gathers the record kinds that carry Z
 * for Layers3D, and CheckJIS picks an InLang value. GPMessages and Logger are static, so all
 * instances and all importer warnings share the same sinks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace OBVOZO.ArcGIS.DMImporter
{
    /// <summary>
    /// DM 取込の入口。取込は DMImporter ストラテジに渡し、ファイルの判別 (図郭の値、3次元、文字コード) はここで行う
    /// </summary>
    public class Importer : IDisposable
    {
        #region Field

        /// <summary>
        /// One importer is reused for every Execute, so names created by the first file stay known
        /// while later files are imported.
        /// </summary>
        private DMImporter m_pImporter = new DMImporter();

        #endregion

        #region Properties

        /// <summary>メッセージ出力先 (全インスタンスで共有)</summary>
        public static IGPMessages GPMessages { get; set; }

        /// <summary>ログ出力先 (全インスタンスで共有)</summary>
        public static clsLog Logger { get; set; }

        /// <summary>入力文字コード (SJIS / JIS)</summary>
        public string InLang
        {
            // InLang and the layer folders are reached through the strategy interface.
            get { return ((IStrategyImporter)m_pImporter).InLang; }
            set { ((IStrategyImporter)m_pImporter).InLang = value; }
        }

        /// <summary>レイヤ テンプレートのフォルダ</summary>
        public string InLayerFolder
        {
            get { return ((IStrategyImporter)m_pImporter).InLayerFolder; }
            set { ((IStrategyImporter)m_pImporter).InLayerFolder = value; }
        }

        /// <summary>レイヤ ファイルの出力フォルダ (空の場合は出力しない)</summary>
        public string OutLayerFolder
        {
            get { return ((IStrategyImporter)m_pImporter).OutLayerFolder; }
            set { ((IStrategyImporter)m_pImporter).OutLayerFolder = value; }
        }

        /// <summary>図形区分 99 にシンボルを適用</summary>
        public bool Kbn99
        {
            get { return m_pImporter.Kbn99; }
            set { m_pImporter.Kbn99 = value; }
        }

        /// <summary>注記の縁取りサイズ (0 は縁取りなし)</summary>
        public double MaskSize
        {
            get { return m_pImporter.MaskSize; }
            set { m_pImporter.MaskSize = value; }
        }

        /// <summary>3次元で作成する記録の種類 (Check3D で集める)</summary>
        public IList<string> Layers3D
        {
            get { return m_pImporter.Layers3D; }
            set { m_pImporter.Layers3D = value; }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// 測地成果識別コードを返す (読めない場合は 0)
        /// </summary>
        public int ReadDataSprf(string strFile)
        {
            // Returns 0 when no M record can be read.
            clsDM pDM = ReadHeader(strFile);
            if (pDM == null) return 0;
            return pDM.m_M.shtSprfCd;
        }

        /// <summary>
        /// 図郭識別番号を返す (読めない場合は空)
        /// </summary>
        public string ReadDataMID(string strFile)
        {
            clsDM pDM = ReadHeader(strFile);
            if (pDM == null) return "";
            return pDM.m_M.strId;
        }

        /// <summary>
        /// データバージョンを返す (読めない場合は 0)
        /// </summary>
        public int ReadDataVer(string strFile)
        {
            clsDM pDM = ReadHeader(strFile);
            if (pDM == null) return 0;
            return pDM.m_M.shtVer;
        }

        /// <summary>
        /// 3次元座標の記録を調べる
        /// <para>blMsg が true の場合は 3次元の記録ごとにメッセージを、false の場合は記録の種類 (重複なし) を lstLayers に追加する</para>
        /// </summary>
        /// <returns>最後まで読めた場合 true</returns>
        public bool Check3D(string strFile, bool blMsg, ref IList<string> lstLayers)
        {
            // A separate reader, so the check does not disturb an import in progress.
            clsDM pDM = new clsDM();
            pDM.InLang = InLang;
            try
            {
                pDM.OpenRead(strFile);
                while (pDM.ReadLine(true))
                {
                    string strType = pDM.ReadDataType();
                    int intRet = pDM.ReadData(strType);
                    // 記録の途中でファイルが終わった
                    if (intRet < 0 && strType != "M") return false;

                    if (pDM.HasZ(strType))
                    {
                        // With blMsg each Z record adds a line-numbered message; otherwise each
                        // kind is added once, giving a list Layers3D can use directly.
                        if (blMsg)
                            lstLayers.Add(pDM.PosRead.ToString() + "行目: " + strType + " 3次元座標");
                        else if (!lstLayers.Contains(strType))
                            lstLayers.Add(strType);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // The reader is closed whether the scan ends normally, returns early or throws.
                pDM.CloseRead();
            }
            return true;
        }

        /// <summary>
        /// 文字コードを調べる
        /// <para>0x80 以上のバイトがあれば "SJIS"、7ビットだけで地図名称か漢字注記があれば "JIS"、どちらでもなければ空</para>
        /// </summary>
        public string CheckJIS(string strFile)
        {
            // Any byte of 0x80 or above settles the answer without parsing the file.
            foreach (byte b in File.ReadAllBytes(strFile))
            {
                if (b >= 0x80) return "SJIS";
            }

            bool blText = false;
            clsDM pDM = new clsDM();
            // A file of 7-bit bytes only is parsed with the SJIS setting to look for text.
            pDM.InLang = "SJIS";
            try
            {
                pDM.OpenRead(strFile);
                // Stops at the first map title or annotation text found.
                while (!blText && pDM.ReadLine(true))
                {
                    string strType = pDM.ReadDataType();
                    pDM.ReadData(strType);
                    if (strType == "M" && !string.IsNullOrEmpty(pDM.m_M.strTitle)) blText = true;
                    // Only E7 records whose annotation flag is 1 and that hold text count.
                    if (strType == "E7" && pDM.m_E7.shtAntKbn == 1 && !string.IsNullOrEmpty(pDM.m_E7.strText)) blText = true;
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                pDM.CloseRead();
            }
            // An empty result means the file holds none of the text checked for.
            return blText ? "JIS" : "";
        }

        /// <summary>
        /// 取込実行 (パーソナル/ファイル ジオデータベース、SDE 接続ファイル)
        /// </summary>
        /// <param name="strInFile">DMファイル</param>
        /// <param name="strOutWS">出力ワークスペースのパス</param>
        /// <param name="OutType">出力種類</param>
        /// <param name="pSR">空間参照</param>
        /// <param name="strOutName">出力データ名 (空の場合は "dm" + 図郭識別番号)</param>
        /// <param name="blFirst">先頭ファイル (false: 先頭ファイルが作ったデータに追加する)</param>
        public bool Execute(string strInFile, string strOutWS, OutTypeEnum OutType, ISpatialReference pSR, string strOutName, bool blFirst)
        {
            // OutDS and OutFC get the same name; an empty name lets the importer build one from
            // the map-sheet id.
            IStrategyImporter pStrategy = m_pImporter;
            pStrategy.InFile = strInFile;
            pStrategy.OutWS = strOutWS;
            pStrategy.OutWSP = null;
            pStrategy.OutType = OutType;
            pStrategy.OutPrj = pSR;
            pStrategy.OutDS = strOutName;
            pStrategy.OutFC = strOutName;
            m_pImporter.First = blFirst;
            return pStrategy.Execute();
        }

        /// <summary>
        /// 取込実行 (SDE 接続プロパティ)
        /// </summary>
        public bool Execute(string strInFile, IPropertySet pOutProps, ISpatialReference pSR, string strOutName, bool blFirst)
        {
            IStrategyImporter pStrategy = m_pImporter;
            pStrategy.InFile = strInFile;
            // An empty OutWS makes the importer connect with the property set.
            pStrategy.OutWS = "";
            pStrategy.OutWSP = pOutProps;
            pStrategy.OutType = OutTypeEnum.OUT_SDE;
            pStrategy.OutPrj = pSR;
            pStrategy.OutDS = strOutName;
            pStrategy.OutFC = strOutName;
            m_pImporter.First = blFirst;
            return pStrategy.Execute();
        }

        /// <summary>
        /// 開いたままのワークスペースを閉じる
        /// </summary>
        public void Dispose()
        {
            // Reset closes the workspace, which matters when Execute threw before its own Reset.
            m_pImporter.Reset();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// 最初の図郭記録まで読む (読めない場合は null)
        /// </summary>
        private clsDM ReadHeader(string strFile)
        {
            // Scans until the first M record that ReadData does not reject as unsupported,
            // including one read with -1.
            clsDM pDM = new clsDM();
            pDM.InLang = InLang;
            try
            {
                pDM.OpenRead(strFile);
                while (pDM.ReadLine(true))
                {
                    string strType = pDM.ReadDataType();
                    // The reader is returned after the finally block has closed it; callers only
                    // read its parsed M values.
                    if (pDM.ReadData(strType) != 0 && strType == "M") return pDM;
                }
                return null;
            }
            catch (Exception)
            {
                // 検証中に呼ばれるため、読めないファイルは値なしとする
                return null;
            }
            finally
            {
                // Runs before the reader is returned, so the file is never left open.
                pDM.CloseRead();
            }
        }

        #endregion
    }
}

/*
 * Adds an ArcGIS geoprocessing tool that exports geodatabase tables and feature classes to
 * 地籍フォーマット2000 files. ParameterInfo defines eleven parameters: a required HED table, nine optional
 * dataset names picked from coded-value lists, and a required output file. When the HED table
 * changes, Validate rebuilds those nine lists from the HED table's workspace and fills in default
 * names derived from the HED name. Execute gathers the chosen names into a Hashtable keyed by
 * kind, works out the workspace type and passes everything to the Exporter. Execute depends on
 * m_strHED and m_Parameters, which are set in Validate, so Validate must run first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

using ESRI.ArcGIS;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geometry;

namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// ジオデータベース ⇒ 地籍フォーマット2000
    /// </summary>
    public class ChisekiExporterFunction  : IGPFunction
    {
        #region "Private member variable"

        /// <summary>
        /// Parameter definitions cached by the first Validate call and passed to InternalValidate
        /// in both Validate and Execute.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Tool name returned by Name and used by FullName to look the tool up in the function
        /// factory, so both must agree.
        /// </summary>
        private string m_ToolName = "Geodatabasetochiseki2000";
        private string m_MetaDataFile = "Geodatabasetochiseki2000.xml";
        private IGPUtilities3 m_GPUtilities = null;
        /// <summary>
        /// HED table path seen by the last Validate call. Domains are rebuilt only when the HED
        /// value differs from it, and Execute takes the HED file name from it.
        /// </summary>
        private string m_strHED = "";
        #endregion

        #region "constructor and descructor"

        /// <summary>
        /// Constructor for the sample
        /// </summary>
        public ChisekiExporterFunction()
        {
            // GPUtilities is created here; the finalizer releases it.
            Type type = typeof(GPUtilitiesClass);
            // The GP utilities object is created once per tool instance and shared by Validate and
            // Execute.
            m_GPUtilities = (IGPUtilities3)Activator.CreateInstance(type);

        }
        ~ChisekiExporterFunction()
        {
            // Releases the COM reference only if it really is a COM object; otherwise it is left
            // to garbage collection.
            if (Marshal.IsComObject(m_GPUtilities)) Marshal.ReleaseComObject(m_GPUtilities);
        }
        #endregion

        #region IGPFunction Members

        /// <summary>
        /// ツールの名前を返します。   Return tool name.
        /// </summary>
        public string Name
        {
            get { return m_ToolName; }
        }
        /// <summary>
        /// ツールの表示名を返します。Return tool display name.
        /// </summary>
        public string DisplayName
        {
            get { return "ジオデータベース → 地籍フォーマット2000 （Geodatabase to chiseki2000）";}
        }

        /// <summary>
        /// ツールの入力引数を返します。 Return tool parameters.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IGPParameterEdit3 pParam;
                // A new array is built on every get, so Validate caches one copy in m_Parameters.
                // The order of the Add calls fixes the indexes 0–10 that Validate and Execute read
                // by position.
                IArray pParamArray = new ESRI.ArcGIS.esriSystem.ArrayClass();

                // 入力テーブル（地区別情報データ HED_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new DETableTypeClass();
                pParam.Value = new DETableClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力テーブル（地区別情報データ HED_xxx）";
                pParam.Name = "input_tblHED";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                IGPDatasetDomain pDS = new GPDatasetDomainClass();
                pDS.AddType(esriDatasetType.esriDTTable);
                // The dataset domain limits the HED parameter to tables; its workspace becomes the
                // source for all other inputs.
                pParam.Domain = (IGPDomain)pDS;
                pParamArray.Add(pParam);

                // 入力フィーチャクラス（地図番号情報データ MAP_xxx）
                pParam = new GPParameterClass();
                // Each of parameters 1–9 is a plain string with an empty coded-value domain.
                // Validate later fills in the dataset names that can be chosen, so the user picks
                // names rather than paths.
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力フィーチャクラス（地図番号情報データ MAP_xxx）";
                pParam.Name = "input_fcMAP";
                // All nine dataset parameters are optional; Execute passes on only those that are
                // non-empty.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);
 
                // 入力フィーチャクラス（筆界点情報データ PNT_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力フィーチャクラス（筆界点情報データ PNT_xxx）";
                pParam.Name = "input_fcPNT";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);
 
                // 入力フィーチャクラス（筆・長狭物図形情報データ POL_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力フィーチャクラス（筆・長狭物図形情報データ POL_xxx）";
                pParam.Name = "input_fcPOL";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);
 
                // 入力テーブル（筆属性情報属性データ ATR_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力テーブル（筆属性情報属性データ ATR_xxx）";
                pParam.Name = "input_tblATR";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);
 
                // 入力テーブル（共有者情報データ COS_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力テーブル（共有者情報データ COS_xxx）";
                pParam.Name = "input_tblCOS";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);
 
                // 入力テーブル（筆界未定構成筆属性情報データ UND_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力テーブル（筆界未定構成筆属性情報データ UND_xxx）";
                pParam.Name = "input_tblUND";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);
 
                // 入力フィーチャクラス（仮行政界線情報データ LIN_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力フィーチャクラス（仮行政界線情報データ LIN_xxx）";
                pParam.Name = "input_fcLIN";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);

                // 入力フィーチャクラス（図根点等情報データ TCP_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力フィーチャクラス（図根点等情報データ TCP_xxx）";
                pParam.Name = "input_fcTCP";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);

                // 入力テーブル（国土調査登記情報データ TXT_xxx）
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Domain = new GPCodedValueDomainClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力テーブル（国土調査登記情報データ TXT_xxx）";
                pParam.Name = "input_tblTXT";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                pParamArray.Add(pParam);

                // 出力地籍ファイル
                pParam = new GPParameterClass();
                // Output is a file parameter at index 10. Validate checks it for an existing
                // ".hed" file.
                pParam.DataType = new DEFileTypeClass();
                pParam.Value = new DEFileClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                pParam.DisplayName = "出力地籍ファイル";
                pParam.Name = "output_file";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pParamArray.Add(pParam);

                return pParamArray;
            }
        }
        /// <summary>
        ///  実行時に入力値の状態をチェックし，評価を行います．Validate
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="updateValues"></param>
        /// <param name="envMgr"></param>
        /// <returns></returns>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            // パラメータ構成の取得
            if (m_Parameters == null)
                m_Parameters = ((IGPFunction)this).ParameterInfo;

            // 処理結果
            IGPMessages pMessages = new GPMessagesClass();
            // One message slot per parameter, so errors can be attached to a parameter by its
            // index through ReplaceError.
            pMessages.InitializeMessages(paramvalues.Count);

            // HED テーブル以外のパラメータのドメインを設定する際の識別子
            List<string> pFeatureDsID = new List<string>() { "MAP", "PNT", "POL", "ATR", "COS", "UND", "LIN", "TCP", "TXT" };

            // 地区別情報テーブル（HED）パラメータ
            IGPParameter pParamHED = (IGPParameter)paramvalues.get_Element(0);
            IGPValue pValueHED = pParamHED.Value;
            // Domains are rebuilt only when the HED value changes. Otherwise the values the user
            // set on parameters 1–9 are left alone and go straight to internal validation.
            if (m_strHED != pValueHED.GetAsText())
            {
                m_strHED = pValueHED.GetAsText();
                if (!string.IsNullOrEmpty(m_strHED))
                {
                    // Opens the HED table to reach its workspace. Every domain below lists
                    // datasets from this one workspace.
                    IDataset pHEDDataset = m_GPUtilities.OpenDataset(pValueHED);
                    IWorkspace pWorkspace = pHEDDataset.Workspace;
                    if (pWorkspace.Type == esriWorkspaceType.esriLocalDatabaseWorkspace)
                    {
                        // A local database workspace whose path ends in ".mdb" (any case) is
                        // rejected with an error on parameter 0.
                        if (pWorkspace.PathName.EndsWith(".mdb", StringComparison.CurrentCultureIgnoreCase))
                        {
                            pMessages.ReplaceError(0, -1, "パーソナルジオデータベースは使用できません:" + pWorkspace.PathName);
                            // Resetting the cache means the same HED value is checked again on the
                            // next call instead of being skipped. Returning here skips internal
                            // validation.
                            m_strHED = "";
                            return pMessages;
                        }
                    }

                    // Three enumerations are read once and Reset before each of the nine passes,
                    // so one enumeration serves every parameter.
                    IEnumDataset pDSEnum = pWorkspace.get_Datasets(esriDatasetType.esriDTFeatureDataset);
                    IEnumDataset pfcEnum = pWorkspace.get_Datasets(esriDatasetType.esriDTFeatureClass);
                    IEnumDataset ptblEnum = pWorkspace.get_Datasets(esriDatasetType.esriDTTable);
                    // intIdx runs from 1 to 9, covering the parameters between HED (0) and the
                    // output file (10).
                    for (int intIdx = 1; intIdx <= pFeatureDsID.Count; intIdx++)
                    {
                        pParamHED = (IGPParameter)paramvalues.get_Element(intIdx);
                        pValueHED = pParamHED.Value;
                        IGPParameterEdit3 paramEditHED = (IGPParameterEdit3)pParamHED;
                        IGPCodedValueDomain cVDHED = new GPCodedValueDomainClass();

                        // フィーチャクラスのパラメータの場合、ジオメトリタイプの一致するフィーチャクラスでドメインを構成
                        if (pFeatureDsID[intIdx - 1] == "MAP" || pFeatureDsID[intIdx - 1] == "PNT" ||
                            pFeatureDsID[intIdx - 1] == "POL" || pFeatureDsID[intIdx - 1] == "LIN" || pFeatureDsID[intIdx - 1] == "TCP")
                        {
                            // Root-level feature classes are listed first. Feature classes inside
                            // feature datasets are added by the loop below.
                            pfcEnum.Reset();
                            IDataset pDataset = pfcEnum.Next();
                            while (pDataset != null)
                            {
                                IFeatureClass fc = (IFeatureClass)pDataset;
                                // MAP, POL はポリゴン、LIN はポリライン、それ以外はポイント
                                esriGeometryType geoType = esriGeometryType.esriGeometryPoint;
                                // The required geometry follows from the kind. MAP and POL need
                                // polygons, LIN needs polylines, PNT and TCP need points. Only
                                // feature classes of that shape type are offered.
                                if (pFeatureDsID[intIdx - 1] == "MAP" || pFeatureDsID[intIdx - 1] == "POL")
                                    geoType = esriGeometryType.esriGeometryPolygon;
                                else if (pFeatureDsID[intIdx - 1] == "LIN")
                                    geoType = esriGeometryType.esriGeometryPolyline;
                                if (fc.ShapeType == geoType)
                                {
                                    cVDHED.AddStringCode(pDataset.Name, pDataset.Name);
                                }
                                pDataset = pfcEnum.Next();
                            }

                            // Goes into each feature dataset so that nested feature classes are
                            // offered too, using the same geometry filter.
                            pDSEnum.Reset();
                            IFeatureDataset fcDataset = (IFeatureDataset)pDSEnum.Next();
                            while (fcDataset != null)
                            {
                                IFeatureClassContainer featureClasses = (IFeatureClassContainer)fcDataset;
                                IEnumFeatureClass fcs = featureClasses.Classes;
                                fcs.Reset();
                                IFeatureClass featureClass = fcs.Next();
                                while (featureClass != null)
                                {
                                    pDataset = (IDataset)featureClass;
                                    esriGeometryType geoType = esriGeometryType.esriGeometryPoint;
                                    if (pFeatureDsID[intIdx - 1] == "MAP" || pFeatureDsID[intIdx - 1] == "POL")
                                        geoType = esriGeometryType.esriGeometryPolygon;
                                    else if (pFeatureDsID[intIdx - 1] == "LIN")
                                        geoType = esriGeometryType.esriGeometryPolyline;
                                    if (featureClass.ShapeType == geoType)
                                        {
                                            cVDHED.AddStringCode(pDataset.Name, pDataset.Name);
                                        }
                                    featureClass = fcs.Next();
                                }
                                fcDataset = (IFeatureDataset)pDSEnum.Next();
                            }
                        }
                        else 
                        {
                            // Table parameters (ATR, COS, UND, TXT) list every root-level table in
                            // the workspace, including the HED table itself. There is no filter.
                            ptblEnum.Reset();
                            IDataset ptbl=ptblEnum.Next();
                            while (ptbl != null)
                            {
                                cVDHED.AddStringCode(ptbl.Name, ptbl.Name);
                                ptbl = ptblEnum.Next();
                            }
                        }
                        // The new domain replaces the old list whether or not it has entries.
                        paramEditHED.Domain = (IGPDomain)cVDHED;
                        // With no candidates the value is cleared, so no stale name from another
                        // workspace remains.
                        if (cVDHED.CodeCount == 0)
                        {
                            pValueHED.SetAsText("");
                        }
                        else
                        {
                            // A value carried over from before is kept only if it is still valid
                            // against the new domain; otherwise it is cleared.
                            if (!pValueHED.IsEmpty())
                            {
                                IGPMessage pMsg = pParamHED.DataType.ValidateValue(pValueHED, pParamHED.Domain);
                                if (pMsg.IsError())
                                    pValueHED.SetAsText("");
                            }
                            // HED_ の名前から既定値を設定
                            string f_name = System.IO.Path.GetFileName(m_strHED);
                            // Defaults are proposed only when the HED file name contains "HED_"
                            // and the parameter is still empty.
                            if (f_name.Contains("HED_"))
                            {
                                string s_name = pValueHED.GetAsText().Trim();
                                if (string.IsNullOrEmpty(s_name))
                                {
                                    // The default swaps the prefix for the parameter's kind, e.g.
                                    // HED table "HED_0123" gives "MAP_0123" for parameter 1 and
                                    // "TXT_0123" for parameter 9. The value is kept only if it
                                    // passes the domain check that follows.
                                    s_name = f_name.Replace("HED_", pFeatureDsID[intIdx - 1] + "_");
                                    pValueHED.SetAsText(s_name);
                                    IGPMessage pMsg = pParamHED.DataType.ValidateValue(pValueHED, pParamHED.Domain);
                                    if (pMsg.IsError())
                                        pValueHED.SetAsText("");
                                }
                            }
                        }
                    }
                }
            }

            // Validationメソットを実施します。
            IGPMessages message = null;
            // Standard validation of all parameters runs after the domain rebuild, so it checks
            // values against the updated domains.
            message = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            // Index 10 is the output file parameter.
            IGPParameter pParam = (IGPParameter)paramvalues.get_Element(10);
            string pPath = pParam.Value.GetAsText().Trim();
            // The output path is rejected if a file already exists at that path with ".hed" or
            // ".HED" appended, because the tool does not overwrite existing output.
            if (System.IO.File.Exists(pPath + ".hed") || System.IO.File.Exists(pPath + ".HED"))
            {
                message.ReplaceError(10, -1, "「出力ファイル名」に既存ファイルが指定されています");
                return message;
            }

            return message;

        }
        /// <summary>
        /// ツールの処理内容を記載します．  ツールの実行．
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="TrackCancel"></param>
        /// <param name="envMgr"></param>
        /// <param name="message"></param>
        public void Execute(IArray paramvalues, ITrackCancel TrackCancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // 入力パラメータの検証
            IGPMessages pInternalValidate = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr) ;
            // Execute runs internal validation again and returns with its messages if it fails;
            // the domain setup from Validate is not repeated here.
            IGPMessage pMsg = (IGPMessage)pInternalValidate;
            // If internal validation fails, its messages are copied into the tool's messages and
            // nothing is exported.
            if (pMsg.IsError())
            {
                message.AddMessages(pInternalValidate);
                return;
            }
            try
            {
                // Get parameters
                OBVOZO.ArcGIS.ChisekiConverter.Exporter exporter = new OBVOZO.ArcGIS.ChisekiConverter.Exporter();

                // ワークスペースのパスを取得する 
                IGPParameter pParam0 = (IGPParameter)paramvalues.get_Element(0);
                // The HED name comes from the path cached by Validate, not from parameter 0. It is
                // reduced to its last path part, e.g. a table path ending in "HED_0123" gives
                // "HED_0123".
                string f_name = System.IO.Path.GetFileName(m_strHED);
                // The HED table is opened again only to reach the workspace; the export reads from
                // that workspace by name.
                IDataset pHEDDataset = m_GPUtilities.OpenDataset(pParam0.Value);
                IWorkspace pWorkspace = pHEDDataset.Workspace;
                
                // fcMAP
                IGPParameter  pParam = (IGPParameter)paramvalues.get_Element(1);
                // Parameters 1–9 are read in the same order as ParameterInfo. Each is trimmed so
                // that whitespace-only values count as empty below.
                string strMAP = pParam.Value.GetAsText().Trim();

                // fcPNT
                pParam = (IGPParameter)paramvalues.get_Element(2);
                string strPNT = pParam.Value.GetAsText().Trim();

                // fcPOL
                pParam = (IGPParameter)paramvalues.get_Element(3);
                string strPOL = pParam.Value.GetAsText().Trim();

                // tblATR
                pParam = (IGPParameter)paramvalues.get_Element(4);
                string strATR = pParam.Value.GetAsText().Trim();

                // tblCOS
                pParam = (IGPParameter)paramvalues.get_Element(5);
                string strCOS = pParam.Value.GetAsText().Trim();

                // tblUND
                pParam = (IGPParameter)paramvalues.get_Element(6);
                string strUND = pParam.Value.GetAsText().Trim();

                // fcLIN
                pParam = (IGPParameter)paramvalues.get_Element(7);
                string strLIN = pParam.Value.GetAsText().Trim();

                // fcTCP
                pParam = (IGPParameter)paramvalues.get_Element(8);
                string strTCP = pParam.Value.GetAsText().Trim();

                // TXT
                pParam = (IGPParameter)paramvalues.get_Element(9);
                string strTXT = pParam.Value.GetAsText().Trim();

                // 種別ごとの入力データ名の一覧を構成します。
                Hashtable attributeList = new Hashtable();
                // Only non-empty names are added, so the Hashtable keys show the exporter which
                // kinds to write. For example, with only HED and POL chosen it holds two entries.
                if (!string.IsNullOrEmpty(f_name)) attributeList.Add("HED", f_name);
                if (!string.IsNullOrEmpty(strMAP)) attributeList.Add("MAP", strMAP);
                if (!string.IsNullOrEmpty(strPNT)) attributeList.Add("PNT", strPNT);
                if (!string.IsNullOrEmpty(strPOL)) attributeList.Add("POL", strPOL);
                if (!string.IsNullOrEmpty(strATR)) attributeList.Add("ATR", strATR);
                if (!string.IsNullOrEmpty(strCOS)) attributeList.Add("COS", strCOS);
                if (!string.IsNullOrEmpty(strUND)) attributeList.Add("UND", strUND);
                if (!string.IsNullOrEmpty(strLIN)) attributeList.Add("LIN", strLIN);
                if (!string.IsNullOrEmpty(strTCP)) attributeList.Add("TCP", strTCP);
                if (!string.IsNullOrEmpty(strTXT)) attributeList.Add("TXT", strTXT);

                // ワークスペース(ファイル型フォルダ、ジオデータベース)のタイプを計算します。
                OBVOZO.ArcGIS.ChisekiConverter.InTypeEnum inType = OBVOZO.ArcGIS.ChisekiConverter.InTypeEnum.IN_SHP;
                if (pWorkspace.Type == esriWorkspaceType.esriLocalDatabaseWorkspace)
                {
                    // A local database workspace whose path is an existing directory is treated as
                    // a file geodatabase (IN_FGDB); any other local database path becomes IN_GDB.
                    inType = (Directory.Exists(pWorkspace.PathName) == true)
                        ? OBVOZO.ArcGIS.ChisekiConverter.InTypeEnum.IN_FGDB
                        : OBVOZO.ArcGIS.ChisekiConverter.InTypeEnum.IN_GDB;
                }
                else if (pWorkspace.Type == esriWorkspaceType.esriRemoteDatabaseWorkspace)
                {
                    // Remote (enterprise) workspaces are passed on by connection properties
                    // instead of a path; see the branch below.
                    inType = OBVOZO.ArcGIS.ChisekiConverter.InTypeEnum.IN_SDE;
                }

                // 出力ファイル名
                IGPParameter pParam10 = (IGPParameter)paramvalues.get_Element(10);
                string outFileName = pParam10.Value.GetAsText().Trim();

                // 進捗のTrackCancelを設定する。  
                try
                {
                    // Lets the user cancel by click or key press and gives the same tracker to the
                    // exporter for progress and cancellation.
                    TrackCancel.CancelOnClick = true;
                    TrackCancel.CancelOnKeyPress = true;
                    exporter.TrackCancel = TrackCancel;
                }
                catch (Exception)
                {
                    // If setting up the tracker throws, the local reference is dropped, so the
                    // outer catch does not call Cancel on it.
                    TrackCancel = null;
                }

                // エクスポート処理を実行する。
                if (inType == OBVOZO.ArcGIS.ChisekiConverter.InTypeEnum.IN_SDE)
                {
                    // For IN_SDE the exporter gets the workspace ConnectionProperties; for every
                    // other type it gets PathName. The Hashtable is passed by reference.
                    exporter.Execute(pWorkspace.ConnectionProperties, inType, ref attributeList, outFileName);
                }
                else
                {
                    exporter.Execute(pWorkspace.PathName, inType, ref attributeList, outFileName);
                }
            }
            catch (Exception err)
            {
                // Any exception stops the tracker, if there is one, and is reported as a tool
                // error with its message instead of being rethrown.
                if (TrackCancel != null) TrackCancel.Cancel();
                message.AddError(-1, err.Message);
            }
        }
        #endregion

        #region unsupported method

        /// <summary>
        /// Function name
        /// </summary>
        public IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new GPFunctionFactory();
                // Looks up the function name for m_ToolName in the factory, so the factory must
                // register the tool under that same name.
                return (IName)functionFactory.GetFunctionName(m_ToolName);
            }
        }

        /// <summary>
        /// Not Using
        /// </summary>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public object GetRenderer(IGPParameter pParam)
        {
            // No custom renderer is given for any parameter.
            return null;
        }

        /// <summary>
        ///  Not Using
        /// </summary>
        public int HelpContext
        {
            // Zero and the empty HelpFile below mean the tool names no help topic.
            get { return 0; }
        }

        /// <summary>
        ///  Not Using
        /// </summary>
        public string HelpFile
        {
            get { return ""; }
        }
        /// <summary>
        /// Not Using
        /// </summary>
        /// <returns></returns>
        public bool IsLicensed()
        {
            // Always reports the tool as licensed; there is no license check.
            return true;
        }

        /// <summary>
        /// Metadata File Path
        /// </summary>
        public string MetadataFile
        {
            // Metadata file name returned as a plain file name, not a full path.
            get { return m_MetaDataFile; }
        }
        /// <summary>
        /// Not Using
        /// </summary>
        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
	        // Null means the tool uses the standard geoprocessing dialog.
	        get { return null; }
        }

        #endregion
    }
}

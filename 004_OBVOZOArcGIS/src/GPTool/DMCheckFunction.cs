/*
 * Runs the DM importer's character-code and coordinate-class checks over a list of DM files as a
 * geoprocessing tool, and writes the results as CSV text files in an output folder. ParameterInfo
 * declares five parameters. UpdateMessages and Execute look these up by name through GetParameter
 * and GetParamIdx, so the names must stay the same in all three places. UpdateMessages blocks a
 * run with neither check selected and warns when a result file already exists. Execute walks the
 * file list, collects one row per classified file in memory, writes the lists after the loop, and
 * returns the folder through the derived output parameter. The utilities object created in the
 * constructor is shared by every method and released in the finalizer.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using OBVOZO.ArcGIS.DMImporter;
using System.IO;
using System.Runtime.InteropServices;

namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// Geoprocessing tool registered under the name CheckDM; apart from the utilities object it
    /// keeps no state between calls.
    /// </summary>
    public class DMCheckFunction : IGPFunction2
    {
        string m_ToolName = "CheckDM";
        string m_MetaDataFile = "CheckDM.xml";

        IGPUtilities3 m_GPUtilities = null;
        /// <summary>
        /// Result file names inside the output folder: UpdateMessages warns when they already
        /// exist, and Execute overwrites them.
        /// </summary>
        const string FILENAME_CHK_JIS = "文字コード.txt";
        const string FILENAME_CHK_3D = "座標区分.txt";

        /// <summary>
        /// Creates the geoprocessing utilities through the COM class type; both UpdateMessages and
        /// Execute use it to unpack parameter values.
        /// </summary>
        public DMCheckFunction()
        {
            Type t = typeof(GPUtilitiesClass);
            m_GPUtilities = (IGPUtilities3)Activator.CreateInstance(t);
        }
        /// <summary>
        /// Releases the COM reference at finalization, and only when the field actually holds a COM
        /// object.
        /// </summary>
        ~DMCheckFunction()
        {
            if (Marshal.IsComObject(m_GPUtilities)) Marshal.ReleaseComObject(m_GPUtilities);
        }
        /// <summary>
        /// Finds a parameter by name, ignoring case under the current culture, and returns null
        /// when nothing matches. Callers use the result directly, so every name they pass must
        /// exist in ParameterInfo.
        /// </summary>
        private IGPParameter GetParameter(IArray paramvalues, string name)
        {
            for (int i = 0; i < paramvalues.Count; i++)
            {
                IGPParameter param = (IGPParameter)paramvalues.get_Element(i);
                if (param.Name.Equals(name, StringComparison.CurrentCultureIgnoreCase))
                    return param;
            }
            return null;
        }
        /// <summary>
        /// Same search as GetParameter, but it returns the position, or -1 when the name is absent.
        /// The message methods need this position to attach a message to a parameter.
        /// </summary>
        private int GetParamIdx(IArray paramvalues, string name)
        {
            for (int i = 0; i < paramvalues.Count; i++)
            {
                IGPParameter param = (IGPParameter)paramvalues.get_Element(i);
                if (param.Name.Equals(name, StringComparison.CurrentCultureIgnoreCase))
                    return i;
            }
            return -1;
        }
        #region "IGPFunction2 Members"
        /// <summary>
        /// ツールボックス内で使用するツール名
        /// </summary>
        public string Name
        {
            get { return m_ToolName; }
        }
        /// <summary>
        /// ツールボックス内で表示するツール名
        /// </summary>
        public string DisplayName
        {
            get { return "DM データのチェック （Check DM）"; }
        }
        /// <summary>
        /// ツールが使用するパラメータ情報
        /// </summary>
        public IArray ParameterInfo
        {
            // Builds a fresh array on every read, in this order: input_files, chk_jis, chk_3d,
            // output_dir, output.
            get
            {
                IGPParameterEdit3 pParam;
                IArray paramArray = new ArrayClass();

                // DMファイルリスト
                IGPValueTableType valtblTypeFiles = new GPValueTableTypeClass();
                IGPValueTable valtblFiles = new GPValueTableClass();
                IGPDataType deTypeFiles = new ESRI.ArcGIS.DataSourcesFile.DEFileTypeClass();
                valtblTypeFiles.AddDataType(deTypeFiles, "入力ファイル リスト", 150, null);
                valtblFiles.AddDataType(deTypeFiles);
                pParam = new GPParameterClass();
                pParam.DataType = (IGPDataType)valtblTypeFiles;
                pParam.Value = (IGPValue)valtblFiles;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力 DM ファイル";
                pParam.Name = "input_files";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramArray.Add(pParam);

                // 参照設定 JISチェック
                pParam = new GPParameterClass();
                pParam.DataType = new GPBooleanTypeClass();
                IGPBoolean boolVal = new GPBooleanClass();
                boolVal.Value = true;
                pParam.Value = (IGPValue)boolVal;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "文字コード";
                pParam.Name = "chk_jis";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                paramArray.Add(pParam);

                // 参照設定 座標区分チェック
                pParam = new GPParameterClass();
                pParam.DataType = new GPBooleanTypeClass();
                boolVal = new GPBooleanClass();
                boolVal.Value = true;
                pParam.Value = (IGPValue)boolVal;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "座標区分";
                pParam.Name = "chk_3d";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                paramArray.Add(pParam);

                // 出力フォルダー
                pParam = new GPParameterClass();
                pParam.DataType = new ESRI.ArcGIS.DataSourcesFile.DEFolderTypeClass();
                pParam.Value = new ESRI.ArcGIS.DataSourcesFile.DEFolderClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "出力フォルダー";
                pParam.Name = "output_dir";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramArray.Add(pParam);

                // 出力フォルダーパス
                pParam = new GPParameterClass();
                pParam.DataType = new GPStringTypeClass();
                pParam.Value = new GPStringClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                pParam.DisplayName = "出力フォルダー";
                pParam.Name = "output";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                paramArray.Add(pParam);
                return paramArray;
            }
        }
        /// <summary>
        /// パラメーターの検証
        /// エラー表示はここで行う
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="pEnvMgr"></param>
        /// <param name="Messages"></param>
        public void UpdateMessages(IArray paramvalues, IGPEnvironmentManager pEnvMgr, IGPMessages Messages)
        {
            // Returns early when validation has already produced an error, so that error stays as
            // it is.
            IGPMessage msg = (IGPMessage)Messages;
            if (msg.IsError()) return;

            // チェック項目指定のチェック
            IGPParameter pparam = GetParameter(paramvalues, "chk_jis");
            int idx_jis = GetParamIdx(paramvalues, "chk_jis");
            IGPValue pValue = m_GPUtilities.UnpackGPValue(pparam);
            bool b_chk_jis = ((IGPBoolean)pValue).Value;

            pparam = GetParameter(paramvalues, "chk_3d");
            pValue = m_GPUtilities.UnpackGPValue(pparam);
            bool b_chk_3d = ((IGPBoolean)pValue).Value;

            // With both switches off there is nothing to run, so the error is attached to the
            // chk_jis parameter's position.
            if (!b_chk_jis && !b_chk_3d)
            {
                Messages.ReplaceError(idx_jis, -1, "チェック項目が指定されていません");
                return;
            }

            // 出力先フォルダ アクセスチェック
            pparam = GetParameter(paramvalues, "output_dir");
            int idx_dir = GetParamIdx(paramvalues, "output_dir");
            string output_dir = pparam.Value.GetAsText();
            // Only the result file of a selected check is tested. The first one found gets a
            // warning on output_dir and the method returns, so when both files exist only the
            // character-code file is reported.
            if (b_chk_jis)
            {
                string outfile = System.IO.Path.Combine(output_dir, FILENAME_CHK_JIS);
                if (System.IO.File.Exists(outfile))
                {
                    Messages.ReplaceWarning(idx_dir, "出力テーブル " + outfile + " は既に存在しています");
                    return;
                }
            }
            if (b_chk_3d)
            {
                string outfile = System.IO.Path.Combine(output_dir, FILENAME_CHK_3D);
                if (System.IO.File.Exists(outfile))
                {
                    Messages.ReplaceWarning(idx_dir, "出力テーブル " + outfile + " は既に存在しています");
                    return;
                }
            }
        }
        /// <summary>
        /// ツールのUIで値が更新された時の挙動
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="pEnvMgr"></param>
        public void UpdateParameters(IArray paramvalues, IGPEnvironmentManager pEnvMgr)
        {
        }
        /// <summary>
        /// バリデーション（使用しない）
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="updateValues"></param>
        /// <param name="envMgr"></param>
        /// <returns></returns>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            // Returns no messages; the checks for this tool are done in UpdateMessages.
            return null;
        }
        /// <summary>
        /// ツールを実行するメソッド
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="TrackCancel"></param>
        /// <param name="envMgr"></param>
        /// <param name="message"></param>
        public void Execute(IArray paramvalues, ITrackCancel TrackCancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // DM インポーターのチェック機能を使用する
                using (OBVOZO.ArcGIS.DMImporter.Importer obj = new OBVOZO.ArcGIS.DMImporter.Importer())
                {
                    // 入力パラメーター取得
                    IGPParameter inparam = GetParameter(paramvalues, "input_files");
                    IGPValue pValue = m_GPUtilities.UnpackGPValue(inparam);
                    IGPValueTable valtblFiles = (IGPValueTable)pValue;

                    IGPParameter pparam = GetParameter(paramvalues, "chk_jis");
                    pValue = m_GPUtilities.UnpackGPValue(pparam);
                    bool b_chk_jis = ((IGPBoolean)pValue).Value;

                    pparam = GetParameter(paramvalues, "chk_3d");
                    pValue = m_GPUtilities.UnpackGPValue(pparam);
                    bool b_chk_3d = ((IGPBoolean)pValue).Value;

                    pparam = GetParameter(paramvalues, "output_dir");
                    string output_dir = pparam.Value.GetAsText();

                    // プログレスウィンドウ
                    IStepProgressor progressor = null;
                    if(TrackCancel!=null)
                    {
                        TrackCancel.CancelOnClick = true;
                        TrackCancel.CancelOnKeyPress = true;
                        progressor = (IStepProgressor)TrackCancel.Progressor;
                        if (progressor != null)
                        {
                            progressor.MinRange = 0;
                            // The range is one more than the file count, and the position is set
                            // to the 1-based index of each processed file; for 4 files the range
                            // is 0 to 5 and the last position is 4.
                            progressor.MaxRange = valtblFiles.RecordCount + 1;
                            progressor.StepValue = 1;
                            progressor.Show();
                        }
                    }
                    // Each list gets its CSV header only when its check first reaches an existing
                    // file. A list that stays empty therefore produces no output file.
                    List<string> lstJisResults = new List<string>();
                    List<string> lstCrsKbns = new List<string>();
                    // Rows are numbered i+1, the position in the input table, so the numbering
                    // keeps gaps where missing files were skipped.
                    for (int i = 0; i < valtblFiles.RecordCount; i++)
                    {
                        string strInDMFile = valtblFiles.GetValue(i, 0).GetAsText();
                        // Missing files are skipped before the progress and cancel handling, so
                        // they neither move the bar nor give the user a chance to cancel.
                        if (!System.IO.File.Exists(strInDMFile))
                            continue;

                        if (TrackCancel != null)
                        {
                            int iStep = i + 1;
                            if (progressor != null) progressor.Message = iStep + "/" + valtblFiles.RecordCount + " 処理中:" + strInDMFile;

                            // On cancel the loop stops, but the rows gathered so far are still
                            // written after it.
                            if (TrackCancel.Continue() == false)
                            {
                                TrackCancel.Cancel();
                                message.AddWarning("処理をキャンセルしました");
                                break;
                            }
                            if (progressor != null) progressor.Position = iStep;
                        }

                        if (b_chk_jis)
                        {
                            if (lstJisResults.Count == 0)
                                lstJisResults.Add("ObjectID,SJIS,JIS");

                            // Example: if the third listed file returns JIS, the row is 3,,"path";
                            // SJIS gives 3,"path",; any other result adds no row.
                            string checkResult = obj.CheckJIS(strInDMFile);
                            if (checkResult == "JIS")
                            {
                                lstJisResults.Add((i+1).ToString() + ",,\"" + strInDMFile + "\"");
                            }
                            else if (checkResult == "SJIS")
                            {
                                lstJisResults.Add((i+1).ToString() + ",\"" + strInDMFile + "\",");
                            }
                        }
                        if (b_chk_3d)
                        {
                            if (lstCrsKbns.Count == 0)
                                lstCrsKbns.Add("ObjectID,CrdKbn_2D,CrdKbn_3D");

                            IList<string> lstCrdKbnMsg = new List<string>();
                            // When Check3D returns true, the file goes in the CrdKbn_3D column if
                            // any messages were collected and in the CrdKbn_2D column otherwise. A
                            // false return adds no row.
                            if (obj.Check3D(strInDMFile, true, ref lstCrdKbnMsg))
                            {
                                if (lstCrdKbnMsg.Count > 0)
                                {
                                    lstCrsKbns.Add((i+1).ToString() + ",,\"" + strInDMFile + "\"");
                                }
                                else
                                {
                                    lstCrsKbns.Add((i+1).ToString() + ",\"" + strInDMFile + "\",");
                                }
                            }
                        }
                    }
                    // Both files are written as UTF-8 and replace any existing file of the same
                    // name.
                    if(lstJisResults.Count >0)
                        File.WriteAllLines(System.IO.Path.Combine(output_dir, FILENAME_CHK_JIS), lstJisResults.ToArray(), Encoding.UTF8);
                    if (lstCrsKbns.Count > 0)
                        File.WriteAllLines(System.IO.Path.Combine(output_dir, FILENAME_CHK_3D), lstCrsKbns.ToArray(), Encoding.UTF8);

                    // フォルダパスを出力パラメータに設定
                    IGPString strout = new GPStringClass();
                    strout.Value = output_dir;
                    IGPParameterEdit3 pParam = (IGPParameterEdit3)GetParameter(paramvalues, "output");
                    pParam.Value = (IGPValue)strout;
                }

                return ;
            }
            catch (Exception e)
            {
                // Any exception cancels the tracker and reports the full exception text, including
                // the stack trace, as an error.
                if (TrackCancel != null) TrackCancel.Cancel();
                message.AddError(-1, e.ToString());
                return ;
            }
        }

        // ツールガイドで表示する情報
        public IName FullName
        {
            get 
            { 
                // Asks the function factory for this tool's function name, using m_ToolName.
                IGPFunctionFactory gpFuncFact = new GPFunctionFactory();
                return (IName)gpFuncFact.GetFunctionName((string)m_ToolName);
            }
        }
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }
        public int HelpContext
        {
            get { return 0; }
        }
        public string HelpFile
        {
            get { return ""; }
        }
        /// <summary>
        /// Performs no license check; the tool reports itself as licensed.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }
        public string MetadataFile
        {
            get { return m_MetaDataFile; }
        }
        public UID DialogCLSID
        {
            get { return null; }
        }
        #endregion
    }
}

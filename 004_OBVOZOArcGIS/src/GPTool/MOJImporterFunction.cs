/*
 * Exposes a geoprocessing tool that imports XML files into a geodatabase by handing each file to
 * the Importer class. ParameterInfo defines five parameters, and the other methods look them up by
 * name rather than by position. UpdateParameters fills in a default output name, and
 * UpdateMessages removes duplicate inputs and rejects unusable workspaces, names and
 * coordinate-system mixes. Execute then loops over the input files, passes the output workspace,
 * name and combine flag to Importer.Execute, and packs the distinct returned names into the
 * derived "output" parameter. The GP utilities object is created once per instance and released in
 * the finalizer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;
using OBVOZO.ArcGIS.MOJImporter;
using OBVOZO.ArcGIS.GPJPDataCnv;

namespace OBVOZO.ArcGIS.GPTool
{
    public class MOJImporterFunction : IGPFunction2
    {
        /// <summary>
        /// Returned by Name and passed to GPFunctionFactory in FullName, so the factory must know
        /// the tool under this same string.
        /// </summary>
        private string m_ToolName = "ImportMOJ";
        private string m_MetaDataFile = "ImportMOJ.xml";
        /// <summary>
        /// Shared by every method to unpack and pack parameter values; created in the constructor
        /// and released in the finalizer.
        /// </summary>
        private IGPUtilities3 m_GPUtilities = null;

        public MOJImporterFunction()
        {
            Type t = typeof(GPUtilitiesClass);
            m_GPUtilities = (IGPUtilities3)Activator.CreateInstance(t);
        }
        /// <summary>
        /// Releases the COM reference to the GP utilities object when the instance is collected,
        /// only if it really is a COM object.
        /// </summary>
        ~MOJImporterFunction()
        {
            if (System.Runtime.InteropServices.Marshal.IsComObject(m_GPUtilities)) System.Runtime.InteropServices.Marshal.ReleaseComObject(m_GPUtilities);
        }

        /// <summary>
        /// Linear search for a parameter by name, ignoring case under the current culture; returns
        /// null when no name matches. Callers use the result without a null check, so every name
        /// they pass must match one defined in ParameterInfo.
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
        /// Same search as GetParameter, but returns the position, or -1 when absent; UpdateMessages
        /// uses the position to attach errors to that parameter.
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

        #region IGPFunction2 メンバ

        public string Name
        {
            get { return m_ToolName; }
        }

        public string DisplayName
        {
            get
            {
                return "法務省 地図XML のインポート (Import MOJ)";
            }
        }

        public IName FullName
        {
            get
            {
                IGPFunctionFactory FunctionFactory = new GPFunctionFactory();
                return (IName)FunctionFactory.GetFunctionName(m_ToolName);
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

        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            return null;
        }

        /// <summary>
        /// Builds the parameters in the order input_files, output_ws, output_pfx, chk_cmb, output.
        /// The names set here are the keys the other methods search for, so renaming one here means
        /// renaming it at every lookup.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IGPParameterEdit3 paramEdit;
                IArray paramList = new ArrayClass();

                #region input_files
                // The input is a value table with a single file column, so each record holds one
                // path in column 0, which is how the other methods read it.
                IGPValueTableType vtType = new GPValueTableTypeClass();
                IGPValueTable vt = new GPValueTableClass();
                IGPDataType vtfType = new DEFileTypeClass();
                vtType.AddDataType(vtfType, "入力ファイル リスト", 150, null);
                vt.AddDataType(vtfType);

                paramEdit = new GPParameterClass();
                paramEdit.DataType = (IGPDataType)vtType;
                paramEdit.Value = (IGPValue)vt;
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramEdit.DisplayName = "入力 XML ファイル";
                paramEdit.Name = "input_files";
                // The file domain limits the files the dialog offers for this column to the xml
                // extension.
                IGPFileDomain pDomain = new GPFileDomainClass();
                pDomain.AddType("xml");
                paramEdit.Domain = (IGPDomain)pDomain;
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramList.Add(paramEdit);
                #endregion

                #region output_ws
                paramEdit = new GPParameterClass();
                paramEdit.DataType = new DEWorkspaceTypeClass();
                paramEdit.Value = new DEWorkspaceClass();
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramEdit.DisplayName = "出力ジオデータベース";
                paramEdit.Name = "output_ws";
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramList.Add(paramEdit);
                #endregion

                #region output_pfx
                paramEdit = new GPParameterClass();
                paramEdit.DataType = new GPStringTypeClass();
                paramEdit.Value = new GPStringClass();
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramEdit.DisplayName = "出力データ名";
                paramEdit.Name = "output_pfx";
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                paramList.Add(paramEdit);
                #endregion

                #region combine_chk
                paramEdit = new GPParameterClass();
                paramEdit.DataType = new GPBooleanTypeClass();
                // The combine option defaults to true, so a multi-file run merges its output
                // unless the user clears it.
                IGPBoolean chk = new GPBooleanClass();
                chk.Value = true;
                paramEdit.Value = (IGPValue)chk;
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramEdit.DisplayName = "結合して出力";
                paramEdit.Name = "chk_cmb";
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                paramList.Add(paramEdit);
                #endregion

                #region Output
                paramEdit = new GPParameterClass();
                paramEdit.DataType = new GPValueTableTypeClass();
                paramEdit.Value = new GPValueTableClass();
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                paramEdit.DisplayName = "出力フィーチャクラス名/テーブル名";
                paramEdit.Name = "output";
                // Derived output: the user never sets it, and Execute fills it with the names of
                // the tables the Importer wrote.
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                paramList.Add(paramEdit);
                #endregion

                return paramList;
            }
        }

        /// <summary>
        /// Supplies a default output name only when exactly one input file is listed and the name
        /// box is empty or whitespace; with several files the name is left blank.
        /// </summary>
        public void UpdateParameters(IArray paramvalues, IGPEnvironmentManager pEnvMgr)
        {
            IGPParameter param = GetParameter(paramvalues, "input_files");
            IGPValue vt = m_GPUtilities.UnpackGPValue(param);
            IGPValueTable vtt = (IGPValueTable)vt;
            if (vtt.RecordCount == 1)
            {
                //出力ファイル名
                param = GetParameter(paramvalues, "output_pfx");
                string pfx = param.Value.GetAsText().Trim();
                if (string.IsNullOrEmpty(pfx))
                {
                    string pfile = vtt.GetValue(0, 0).GetAsText();
                    // For an input path ending in "plot1.xml" the default becomes "mojplot1", so
                    // the name never starts with a digit.
                    string ppfx = "moj" + Path.GetFileNameWithoutExtension(pfile);

                    //記号文字の除去
                    ppfx = new string(ppfx.Select(c => (UtlString.IsKigo(c))
                        ? '_' : c).ToArray<Char>());
                    IGPString strv = new GPStringClass();
                    strv.Value = ppfx;
                    m_GPUtilities.PackGPValue((IGPValue)strv, param);
                }
            }
        }

        /// <summary>
        /// Runs the checks in a fixed order and returns at the first error, so later parameters are
        /// not checked until earlier ones pass. Nothing is done when the messages already contain
        /// an error.
        /// </summary>
        public void UpdateMessages(IArray paramvalues, IGPEnvironmentManager pEnvMgr, IGPMessages Messages)
        {
            if (Messages.IsError()) return;

            Importer imp = new Importer();

            //入力ファイル
            IGPParameter param = GetParameter(paramvalues, "input_files");
            int idx = GetParamIdx(paramvalues, "input_files");
            IGPValue vt = m_GPUtilities.UnpackGPValue(param);
            IGPValueTable vtt = (IGPValueTable)vt;
            if (vtt != null && vtt.RecordCount > 0)
            {   //入力の重複チェック
                List<string> vals = new List<string>();
                // Duplicate paths are removed from the table itself, using exact string equality.
                // After a removal, i is stepped back so the record that slid into slot i is
                // checked too; for [a, b, a] the third record is removed and the loop ends with
                // two records.
                for (int i = 0; i < vtt.RecordCount; i++)
                {
                    string f = vtt.GetValue(i, 0).GetAsText();
                    if (vals.Contains(f))
                    {
                        vtt.RemoveRecord(i);
                        i--;
                        continue;
                    }
                    vals.Add(f);
                }
            }

            //出力ワークスペース
            param = GetParameter(paramvalues, "output_ws");
            idx = GetParamIdx(paramvalues, "output_ws");
            string owsn = param.Value.GetAsText().Trim();
            if (!string.IsNullOrEmpty(owsn))
            {
                IDEWorkspace dews = (IDEWorkspace)m_GPUtilities.UnpackGPValue(param);
                string wspf = dews.WorkspaceFactoryProgID;
                // The workspace factory ProgID decides the kind of workspace. An Access-based one
                // is rejected, and so is an empty ProgID or a shapefile one, because both mean a
                // plain folder.
                if (wspf.Contains("AccessWorkspace"))
                {   //パーソナルは対応しない
                    Messages.ReplaceError(idx, -1, "パーソナルジオデータベースには出力できません:" + owsn);
                    return;
                }
                else if (string.IsNullOrEmpty(wspf) || wspf.Contains("ShapefileWorkspace"))
                {   //シェープはfc名不能
                    Messages.ReplaceError(idx, -1, "フォルダーには出力できません:" + owsn);
                    return;
                }
            }

            //出力名称
            param = GetParameter(paramvalues, "output_pfx");
            idx = GetParamIdx(paramvalues, "output_pfx");
            string opfx = param.Value.GetAsText().Trim();
            if (opfx.Length > 0)
            {
                // Any IsKigo character other than '_' is an error, matching the replacement done
                // in UpdateParameters.
                if (opfx.Any(c => UtlString.IsKigo(c) && c != '_'))
                {   //記号類が含まれていたらNG
                    Messages.ReplaceError(idx, -1, "「出力データ名」に使用できない文字が含まれています");
                    return;
                }
                int iresult;
                // Only the first character is parsed, so an error is raised exactly when the name
                // begins with a decimal digit.
                if (int.TryParse(opfx.Substring(0, 1), out iresult))
                {    //先頭が数字はNG
                    Messages.ReplaceError(idx, -1, "「出力データ名」の先頭文字に数字が使用されています");
                    return;
                }
            }

            //[結合して出力]チェックボックス
            param = GetParameter(paramvalues, "chk_cmb");
            idx = GetParamIdx(paramvalues, "chk_cmb");
            IGPValue vb = m_GPUtilities.UnpackGPValue(param);
            bool flgCmb = ((IGPBoolean)vb).Value;
            if (flgCmb)
            {   //結合して出力（複数該当）
                // Coordinate-system codes are compared only when two or more files would be
                // merged; a single file needs no comparison.
                if (vtt != null && vtt.RecordCount > 1)
                {
                    List<int> kecds = new List<int>();
                    for (int i = 0; i < vtt.RecordCount; i++)
                    {
                        string f = vtt.GetValue(i, 0).GetAsText();
                        kecds.Add(Importer.CheckSR(f));
                    }
                    // Code 0 is the one the existing comment calls an arbitrary system. Two or
                    // more files with code 0 are refused outright. For codes [9, 9, 0], only one
                    // is 0, so the next check runs: max 9 differs from min 0, and the mix is
                    // rejected.
                    int szw = kecds.Where(v => (v == 0)).Count();   //任意の座標系
                    if (szw > 1)
                    {
                        Messages.ReplaceError(idx, -1, "任意座標系のファイルが複数入力されています。[結合して出力] チェックボックスをオフにしてください。");
                        return;
                    }
                    if (kecds.Max() != kecds.Min())
                    {   //座標系の異なる組み合わせ
                        Messages.ReplaceError(idx, -1, "異なる座標系を持つ複数のファイルが入力されています。 [結合して出力] チェックボックスをオフにするか、同じ座標系のみを持つファイルを入力してください。");
                        return;
                    }
                }
                // Combined output needs a name given by the user. This check runs even for a
                // single file and is reached only when no earlier check failed.
                if (string.IsNullOrEmpty(opfx))
                {   //「結合して」は必須
                    Messages.ReplaceError(idx, -1, "「結合して出力」する場合は「出力データ名」が必要です");
                }
            }
        }

        /// <summary>
        /// Reads the parameters again instead of trusting UpdateMessages, then runs the Importer
        /// once per file. Any exception cancels the tracker and is reported as one error holding
        /// the full exception text. The output workspace is released in finally whether or not the
        /// run succeeds.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel TrackCancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            IWorkspace2 wsout = null;
            ChkFc chkfc = new ChkFc();

            try
            {
                // The using block disposes the Importer after the whole loop, so one instance with
                // its progress and message hooks serves every file.
                using (Importer imp = new Importer())
                {
                    imp.TrackCancel = TrackCancel;
                    imp.GPMessages = message;

                    //入力ファイル
                    IGPParameter param = GetParameter(paramvalues, "input_files");
                    IGPValue vt = m_GPUtilities.UnpackGPValue(param);
                    IGPValueTable vtt = (IGPValueTable)vt;

                    //出力ワークスペース
                    param = GetParameter(paramvalues, "output_ws");
                    string owsn = param.Value.GetAsText().Trim();
                    IDEWorkspace dews = (IDEWorkspace)m_GPUtilities.UnpackGPValue(param);
                    // ChkFc turns the dataset-element workspace and its text into an opened
                    // workspace; that object is the one released in finally.
                    wsout = chkfc.DEWS_WS(dews, owsn);

                    //出力名称
                    param = GetParameter(paramvalues, "output_pfx");
                    string opfx = param.Value.GetAsText().Trim();

                    //[結合して出力]チェックボックス
                    param = GetParameter(paramvalues, "chk_cmb");
                    vt = m_GPUtilities.UnpackGPValue(param);
                    bool flgCmb = ((IGPBoolean)vt).Value;

                    //進行状況
                    IStepProgressor pStepProgressor = null;
                    // TrackCancel can be null, so the progressor and the cancel checks are set up
                    // only when it exists.
                    if (TrackCancel != null)
                    {   //[無視]指定はTrack…なし
                        TrackCancel.CancelOnClick = true;
                        TrackCancel.CancelOnKeyPress = true;
                        pStepProgressor = (IStepProgressor)TrackCancel.Progressor;
                        if (pStepProgressor != null)
                        {   //進行状況
                            pStepProgressor.MinRange = 0;
                            // The range is one more than the file count, and the position is moved
                            // to j + 1 before each file. The bar therefore never reaches its top
                            // and shows the file now being worked on.
                            pStepProgressor.MaxRange = vtt.RecordCount + 1;
                            pStepProgressor.StepValue = 1;
                            pStepProgressor.Show();
                            pStepProgressor.Position = 0;
                        }
                    }
                    List<string> lstOut = new List<string>();

                    for (int j = 0; j < vtt.RecordCount; j++)
                    {
                        string fi = vtt.GetValue(j, 0).GetAsText();
                        // Paths that no longer exist are skipped with no message, before any
                        // progress update, so their slot number is never shown.
                        if (!File.Exists(fi)) continue;

                        if (TrackCancel != null)
                        {   //進行状況、キャンセル
                            int pidx = j + 1;
                            if (pStepProgressor != null)
                                pStepProgressor.Message = pidx.ToString() + "/" + vtt.RecordCount.ToString() + " 処理中:" + fi;
                            // A cancel request stops the loop with a warning. Files already
                            // imported stay, and their names are still packed into the output
                            // below.
                            if (!TrackCancel.Continue())
                            {
                                TrackCancel.Cancel();
                                message.AddWarning("処理をキャンセルしました");
                                break;
                            }
                            if (pStepProgressor != null) pStepProgressor.Position = pidx;
                        }
                        if (message != null)
                            message.AddMessage(fi + "を処理中…");

                        //出力名称
                        if (string.IsNullOrEmpty(opfx) || (!flgCmb && vtt.RecordCount > 1))
                        {
                            opfx = "moj" + Path.GetFileNameWithoutExtension(fi);
                        }
                        //結合の場合は連番付与
                        if (flgCmb && vtt.RecordCount > 1) imp.CmbIdx = j + 1;

                        var outs = imp.Execute(fi, wsout, opfx);

                        // Names already collected from earlier files are skipped, so a table that
                        // several merged files write into is listed only once.
                        lstOut = lstOut.Concat(outs.Where(x => !lstOut.Contains(x))).ToList();
                    }

                    param = GetParameter(paramvalues, "output");

                    // A new one-column string table replaces whatever value the output parameter
                    // held, one record per output name.
                    IGPValueTable outTable = new GPValueTableClass();
                    outTable.AddDataType(new GPStringTypeClass());

                    lstOut.ForEach(x =>
                    {
                        IArray rcd = new ArrayClass();
                        IGPString strv = new GPStringClass();
                        strv.Value = x;
                        rcd.Add(strv);
                        outTable.AddRecord(rcd);
                    }
                    );
                    m_GPUtilities.PackGPValue((IGPValue)outTable, param);
                }
            }
            catch (Exception e)
            {
                if (TrackCancel != null) TrackCancel.Cancel();
                if (message != null) message.AddError(-1, e.ToString());
            }
            finally
            {
                // Only the output workspace is released here; the GP utilities object lives on
                // until the finalizer runs.
                if (wsout != null)
                {
                    if (System.Runtime.InteropServices.Marshal.IsComObject(wsout)) System.Runtime.InteropServices.Marshal.ReleaseComObject(wsout);
                }
            }
        }
        #endregion

    }

}

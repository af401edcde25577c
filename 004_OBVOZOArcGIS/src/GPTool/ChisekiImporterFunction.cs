/*
 * Registers a geoprocessing tool that imports chiseki2000 data from a folder into a geodatabase.
 * ParameterInfo declares four parameters in a fixed order: input folder, a two-column value table
 * of input name and output feature class name, output workspace and an optional merge flag.
 * Validate uses that order to fill the table from the folder's .hed files, strip duplicate rows
 * and check the output workspace and names. Execute reads the same positions, finds free table
 * names in the output workspace and hands the file list to Importer, either in one call or once
 * per file.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.esriSystem;
using System.Resources;
using System.IO;
using OBVOZO.ArcGIS.ChisekiConverter;
using OBVOZO.ArcGIS.GPJPDataCnv;

namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// Parameter positions 0 to 3 are shared by ParameterInfo, Validate and Execute, so reordering
    /// parameters in one place means updating the element indexes in the other two.
    /// </summary>
    public class ChisekiImporterFunction : IGPFunction
    {
        /// <summary>
        /// Filled from ParameterInfo on the first Validate call and then reused. Execute passes it
        /// to InternalValidate as the tool's parameter definitions.
        /// </summary>
        private IArray m_Parameters;
        private string m_ToolName = "chiseki2000toGeodatabase";
        private string m_MetaDataFile = "chiseki2000toGeodatabase.xml";
        /// <summary>
        /// Shared COM helper used for unpacking parameter values and for InternalValidate. It is
        /// released in the finalizer.
        /// </summary>
        private IGPUtilities3 m_GPUtilities = null;
        /// <summary>
        /// Last input-folder text seen by Validate. Comparing against it lets Validate rebuild the
        /// input table only when the folder changes, and not on every validation pass.
        /// </summary>
        private String m_strIn = "";
        public ChisekiImporterFunction()
        {
            // Created through Activator from the class type rather than with new. The result is
            // cast to IGPUtilities3.
            System.Type factoryType = typeof(GPUtilitiesClass);
            m_GPUtilities = (IGPUtilities3)System.Activator.CreateInstance(factoryType);
        }
        ~ChisekiImporterFunction()
        {
            // Releases the COM reference only if it really is a COM object, so a managed wrapper
            // is left alone.
            if (System.Runtime.InteropServices.Marshal.IsComObject(m_GPUtilities)) System.Runtime.InteropServices.Marshal.ReleaseComObject(m_GPUtilities);
        }
        #region IGPFunction Members

        public string Name
        {
            get
            {
                return m_ToolName;
            }
        }

        public string DisplayName
        {
            get
            {
                return "地籍フォーマット2000 → ジオデータベース （chiseki2000 to Geodatabase）";
            }
        }

        /// <summary>
        /// Builds a fresh array of four new parameter objects on every read. Validate keeps the
        /// first result in m_Parameters.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                IGPParameterEdit3 pGPParamEdit;

                IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();
                // 第１パラメータ：　入力フォルダ

                pGPParamEdit = new GPParameterClass();
                pGPParamEdit.DataType = new DEFolderTypeClass();
                // Defaults to an empty folder value, so GetAsText in Validate returns an empty
                // string until the user picks a folder.
                pGPParamEdit.Value = new DEFolderClass();         // Set up the default value type
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                // Set with the display name
                pGPParamEdit.DisplayName = "入力フォルダー";
                // Set the name of the parameter
                pGPParamEdit.Name = "input_folder";
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                // Add the parameter to the parameter array
                parameters.Add(pGPParamEdit);
                // 第２パラメータ：　 入力データ

                pGPParamEdit = new GPParameterClass();

                // Create and assigns data type using value table data type class
                IGPValueTableType pVTTypeInput = new GPValueTableTypeClass(); // Require a value table datatype
                // The type object describes the columns shown in the dialog, while the value table
                // holds the rows. Both get the same two string columns in the same order: column 0
                // is the input data name and column 1 is the output feature class name.
                IGPValueTable pValueTblInput = new GPValueTableClass();

                IGPDataType pGPStringDataTypeIn1 = new GPStringTypeClass();
                pVTTypeInput.AddDataType(pGPStringDataTypeIn1, "入力データ", 100, null);
                pValueTblInput.AddDataType(pGPStringDataTypeIn1);

                IGPDataType pGPStringDataTypeIn2 = new GPStringTypeClass();
                pVTTypeInput.AddDataType(pGPStringDataTypeIn2, "出力フィーチャクラス名", 100, null);
                pValueTblInput.AddDataType(pGPStringDataTypeIn2);

                // Create and assign domain to pGPParamEdit
                IGPCodedValueDomain pGPCodedValueDomain = new GPCodedValueDomainClass();
                // Slot 0 holds a coded-value domain. Validate replaces it with one listing the
                // .hed names found in the chosen folder.
                IGPCompositeDomain pGPCompositeDomain = new GPCompositeDomainClass();
                pGPCompositeDomain.AddDomain(pGPCodedValueDomain);
                pGPCompositeDomain.AddDomain(null);     // なにもしないとNull pointer errorをおこす。取り除かないとエラーになる
                pGPParamEdit.Domain = pGPCompositeDomain;

                pGPParamEdit.DataType = pVTTypeInput;
                pGPParamEdit.Value = pValueTblInput;

                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pGPParamEdit.DisplayName = "入力データ";
                pGPParamEdit.Name = "input_files";
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pGPParamEdit.Enabled = true;
                parameters.Add(pGPParamEdit);

                // 第３パラメータは　出力ワークスペース
                pGPParamEdit = new GPParameterClass();
                // Any workspace type is accepted here. Validate then rejects folder (shapefile)
                // workspaces, and Execute rejects anything other than Access, file geodatabase or
                // SDE.
                pGPParamEdit.DataType = new DEWorkspaceTypeClass();
                pGPParamEdit.Value = new DEWorkspaceClass();

                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                // Set the display name
                pGPParamEdit.DisplayName = "出力ジオデータベース";
                // Sets its variable name
                pGPParamEdit.Name = "output_ws";
                // Set the parameter type
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(pGPParamEdit);

                // 第４パラメータは　ブール値
                pGPParamEdit = new GPParameterClass();
                pGPParamEdit.DataType = new GPBooleanTypeClass();
                pGPParamEdit.Value = new GPBooleanClass();
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pGPParamEdit.DisplayName = "結合して出力";
                pGPParamEdit.Name = "chk_cmb";
                // Optional, so an unset flag reaches Validate and Execute as the default false
                // from a new GPBooleanClass.
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameters.Add(pGPParamEdit);

                return parameters;
            }
        }

        /// <summary>
        /// Rebuilds the input table when the folder changes and removes duplicate input names. It
        /// then runs the framework's own validation and finally checks output names. It returns at
        /// the first error found, so later checks run only when earlier ones pass.
        /// </summary>
        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            // Create any local objects.
            if (m_Parameters == null)
            {
                // Create the parameters
                m_Parameters = this.ParameterInfo;
            }

            // Create a new container for messages about the parameter values
            IGPMessages msgs = new GPMessagesClass();

            // Ensure that our messages container is the correct size, using our expected number of parameters
            msgs.InitializeMessages(paramvalues.Count);

            // 事前にパラメータを取得し、一連の出力パラメータチェックを行う
            IGPParameter pGPParam;

            // 第1引数　入力ディレクトリ
            pGPParam = (IGPParameter)paramvalues.get_Element(0);
            // Parameter 1 is unpacked into a value table. Its rows are edited in place below,
            // which changes what the dialog shows.
            IGPValue pGPValInput = pGPParam.Value;

            // 第2引数　入力ファイル群
            IGPValueTable pGPValueTableInputFiles = (IGPValueTable)m_GPUtilities.UnpackGPValue(paramvalues.get_Element(1));

            String strIn = pGPValInput.GetAsText();
            // Refill only when the folder text has changed and either a folder was already set
            // before or the table is empty. On the first pass after opening with saved rows,
            // m_strIn is empty and the table has records, so those rows are kept. A later change
            // of folder, for example from C:\a to C:\b, clears and refills them.
            if (m_strIn != strIn &&
                 (String.IsNullOrEmpty(m_strIn) == false || pGPValueTableInputFiles.RecordCount <= 0)
                )
            {
                m_strIn = strIn;
                if (!String.IsNullOrEmpty(m_strIn))
                {
                    //入力データの既定値、自動的にチェックする
                    pGPParam = (IGPParameter)paramvalues.get_Element(1);

                    // クリアする
                    while (pGPValueTableInputFiles.RecordCount > 0) pGPValueTableInputFiles.RemoveRecord(0);

                    // 新Domain
                    IGPCodedValueDomain pGPCodedValueDomainNew = new GPCodedValueDomainClass();

                    // 入力ディレクトリからファイルを検索する
                    string[] aryStringFiles = Array.FindAll(Directory.GetFiles(m_strIn), f => Path.GetExtension(f).Equals(".hed", StringComparison.OrdinalIgnoreCase)); // 入力フォルダの直下
                    // Only files directly in the folder with a .hed extension, compared
                    // case-insensitively, are listed. The domain codes are names without
                    // extension, so a.hed and a.HED would both give "a".
                    for (int i = 0; i < aryStringFiles.Length; i++)
                    {
                        string strInFileName = aryStringFiles.GetValue(i).ToString();
                        strInFileName = Path.GetFileNameWithoutExtension(strInFileName);
                        pGPCodedValueDomainNew.AddStringCode(strInFileName, strInFileName);
                    }
                    
                    // 新Domainの差替え
                    IGPCompositeDomain pGPCompositeDomainX = (IGPCompositeDomain)pGPParam.Domain;
                    // Replaces slot 0 of the composite domain built in ParameterInfo with the new
                    // list of names.
                    pGPCompositeDomainX.ReplaceDomain(0, pGPCodedValueDomainNew);
                    
                    //入力データteblに設定する、最初の列はINPUTデータ名、2列目は出力フィーチャークラス名。
                    IGPValueTable pGPValueTable = pGPValueTableInputFiles;
                    
                    // Builds one row per .hed file. Column 0 holds the bare file name. Column 1
                    // holds the same name with each character flagged by UtlString.IsKigo replaced
                    // by an underscore, so that the default output name passes the IsKigo check
                    // further down.
                    for (int i = 0; i < aryStringFiles.Length; i++)
                    {
                        string strInFileName = aryStringFiles.GetValue(i).ToString();
                        strInFileName = Path.GetFileNameWithoutExtension(strInFileName);

                        // Value Table
                        IArray valueArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
                        valueArray.Add(strInFileName);
                        // AddRecord is given only the first value. Both cells are then set by
                        // position through GetValue(i, 0) and GetValue(i, 1).
                        pGPValueTableInputFiles.AddRecord(valueArray);
                        // Set the properties of each property of the output.
                        // Value Table 1列目
                        IGPValue pGPValueTemp = pGPValueTable.GetValue(i, 0);
                        pGPValueTemp.SetAsText(strInFileName);

                        // Value Table ２列目
                        // フィーチャクラス名に矛盾の無いようにする処理を後付けする
                        UtlString utlStrMethod = new UtlString();
                        // Remove followed by Insert at the same index keeps the string length
                        // unchanged, so iHankaku still walks every original position.
                        for (int iHankaku = 0; iHankaku < strInFileName.Length; iHankaku++)
                        {
                            if (utlStrMethod.IsKigo(strInFileName, iHankaku))
                            {
                                strInFileName = strInFileName.Remove(iHankaku, 1);
                                strInFileName = strInFileName.Insert(iHankaku, "_");
                            }
                        }
                        valueArray.Add(strInFileName);
                        pGPValueTemp = pGPValueTable.GetValue(i, 1);
                        pGPValueTemp.SetAsText(strInFileName);
                    }
                    // Domainの差替え
                    pGPCompositeDomainX.ReplaceDomain(0, pGPCodedValueDomainNew);
                }
            }

            // 第3引数　出力ワークスペース
            // 出力ワークスペースは,　フォルダ以外にする。フォルダはシェープファイルと誤解される
            pGPParam = (IGPParameter)paramvalues.get_Element(2);
            // The workspace is checked only when text is present. An empty value is left to
            // InternalValidate, which handles required parameters.
            String strOutWs = pGPParam.Value.GetAsText().Trim();
            if (!String.IsNullOrEmpty(strOutWs))
            {
                // 似ているのは、DEWorkspace
                IDEWorkspace pOutWs = (IDEWorkspace)m_GPUtilities.UnpackGPValue(pGPParam);
                String strWsFID = pOutWs.WorkspaceFactoryProgID;
                // A missing factory ProgID or a shapefile factory means a plain folder was chosen.
                // The error is attached to parameter 2 and validation stops there.
                if (String.IsNullOrEmpty(strWsFID) || strWsFID.Contains("ShapefileWorkspace"))
                {
                    msgs.ReplaceError(2, -1, "フォルダーには出力できません:" + strOutWs);
                    return msgs;
                }
            }

            // 入力データの重複気化のために先にやっておく
            pGPParam = (IGPParameter)paramvalues.get_Element(1);
            // Unpacked again after the rows above may have been rebuilt. For each row j, any other
            // row k with the same column-0 text is removed, scanning k from the end.
            pGPValueTableInputFiles = (IGPValueTable)m_GPUtilities.UnpackGPValue(pGPParam);
            for (int j = 0; j < pGPValueTableInputFiles.RecordCount; j++)
            {
                pGPValInput = pGPValueTableInputFiles.GetValue(j, 0);
                for (int k = pGPValueTableInputFiles.RecordCount - 1; k >= 0; k--)
                {
                    if (j != k)
                    {
                        if (pGPValInput.GetAsText() == pGPValueTableInputFiles.GetValue(k, 0).GetAsText())
                        {
                            pGPValueTableInputFiles.RemoveRecord(k);
                        }
                    }
                }
            }

            // Let the tool validate the rest
            IGPMessages pInternalVal = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            // The returned message collection is cast to a single message so that IsError reports
            // whether any framework check failed. If one did, those messages are returned instead
            // of the local ones.
            IGPMessage pInternalVal2 = (IGPMessage)pInternalVal;
            if (pInternalVal2.IsError())
            {
                return pInternalVal;
            }

            pGPParam = (IGPParameter)paramvalues.get_Element(3);
            // Merge flag. When true, only row 0 is checked below, because Execute then writes
            // every file into the single output named in row 0.
            IGPBoolean pGPBExchange = (IGPBoolean)m_GPUtilities.UnpackGPValue(pGPParam);
            bool blnExchange = pGPBExchange.Value;
            

            // 出力フィーチャクラスの入れ替わりに対する対策

            for (int i = 0; i < pGPValueTableInputFiles.RecordCount; i++)
            {
                
                if (blnExchange && i > 0)
                {
                    break;
                }

                pGPValInput = pGPValueTableInputFiles.GetValue(i, 0);
                string strInputFileName = pGPValInput.GetAsText().Trim();

                // 出力フィーチャクラス名
                pGPValInput = pGPValueTableInputFiles.GetValue(i, 1);
                string strOutFCname = pGPValInput.GetAsText().Trim();
                // An empty output name stops validation with an error that names the input row.
                if (string.IsNullOrEmpty(strOutFCname))
                {
                    msgs.AddError(-1, "「出力フィーチャクラス名」が指定されていません\n（データ名：" + strInputFileName + "）");
                    return msgs;
                }
                UtlString utlStrMethod = new UtlString();
                // Any character for which UtlString.IsKigo returns true makes the whole output
                // name invalid. The default names built above already have such characters
                // replaced.
                for (int iHankaku = 0; iHankaku < strOutFCname.Length; iHankaku++)
                {
                    if (utlStrMethod.IsKigo(strOutFCname, iHankaku))
                    {
                        msgs.AddError(-1, "「出力データ名」に使用できない文字が含まれています" + "\n（データ名：" + strInputFileName + "）");
                        return msgs;
                    }
                }
                
            }

            return msgs;
        }

        /// <summary>
        /// Reads the same four parameters, decides the output kind from the workspace factory
        /// ProgID and opens the workspace. It then picks free table names and runs Importer. Any
        /// exception is reported as a tool error, and the finally block closes and releases the
        /// workspace and the last opened table.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            // １．ワークスペースを入手する
            ChkFc checkFc = new ChkFc();
            IWorkspace2 pWs = null;
            ITable pTbl = null;

            // Validate
            // First validate the parameters

            IGPMessages pInternalVal = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            // Errors found by the framework are copied into the tool's message list, and nothing
            // is imported.
            IGPMessage pInternalVal2 = (IGPMessage)pInternalVal;
            if (pInternalVal2.IsError())
            {
                message.AddMessages(pInternalVal);
                return;
            }


            try
            {
                Importer impChiseki = new Importer();

                // 第1引数　入力ディレクトリ
                IGPParameter pGPParam;
                pGPParam = (IGPParameter)paramvalues.get_Element(0);
                // Each input path is built as folder + "\" + the column-0 name, with no extension,
                // so Importer receives a base path per row.
                string strInput = pGPParam.Value.GetAsText();

                ArrayList alInFiles = new ArrayList();
                ArrayList alInTbaleName = new ArrayList();
                // 第2引数　入力ファイル群
                pGPParam = (IGPParameter)paramvalues.get_Element(1);
                IGPValue pGPValInput = m_GPUtilities.UnpackGPValue(pGPParam);
                IGPValueTable pGPValueTableInputFiles = (IGPValueTable)pGPValInput;

                for (int i = 0; i < pGPValueTableInputFiles.RecordCount; i++)
                {
                    // Valueの取出
                    string strInFileName = strInput + "\\" + pGPValueTableInputFiles.GetValue(i, 0).GetAsText();
                    if (string.IsNullOrEmpty(strInFileName))
                    {
                        break; // 末端まで処理したと見做す
                    }
                    alInFiles.Add(strInFileName);

                    // Column-1 names are stored in the same order as alInFiles, so index i pairs
                    // an input path with its output name.
                    string strFCname = pGPValueTableInputFiles.GetValue(i, 1).GetAsText();
                    if (string.IsNullOrEmpty(strInFileName))
                    {
                        throw new Exception("フィーチャクラス名が指定されていません");
                    }
                    alInTbaleName.Add(strFCname);
                }

                // 第3引数　出力ワークスペース
                pGPParam = (IGPParameter)paramvalues.get_Element(2);
                string strOutput = pGPParam.Value.GetAsText();
                IGPValue pGPValOutput = m_GPUtilities.UnpackGPValue(pGPParam);
                IDEWorkspace pGPValueOutputWs = (IDEWorkspace)pGPValOutput;
                // Starts as OUT_SHP but is always overwritten below or replaced by a thrown
                // exception, so shapefile output is never used.
                OutTypeEnum outType = OutTypeEnum.OUT_SHP;

                // Matched by substring of the factory ProgID: Access gives OUT_GDB, FileGDB gives
                // OUT_FGDB and Sde gives OUT_SDE. Any other ProgID ends the run through the catch
                // block.
                if (pGPValueOutputWs.WorkspaceFactoryProgID.Contains("AccessWorkspace"))
                {
                    outType = OutTypeEnum.OUT_GDB;
                }
                else if (pGPValueOutputWs.WorkspaceFactoryProgID.Contains("FileGDBWorkspace"))
                {
                    outType = OutTypeEnum.OUT_FGDB;
                }
                else if (pGPValueOutputWs.WorkspaceFactoryProgID.Contains("SdeWorkspace"))
                {
                    outType = OutTypeEnum.OUT_SDE;
                }
                else
                {
                    throw new Exception("無効な出力ワークスペースが指定されました");
                }

                // 第4引数　ブール値
                pGPParam = (IGPParameter)paramvalues.get_Element(3);
                IGPValue pGPValMerge = m_GPUtilities.UnpackGPValue(pGPParam);
                IGPBoolean pGPBMerge = (IGPBoolean)pGPValMerge;
                bool blnMerge = pGPBMerge.Value;

                // ワークスペースをオープンする
                pWs = checkFc.DEWS_WS(pGPValueOutputWs, strOutput);

                // 複数のトランザクションがあるときに、テーブル作成のつど先行ファイルを探す
                for (int i = 0; i < alInTbaleName.Count; i++)
                {
                    // テーブル名を画定する
                    string strTN = string.Concat("HED_", (string)alInTbaleName[i]);
                    // Tries HED_ plus the name, then _1 up to _100, stopping at the first name
                    // OpenTbl cannot open. For example, if HED_A exists and HED_A_1 does not,
                    // strTN becomes HED_A_1. If all 100 names exist, the loop ends with the _100
                    // name.
                    for (int j = 0; j < 100; j++)
                    {
                        pTbl = checkFc.OpenTbl(pWs, strTN);
                        if (pTbl == null)
                        {
                            break;
                        }
                        strTN = string.Concat("HED_", (string)alInTbaleName[i], "_", (j + 1).ToString());
                    }
                    // Substring(4) drops the "HED_" prefix, so the output name becomes "A_1" in
                    // the example above.
                    alInTbaleName[i] = strTN.Substring(4);
                }

                // If the cancel tracker rejects these settings, it is set to null. After that, no
                // progress is shown and no cancellation is checked.
                try
                {
                    TrackCancel.CancelOnClick = true;
                    TrackCancel.CancelOnKeyPress = true;
                }
                catch (Exception)
                {
                    TrackCancel = null;
                }

                // With merge on, or only one file, all files go to Importer in one call using the
                // first output name. SDE output is given connection properties, and other kinds
                // get the workspace path and output kind.
                if (blnMerge || alInFiles.Count == 1)
                {
                    impChiseki.TrackCancel = TrackCancel;
                    if (outType == OutTypeEnum.OUT_SDE)
                    {
                        impChiseki.Execute(alInFiles, pGPValueOutputWs.ConnectionProperties, (string)(alInTbaleName[0]));
                    }
                    else
                    {
                        impChiseki.Execute(alInFiles, strOutput, outType, (string)(alInTbaleName[0]));
                    }
                }
                else
                {
                    // Per-file mode reuses a one-element list for each call. Importer gets no
                    // tracker here, because progress and cancellation are handled in this loop.
                    ArrayList _alInFiles = new ArrayList();
                    impChiseki.TrackCancel = null;
                    IStepProgressor pStepProgressor = null;
                    if (TrackCancel != null)
                    {
                        pStepProgressor = (IStepProgressor)TrackCancel.Progressor;
                        if (pStepProgressor != null)
                        {
                            pStepProgressor.MinRange = 0;
                            // The range is count + 1, so the bar is set to position i + 1 just
                            // before importing file i and never reaches the maximum.
                            pStepProgressor.MaxRange = alInTbaleName.Count + 1;
                            pStepProgressor.StepValue = 1;
                            pStepProgressor.Show();
                        }
                    }
                    for (int i = 0; i < alInTbaleName.Count; i++)
                    {
                        if (TrackCancel != null)
                        {
                            int pos = i + 1;
                            if (pStepProgressor != null)
                                pStepProgressor.Message = pos.ToString() + "/" + alInTbaleName.Count.ToString() + " 処理中:" + alInFiles[i];
                            // Continue is checked before each file. On cancel, files already
                            // imported stay in place, a warning is added and the remaining files
                            // are skipped.
                            if (!TrackCancel.Continue())
                            {
                                TrackCancel.Cancel();
                                message.AddWarning("処理をキャンセルしました");
                                break;
                            }
                            if (pStepProgressor != null)
                                pStepProgressor.Position = pos;
                        }
                        _alInFiles.Clear();
                        _alInFiles.Add(alInFiles[i]);
                        if (outType == OutTypeEnum.OUT_SDE)
                        {
                            impChiseki.Execute(_alInFiles, pGPValueOutputWs.ConnectionProperties, (string)(alInTbaleName[i]));
                        }
                        else
                        {
                            impChiseki.Execute(_alInFiles, strOutput, outType, (string)(alInTbaleName[i]));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Marks the tracker as cancelled, then reports the exception text as the tool's
                // error.
                if (TrackCancel != null) TrackCancel.Cancel();
                message.AddError(-1, ex.Message);
            }
            finally
            {
                // Only the table left from the last OpenTbl call is released here.
                if (pTbl != null)
                {
                    if (System.Runtime.InteropServices.Marshal.IsComObject(pTbl)) System.Runtime.InteropServices.Marshal.ReleaseComObject(pTbl);
                    pTbl = null;
                }
                if (pWs != null)
                {
                    // The workspace is closed through ChkFc before its COM reference is released.
                    checkFc.CloseWorkspace(pWs);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(pWs)) System.Runtime.InteropServices.Marshal.ReleaseComObject(pWs);
                    pWs = null;
                }
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new GPFunctionFactory();
                // Resolves this tool's name through the GPFunctionFactory using the same
                // m_ToolName returned by Name.
                return (IName)functionFactory.GetFunctionName(m_ToolName);
            }
        }

        /// <summary>
        /// Returns null for every parameter, and no renderer is used.
        /// </summary>
        public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get
            {
                return 0;
            }
        }

        public string HelpFile
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// Always reports the tool as licensed, so no license check runs before Execute.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get
            {
                return m_MetaDataFile;
            }
        }

        /// <summary>
        /// Null means the framework's standard tool dialog is used.
        /// </summary>
        public UID DialogCLSID
        {
            get
            {
                return null;
            }
        }
        #endregion

    }
}

/*
 * Defines an ArcGIS geoprocessing tool, COM-visible through IGPFunction, that loads XML or ZIP
 * input files into a geodatabase by way of Importer. ParameterInfo lays out five parameters in a
 * fixed order that Validate and Execute address only by index: 0 input files, 1 output workspace,
 * 2 merge flag, 3 DEM 5m flag, 4 coordinate system. Validate removes repeated file names, checks
 * each file with Importer, refuses personal geodatabase and folder outputs, and enables parameters
 * 3 and 4 from parameter 2. Execute validates once more, feeds everything to an Importer and runs
 * it. The parameter template cached by Validate is reused by Execute.
 */
using System;
using System.Linq;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using OBVOZO.ArcGIS.KibanConverter;

namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// With no generated class interface and a fixed Guid, COM sees this class only through its
    /// implemented interfaces under a stable CLSID.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), Guid("D567E5EA-C6A1-4AFC-8740-5CDC5A6B323F"), ComVisible(true)]
    public class KibanImporterFunction : IGPFunction
    {
        /// <summary>
        /// Holds the parameter template from ParameterInfo; stays null until Validate first runs,
        /// and afterwards serves as the reference both methods pass to InternalValidate.
        /// </summary>
        IArray m_Parameters = null;
        /// <summary>
        /// Returned as Name and used in FullName to ask GPFunctionFactory for the function name
        /// object.
        /// </summary>
        string m_ToolName = "ImportFGDGML";
        string m_MetaDataFile = "ImportFGDGML.xml";
        IGPUtilities3 m_GPUtilities = null;

        public KibanImporterFunction()
        {
            //GPUtilitiesオブジェクトを取得
            Type type = typeof(GPUtilitiesClass);
            // The GPUtilities object is created once per instance and is used
            // by both Validate and Execute.
            m_GPUtilities = (IGPUtilities3)Activator.CreateInstance(type);
        }

        /// <summary>
        /// Called by the garbage collector; it releases the COM reference kept in m_GPUtilities,
        /// and the IsComObject test means ReleaseComObject only ever sees a COM wrapper.
        /// </summary>
        ~KibanImporterFunction()
        {
            if (System.Runtime.InteropServices.Marshal.IsComObject(m_GPUtilities)) System.Runtime.InteropServices.Marshal.ReleaseComObject(m_GPUtilities);
        }
  
        #region IGPFunction メンバ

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
                return "基盤地図情報 (GML) のインポート (Import FGD(GML))";
            }
        }

        /// <summary>
        /// Each read creates fresh parameter objects, so the array cached in m_Parameters is not
        /// shared with arrays handed out later.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IArray Paramerters = new ArrayClass();

                // A one-column table of files: the type carries the column label and width 150,
                // and the empty value table gets the same data type so it can hold file records.
                IGPValueTableType xmlFilesType = new GPValueTableTypeClass();
                IGPValueTable xmlFilesValueTable = new GPValueTableClass();

                IGPDataType xmlFileType = new ESRI.ArcGIS.DataSourcesFile.DEFileTypeClass();
                xmlFilesType.AddDataType(xmlFileType, "入力ファイル リスト", 150, null);
                xmlFilesValueTable.AddDataType(xmlFileType);

                IGPParameterEdit3 param;
                // Input XML/ZIP files
                param = new GPParameterClass();
                param.DataType = (IGPDataType)xmlFilesType;
                param.Value = (IGPValue)xmlFilesValueTable;
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "入力ファイル (XML/ZIP)";
                param.Name = "input_files";
                // Only .xml and .zip files can be picked, the same two extensions Validate checks.
                IGPFileDomain fileDomain = new GPFileDomainClass();
                fileDomain.AddType("xml");
                fileDomain.AddType("zip");
                param.Domain = (IGPDomain)fileDomain;
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                Paramerters.Add(param);
                // Output geodatabase
                param = new GPParameterClass();
                // Declared as an input-direction workspace; Execute passes it to
                // Importer.SetOutputWorkspace as the destination.
                param.DataType = new DEWorkspaceTypeClass();
                param.Value = (IGPValue)new DEWorkspaceClass();
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "出力ジオデータベース";
                param.Name = "output_ws";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                Paramerters.Add(param);
                // Check for output combined data
                param = new GPParameterClass();
                param.DataType = new GPBooleanTypeClass();
                param.Value = (IGPValue)new GPBooleanClass();
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "結合して出力";
                param.Name = "chk_cmb";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                Paramerters.Add(param);
                // Check for combined DEM 5m (enabled by chk_cmb in Validate)
                param = new GPParameterClass();
                param.DataType = new GPBooleanTypeClass();
                param.Value = (IGPValue)new GPBooleanClass();
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "標高メッシュ (5m) を結合";
                param.Name = "chk_dem5m";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                // Disabled at first; Validate turns it on or off with the merge flag each time it
                // runs.
                param.Enabled = false;
                Paramerters.Add(param);
                // Geographic coordinate system (enabled by chk_cmb in Validate)
                param = new GPParameterClass();
                param.DataType = new GPStringTypeClass();
                // The default value JGD2011 is one of the two codes given as the first
                // AddStringCode argument; when merging, Execute forwards the chosen value as text.
                IGPCodedValueDomain coord_codes = new GPCodedValueDomainClass();
                coord_codes.AddStringCode("JGD2000", "GCS_JGD_2000");
                coord_codes.AddStringCode("JGD2011", "GCS_JGD_2011");
                param.Domain = (IGPDomain)coord_codes;
                IGPString gString;
                gString = new GPStringClass();
                gString.Value = "JGD2011";
                param.Value = (IGPValue)gString;
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "地理座標系";
                param.Name = "input_coord";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                param.Enabled = false;
                Paramerters.Add(param);
                return Paramerters;
            }
        }

        /// <summary>
        /// An invalid input file yields an error on parameter 0 and an invalid output workspace one
        /// on parameter 1, each returned at once; otherwise enablement is updated and
        /// InternalValidate's result is returned.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            //引数を取得
            if (m_Parameters == null)
            {
                // Read through the IGPFunction interface and kept, so later Validate calls and
                // Execute use the same template.
                m_Parameters = ((IGPFunction)this).ParameterInfo;
            }

            IGPMessages message = new GPMessagesClass();
            // One message slot per parameter, so error indexes 0 and 1 line up with the input and
            // output parameters.
            message.InitializeMessages(paramvalues.Count);

            // This Importer gets no message set; it serves here only to check files.
            Importer importer = new Importer();

            IGPParameter pGpIn = (IGPParameter)paramvalues.get_Element(0);
            IGPValue pIn = m_GPUtilities.UnpackGPValue(pGpIn);
            IGPValueTable pGValueTable = (IGPValueTable)pIn;
            // Without any input records, neither the file checks nor the output workspace check
            // run.
            if (pGValueTable != null && pGValueTable.RecordCount > 0)
            {
                //重複する入力値を削除
                for (int i = 0; i < pGValueTable.RecordCount; ++i)
                {
                    // With records A and B sharing a file name, the first pass finds B, removes A
                    // and moves i back to -1; B then sits at index 0 with no other match and is
                    // kept, so the last duplicate wins.
                    string path = pGValueTable.GetValue(i, 0).GetAsText();
                    bool found = false;
                    for (int j = 0; j < pGValueTable.RecordCount; ++j)
                    {
                        if (i == j)
                            continue;
                        string path2 = pGValueTable.GetValue(j, 0).GetAsText();
                        // File names alone are compared, case-sensitively: the same name in two
                        // folders is a duplicate, names differing only in case are not.
                        if (System.IO.Path.GetFileName(path2) == System.IO.Path.GetFileName(path))
                        {
                            //重複するファイル名を削除
                            pGValueTable.RemoveRecord(i);
                            // After RemoveRecord the next record moves into index i, and stepping
                            // back makes sure it is checked rather than skipped.
                            --i;
                            found = true;
                            break;
                        }
                    }
                    if (found)
                        continue;

                    //入力ファイルを検査する
                    string ext = System.IO.Path.GetExtension(path).ToLower();
                    // ext was lowered, so upper- or mixed-case extensions reach these branches
                    // too.
                    if (ext == ".xml")
                    {
                        string mesh;
                        string jpgen;
                        // The mesh and jpgen results are not used; only whether the check passes
                        // matters.
                        if (!importer.CheckXmlFile(path, out mesh, out jpgen))
                        {
                            message.ReplaceError(0, -1, "無効な入力ファイルが指定されています:" + path);
                            return message;
                        }
                    }
                    else if (ext == ".zip")
                    {
                        // Placeholders only; CheckZipFile assigns all three through its out
                        // parameters.
                        string[] meshs = new string[] {};
                        string[] jpgens = new string[] {};
                        string[] paths = new string[] {};
                        if (!importer.CheckZipFile(path, out meshs, out paths, out jpgens))
                        {
                            message.ReplaceError(0, -1, "無効な入力ファイルが指定されています:" + path);
                            return message;
                        }
                    }
                    else
                    { 
                        //無効な入力ファイルだが、ここでは何もしない
                        return message;
                    }
                }
                // Only duplicates are removed, so at least one record is left; the output check
                // then runs.
                if (pGValueTable.RecordCount > 0)
                {
                    pGpIn = (IGPParameter)paramvalues.get_Element(1);
                    // Surrounding spaces are trimmed, so a blank entry counts as empty.
                    string output = pGpIn.Value.GetAsText().Trim();
                    pIn = pGValueTable.GetValue(0,0);

                    // When no output is given yet, the workspace type is not checked.
                    if (string.IsNullOrEmpty(output))
                    {
                    }
                    else
                    {
                        //出力ワークスペース　GeoDatabase ワークスペースかを検査する
                        IDEWorkspace pOut = (IDEWorkspace)m_GPUtilities.UnpackGPValue(pGpIn);
                        // The workspace factory ProgID tells which kind of workspace was chosen.
                        string progName = pOut.WorkspaceFactoryProgID;

                        // AccessWorkspace marks a personal geodatabase and is refused; an empty
                        // ProgID or ShapefileWorkspace marks a folder and is refused; other
                        // ProgIDs are accepted.
                        if (progName.Contains("AccessWorkspace"))
                        {
                            //パーソナルジオデータベース
                            message.ReplaceError(1, -1, "パーソナルジオデータベースには出力できません:" + output);
                            return message;
                        }
                        else if (string.IsNullOrEmpty(progName) || progName.Contains("ShapefileWorkspace"))
                        {
                            message.ReplaceError(1, -1, "フォルダーには出力できません:" + output);
                            return message;
                        }
                    }
                }
            }

            //複数結合にチェックがあれば、座標系を有効にする
            pGpIn = (IGPParameter)paramvalues.get_Element(2);
            // The merge checkbox value is unpacked before use so a bound variable is resolved.
            pIn = m_GPUtilities.UnpackGPValue(pGpIn);
            IGPBoolean pInput = (IGPBoolean)pIn;

            pGpIn = (IGPParameter)paramvalues.get_Element(3);
            IGPParameterEdit pGpParam = (IGPParameterEdit)pGpIn;
            // Parameters 3 and 4 are enabled only while merging is checked, as Execute ignores
            // them otherwise.
            pGpParam.Enabled = pInput.Value;
           
            pGpIn = (IGPParameter)paramvalues.get_Element(4);
            IGPParameterEdit pDEM5mParam = (IGPParameterEdit)pGpIn;
            pDEM5mParam.Enabled = pInput.Value;

            // Checks all values against the cached template, passing updateValues through, and
            // returns its messages for the dialog.
            IGPMessages msg = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage msg2 = (IGPMessage)msg;
            if (msg2.IsError())
                return msg;

            return msg;
        }

        public void Execute(IArray paramvalues, ITrackCancel TrackCancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // Runs the standard validation without updating values; it uses m_Parameters, which
            // only Validate sets, so Validate must have run on this instance before Execute.
            IGPMessages errmessage = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            IGPMessage errmessage2 = (IGPMessage)errmessage;
            if (errmessage2.IsError())
            {
                message.AddMessages(errmessage);
                return;
            }

            // Exceptions from anything below, the explicit throws for workspace and files
            // included, are handled by the catch at the end.
            try
            {
                //プロセスオブジェクトを作る
                using (Importer importer = new Importer(message))
                {

                    //引数取得
                    IGPParameter pGpIn = (IGPParameter)paramvalues.get_Element(0);
                    // Each record of this table carries one input path in column 0.
                    IGPValue pIn = m_GPUtilities.UnpackGPValue(pGpIn);
                    IGPValueTable pTable = (IGPValueTable)pIn;

                    //出力ワークスペース
                    pGpIn = (IGPParameter)paramvalues.get_Element(1);
                    string output = pGpIn.Value.GetAsText();
                    pIn = m_GPUtilities.UnpackGPValue(pGpIn);
                    IDEWorkspace pWorkspace = (IDEWorkspace)pIn;

                    // The output workspace is set ahead of any input file; if Importer rejects it,
                    // the throw ends the run through the catch block.
                    if (!importer.SetOutputWorkspace(pWorkspace, pIn.GetAsText()))
                    {
                        throw new Exception("無効な出力ワークスペースが指定されました");
                    }

                    //複数結合
                    pGpIn = (IGPParameter)paramvalues.get_Element(2);
                    pIn = m_GPUtilities.UnpackGPValue(pGpIn);
                    IGPBoolean pInput = (IGPBoolean)pIn;
                    // Importer.IsMerge then decides whether the DEM 5m flag and the coordinate
                    // system are read at all.
                    importer.IsMerge = pInput.Value;

                    //標高メッシュ(5m) 結合
                    importer.IsMergeDEM5m = false;
                    // Unless merging, IsMergeDEM5m stays false no matter how its checkbox is set.
                    if (importer.IsMerge)
                    {
                        pGpIn = (IGPParameter)paramvalues.get_Element(3);
                        pIn = m_GPUtilities.UnpackGPValue(pGpIn);
                        pInput = (IGPBoolean)pIn;
                        importer.IsMergeDEM5m = pInput.Value;
                    }

                    // Allows cancelling by mouse click or key press during the import.
                    if (TrackCancel != null)
                    {
                        TrackCancel.CancelOnClick = true;
                        TrackCancel.CancelOnKeyPress = true;
                    }

                    // n holds the previous AddFile result and m the latest; when a file leaves it
                    // unchanged, say 5 before and 5 after, the file added nothing and the run
                    // stops with its name.
                    int n = 0;
                    int m = 0;
                    for (int rec = 0; rec < pTable.RecordCount; ++rec)
                    {
                        n = m;
                        string fileName = pTable.GetValue(rec, 0).GetAsText();
                        m = importer.AddFile(fileName);
                        if (n == m)
                        {
                            //処理する属性がない => 入力ファイルが無効
                            throw new Exception("無効な入力ファイルが指定されました:" + fileName);
                        }
                    }

                    //地理座標系
                    importer.GeographicCoordinate = "";
                    // GeographicCoordinate is left empty when not merging, consistent with
                    // parameter 4 being disabled then.
                    if (importer.IsMerge)
                    {
                        pGpIn = (IGPParameter)paramvalues.get_Element(4);
                        pIn = m_GPUtilities.UnpackGPValue(pGpIn);
                        importer.GeographicCoordinate = pIn.GetAsText();
                    }
                 

                    // Starts the import once the workspace, flags, files and coordinate system are
                    // set, handing over the cancel tracker.
                    importer.Execute(TrackCancel);

                }
            }
            catch (System.Exception ex)
            {
                // Cancels the tracker, then records ex.ToString(), which includes the stack trace,
                // as the error text.
                if (TrackCancel!=null)  TrackCancel.Cancel();
                message.AddError(-1, ex.ToString());
            }
        }

        public IName FullName
        {
            get 
            {
                // The name object comes from the geoprocessing function factory, looked up by
                // m_ToolName.
                IGPFunctionFactory funcFact = new GPFunctionFactory();
                return (IName)funcFact.GetFunctionName(m_ToolName);
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            // No renderer is provided for any parameter.
            return null;
        }
        
        public int HelpContext
        {
            get 
            {
                // There is no help topic for this tool.
                return 0;
            }
        }

        public string HelpFile
        {
            get 
            {
                // There is no help file either.
                return "";
            } 
        }

        public bool IsLicensed()
        {
            // Licensing is not checked; the tool always reports it can run.
            return true;
        }

        public string MetadataFile
        {
            get 
            { 
                // The metadata file name is returned as stored in m_MetaDataFile.
                return m_MetaDataFile; 
            }
        }

        public UID DialogCLSID
        {
            get
            {
                // A null value supplies no custom dialog class for the tool.
                return null;
            }
        }

        #endregion
    }
}

/*
 * Runs a geoprocessing tool that imports one or more DM files into a geodatabase through
 * OBVOZO.ArcGIS.DMImporter.Importer. ParameterInfo declares eleven parameters, and Validate and
 * Execute both read them by position, so the three must stay in the same order. Validate fills
 * empty datum, zone, encoding and prefix values from the first listed file, then adds its own
 * checks after the framework's InternalValidate. Execute validates again and turns the values into
 * Importer settings and a projected spatial reference. It can scan every file for 3D layers first,
 * then calls Importer.Execute once per existing file, reporting progress and checking for
 * cancellation through ITrackCancel.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using System.Reflection;
using OBVOZO.ArcGIS.GPJPDataCnv;

namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// Implements IGPFunction, so the geoprocessing framework reads ParameterInfo, then calls
    /// Validate as values change and Execute when the tool runs.
    /// </summary>
    public class DMImporterFunction : IGPFunction
    {
        /// <summary>
        /// Parameter definitions, cached the first time Validate runs; Execute passes this field to
        /// InternalValidate as it stands and never assigns it.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Tool name, returned by Name and used by FullName to look up the function name.
        /// </summary>
        private string m_ToolName = "DMtoGeodatabase";
        private string m_metadatafile = "DMtoGeodatabase.xml";
        /// <summary>
        /// Created in the constructor and shared by Validate and Execute to unpack, pack and
        /// internally validate parameter values.
        /// </summary>
        private IGPUtilities3 m_GPUtilities = null;

        /// <summary>
        /// Creates GPUtilitiesClass through Activator.CreateInstance and keeps it as IGPUtilities3
        /// for the life of the instance.
        /// </summary>
        public DMImporterFunction()
        {
            System.Type type =
                typeof(GPUtilitiesClass);
            m_GPUtilities = (IGPUtilities3)System.Activator.CreateInstance(type);
        }
        #region IGPFunction members

        /// <summary>
        /// Releases the COM wrapper for the utilities object, but only when it is a COM object.
        /// </summary>
        ~DMImporterFunction()
        {                                      
            if (System.Runtime.InteropServices.Marshal.IsComObject(m_GPUtilities)) System.Runtime.InteropServices.Marshal.ReleaseComObject(m_GPUtilities);
        }        

        public UID DialogCLSID
        {
            get
            {
                return null;
            }
        }

        public string DisplayName
        {
            get
            {
                return "DM → ジオデータベース （DM to Geodatabase）";
            }
        }

        public IName FullName
        {
            get
            {
                // Builds a new GPFunctionFactory on each call and asks it for the function name
                // registered under m_ToolName.
                IGPFunctionFactory factory = new GPFunctionFactory();
                return (IName)factory.GetFunctionName(m_ToolName);
            }
        }

        public object GetRenderer(IGPParameter pParam)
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
        /// The tool reports itself as licensed without checking anything.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get
            {
                return m_metadatafile;
            }
        }

        public string Name
        {
            get
            {
                return m_ToolName;
            }
        }

        /// <summary>
        /// Builds a new array of eleven parameters on each read. Positions 0 to 10 are input_files,
        /// input_coord, input_coord_no, input_lang, output_ws, output_pfx, chk_cmb, chk_lyr,
        /// output_lyr, chk_kbn99 and chk_mask, and Validate and Execute read them by these indexes.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IArray Paramerters = new ArrayClass();

                // The input list is a value table whose single column holds file values; the type
                // describes the column and the table holds the rows.
                IGPValueTableType dmFilesType = new GPValueTableTypeClass();
                IGPValueTable dmFilesValueTable = new GPValueTableClass();

                IGPDataType dmFileType = new DEFileTypeClass();
                // Adds the file column to the table type with a display width of 150.
                dmFilesType.AddDataType(dmFileType, "入力ファイル リスト", 150, null);
                dmFilesValueTable.AddDataType(dmFileType);

                IGPParameterEdit3 param;
                // Input DM files
                param = new GPParameterClass();
                param.DataType = (IGPDataType)dmFilesType;
                param.Value = (IGPValue)dmFilesValueTable;
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "入力 DM ファイル";
                param.Name = "input_files";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                Paramerters.Add(param);
                // Input geodetic datum
                param = new GPParameterClass();
                param.DataType = new GPStringTypeClass();
                // Coded values for the datum parameter; Validate writes the codes JGD2000, JGD2011
                // or TOKYO, and Execute compares the text against TOKYO and JGD2011 when it picks
                // the spatial reference base.
                IGPCodedValueDomain coord_codes = new GPCodedValueDomainClass();
                coord_codes.AddStringCode("JGD2000", "GCS_JGD_2000");
                coord_codes.AddStringCode("JGD2011", "GCS_JGD_2011");
                coord_codes.AddStringCode("TOKYO", "GCS_Tokyo");
                param.Domain = (IGPDomain)coord_codes;
                IGPString gString;
                gString = new GPStringClass();
                param.Value = (IGPValue)gString;
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "測地系";
                param.Name = "input_coord";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                Paramerters.Add(param);
                // Input geomatric coordinate system no.
                param = new GPParameterClass();
                param.DataType = new GPStringTypeClass();
                coord_codes = new GPCodedValueDomainClass();
                // Zone codes run from "1" to "19". Validate keeps an auto-filled zone inside the
                // same range, and Execute adds the number to a base to get a coordinate system
                // code.
                for (int i = 1; i <= 19; i++)
                    coord_codes.AddStringCode(i.ToString(), i.ToString());
                param.Domain = (IGPDomain)coord_codes;
                gString = new GPStringClass();
                param.Value = (IGPValue)gString;
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "平面直角座標系の系番号";
                param.Name = "input_coord_no";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                Paramerters.Add(param);
                // Input text encoding
                param = new GPParameterClass();
                param.DataType = new GPStringTypeClass();
                coord_codes = new GPCodedValueDomainClass();
                // Encoding codes: Validate picks SJIS or JIS from the file version, and Execute
                // passes the text to Importer.InLang.
                coord_codes.AddStringCode("SJIS", "SHIFT-JIS");
                coord_codes.AddStringCode("JIS", "JIS");
                param.Domain = (IGPDomain)coord_codes;
                gString = new GPStringClass();
                param.Value = (IGPValue)gString;
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "文字コード";
                param.Name = "input_lang";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                Paramerters.Add(param);
                // Output geodatabase
                param = new GPParameterClass();
                // The output workspace value; Validate and Execute inspect its
                // WorkspaceFactoryProgID to accept or reject it and to choose the output type.
                param.DataType = new DEWorkspaceTypeClass();
                param.Value = (IGPValue)new DEWorkspaceClass();
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "出力ジオデータベース";
                param.Name = "output_ws";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                Paramerters.Add(param);
                // Output prefix
                param = new GPParameterClass();
                param.DataType = new GPStringTypeClass();
                param.Value = (IGPValue)new GPStringClass();
                // This optional prefix is declared with Output direction, but Validate writes a
                // default into it and Execute reads it as the name passed to the importer.
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                param.DisplayName = "出力データ名";
                param.Name = "output_pfx";
                // Optional, but Validate requires it when combined output is checked.
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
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
                // Check for create layer file
                param = new GPParameterClass();
                param.DataType = new GPBooleanTypeClass();
                param.Value = (IGPValue)new GPBooleanClass();
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "レイヤー ファイルを生成";
                param.Name = "chk_lyr";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                Paramerters.Add(param);
                // Output folder for layer file
                param = new GPParameterClass();
                param.DataType = new DEFolderTypeClass();
                param.Value = (IGPValue)new DEFolderClass();
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "レイヤー ファイル出力フォルダー";
                param.Name = "output_lyr";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                Paramerters.Add(param);
                // Check for symbology of Code#99
                param = new GPParameterClass();
                param.DataType = new GPBooleanTypeClass();
                // chk_kbn99 starts unchecked; Execute copies it to Importer.Kbn99.
                IGPBoolean checked_val = new GPBooleanClass();
                checked_val.Value = false;
                param.Value = (IGPValue)checked_val;
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "図形区分 99 にシンボルを適用";
                param.Name = "chk_kbn99";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                Paramerters.Add(param);
                // Check for symbology of Text
                param = new GPParameterClass();
                param.DataType = new GPBooleanTypeClass();
                checked_val = new GPBooleanClass();
                // chk_mask starts checked; Execute maps it to Importer.MaskSize 1 when checked,
                // otherwise 0.
                checked_val.Value = true;
                param.Value = (IGPValue)checked_val;
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                param.DisplayName = "注記に縁取りを付加";
                param.Name = "chk_mask";
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                Paramerters.Add(param);
                return Paramerters;
            }
        }

        /// <summary>
        /// Fills in defaults, rejects shapefile or unknown workspaces, then runs InternalValidate
        /// and adds checks on the prefix, combined output and layer folder. Every custom error
        /// returns at once, so later checks run only while earlier ones pass.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            // The importer is used here only to read header values from the first input file.
            OBVOZO.ArcGIS.DMImporter.Importer importer = new OBVOZO.ArcGIS.DMImporter.Importer();

            // The definitions are needed for InternalValidate and are built once per instance.
            if (m_Parameters == null)
            {
                m_Parameters = ((IGPFunction)this).ParameterInfo;
            }
            IGPMessages s_validateMessages = new GPMessagesClass();
            // Sized to the number of parameters so ReplaceError can address the output workspace
            // parameter at index 4.
            s_validateMessages.InitializeMessages(paramvalues.Count);
            IGPParameter gpParam;
            IGPValue gpValue;
            gpParam = (IGPParameter)paramvalues.get_Element(0);
            gpValue = m_GPUtilities.UnpackGPValue(gpParam);
            IGPValueTable dmFilesValueTable = (IGPValueTable)gpValue;

            // Defaults and the workspace check run only when at least one file is listed; with no
            // files, control goes straight to InternalValidate.
            if (dmFilesValueTable != null) if (dmFilesValueTable.RecordCount > 0)
            {
                // Only the first row is read, so all defaults come from the first file even when
                // several are listed.
                IGPValue gpVal = dmFilesValueTable.GetValue(0, 0);
                string file_in = gpVal.GetAsText();

                gpParam = (IGPParameter)paramvalues.get_Element(1);
                // The datum is filled in only when it is empty; a value the user chose is never
                // overwritten.
                string crd_sys = gpParam.Value.GetAsText().Trim();
                if (string.IsNullOrEmpty(crd_sys))
                {
                    // Maps the value from ReadDataSprf to a datum: 3 or more gives JGD2011, 1 or 2
                    // gives JGD2000, and anything lower gives TOKYO.
                    int dmver = importer.ReadDataSprf(file_in);
                    IGPString gString = new GPStringClass();
                    if (dmver >= 3) gString.Value = "JGD2011";
                    else if (dmver >= 1) gString.Value = "JGD2000";
                    else gString.Value = "TOKYO";
                    m_GPUtilities.PackGPValue((IGPValue)gString, gpParam);
                }
                // coord_no from ReadDataMID seeds both the zone default and, for a single file,
                // the default prefix.
                string coord_no = importer.ReadDataMID(file_in);
                if (!string.IsNullOrEmpty(coord_no))
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    string crd_no = gpParam.Value.GetAsText().Trim();
                    if (string.IsNullOrEmpty(crd_no))
                    {
                        int num = 0;
                        // Tries the first two characters, then the first one. For example, "09..."
                        // parses to 9 and "9A..." falls back to "9", giving 9. "25..." parses to
                        // 25, which is out of range, so the zone stays empty; the second parse is
                        // skipped because the first one succeeded.
                        if (Int32.TryParse(coord_no.Substring(0, 2), out num) ||
                            Int32.TryParse(coord_no.Substring(0, 1), out num))
                            if (num >= 1 && num <= 19)
                            {
                                IGPString gString = new GPStringClass();
                                gString.Value = num.ToString();
                                m_GPUtilities.PackGPValue((IGPValue)gString, gpParam);
                            }
                    }
                }
                // Checks the output workspace before InternalValidate, because a folder workspace
                // must be rejected even when the framework accepts it.
                gpParam = (IGPParameter)paramvalues.get_Element(4);
                string file_out = gpParam.Value.GetAsText().Trim();
                if (!string.IsNullOrEmpty(file_out))
                {
                    IDEWorkspace ws = (IDEWorkspace)m_GPUtilities.UnpackGPValue(gpParam);  //get workspace
                    string fileFact = ws.WorkspaceFactoryProgID;
                    // An empty ProgID or a shapefile workspace factory counts as a folder; the
                    // error is set on parameter 4 and returned without running InternalValidate.
                    if (string.IsNullOrEmpty(fileFact) || fileFact.Contains("ShapefileWorkspace"))
                    {
                        s_validateMessages.ReplaceError(4, -1, "フォルダーには出力できません:" + file_out);
                        return s_validateMessages;
                    }
                }
                // A default prefix is made only for a single input file and only when the prefix
                // is empty.
                if (dmFilesValueTable.RecordCount == 1)
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(5);
                    string file_pfx = gpParam.Value.GetAsText().Trim();
                    if (string.IsNullOrEmpty(file_pfx))
                    {
                        // Without a MID value the file name is used, so abc.dm becomes "dmabc".
                        // The "dm" start also keeps the first character from being a digit, which
                        // the later check forbids.
                        if (string.IsNullOrEmpty(coord_no)) coord_no = System.IO.Path.GetFileNameWithoutExtension(file_in);
                        IGPString gString = new GPStringClass();
                        string str = "dm" + coord_no;
                        UtlString utlstr = new UtlString();
                        // Each character that UtlString.IsKigo flags is replaced by '_' in place.
                        // The length does not change, so index i stays aligned with the string
                        // being scanned.
                        for (int i = 0; i < str.Length; i++)
                        {
                            if (utlstr.IsKigo(str, i))
                            {
                                str = str.Remove(i, 1);
                                str = str.Insert(i, "_");
                            }
                        }
                        gString.Value = str;
                        m_GPUtilities.PackGPValue((IGPValue)gString, gpParam);
                    }
                }
                // The encoding is filled in only when empty: a ReadDataVer value of 1 or more
                // gives SJIS, anything lower gives JIS.
                gpParam = (IGPParameter)paramvalues.get_Element(3);
                string encoding = gpParam.Value.GetAsText().Trim();
                if (string.IsNullOrEmpty(encoding))
                {
                    int dmver = importer.ReadDataVer(file_in);
                    IGPString gString = new GPStringClass();
                    if (dmver >= 1) gString.Value = "SJIS";
                    else gString.Value = "JIS";
                    m_GPUtilities.PackGPValue((IGPValue)gString, gpParam);
                }
            }
            
            // Framework validation runs after the defaults are packed, so the filled values are
            // checked too.
            IGPMessages messages = (IGPMessages)m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            IGPMessage message = (IGPMessage)messages;
            // A framework error is returned as is, and the custom checks below are skipped.
            if (message.IsError())
                return messages;
            else
            {
                gpParam = (IGPParameter)paramvalues.get_Element(5);
                string file_pfx = gpParam.Value.GetAsText();  // GPString
                file_pfx = file_pfx.Trim();
                if (file_pfx.Length > 0)
                {
                    UtlString utlstr = new UtlString();
                    for (int i = 0; i < file_pfx.Length; i++)
                    {
                        // A flagged character is allowed only when it is '_', matching the
                        // replacement used when the default was built.
                        char[] szChar = file_pfx.ToCharArray(i, 1);
                        if (utlstr.IsKigo(file_pfx, i))
                            if (szChar[0] != '_')
                            {
                                messages.AddError(-1, "「出力データ名」に使用できない文字が含まれています");
                                return messages;
                            }
                    }
                    // Only the first character is tried as a number, so "9abc" is rejected while
                    // "dm9" passes.
                    string sz1char = file_pfx.Substring(0, 1);
                    int num;
                    if (Int32.TryParse(sz1char, out num)) // first letter is num
                    {
                        messages.AddError(-1, "「出力データ名」の先頭文字に数字が使用されています");
                        return messages;
                    }
                }

                // Combined output writes all files under one name, so chk_cmb requires a non-empty
                // prefix.
                gpParam = (IGPParameter)paramvalues.get_Element(6);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                IGPBoolean chk_cmb = (IGPBoolean)gpValue;
                bool bChk = chk_cmb.Value;
                if (bChk == true)
                {
                    if (string.IsNullOrEmpty(file_pfx))
                    {
                        messages.AddError(-1, "「結合して出力」する場合は「出力データ名」が必要です");
                        return messages;
                    }
                }
                gpParam = (IGPParameter)paramvalues.get_Element(7);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                IGPBoolean chk_lyr = (IGPBoolean)gpValue;
                bool bChl = chk_lyr.Value;
                if (bChl == true)
                {
                    // An empty layer folder is accepted unless the output is an SDE workspace,
                    // because Execute otherwise falls back to the folder holding the output
                    // geodatabase.
                    gpParam = (IGPParameter)paramvalues.get_Element(8);
                    string file_lyr = gpParam.Value.GetAsText();
                    if (string.IsNullOrEmpty(file_lyr))
                    {
                        gpParam = (IGPParameter)paramvalues.get_Element(4);
                        gpValue = m_GPUtilities.UnpackGPValue(gpParam); 
                        IDEWorkspace ws = (IDEWorkspace)gpValue;
                        if (ws.WorkspaceFactoryProgID.Contains("SdeWorkspace"))
                        {
                            messages.AddError(-1, "SDE に出力する場合、「レイヤー ファイル出力フォルダー」の指定は必須です");
                            return messages;
                        }
                    }
                }
                return messages;
            }
        }

        /// <summary>
        /// Runs the import. Every exception raised after validation, including the ones thrown here
        /// for bad settings, is caught at the end and turned into an error message on the tool's
        /// output.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel TrackCancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // Execute validates again without updating values; on error it returns with the
            // validation messages.
            IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            // Validation runs again here without updating values, because Execute can be called
            // with values that Validate never saw.
            IGPMessage validateMessage = (IGPMessage)validateMessages;
            if (validateMessage.IsError())
            {
                message.AddMessages(validateMessages);
                return;
            }

            try
            {
                // One importer instance carries all settings and is reused for every file.
                OBVOZO.ArcGIS.DMImporter.Importer importer = new OBVOZO.ArcGIS.DMImporter.Importer();
                IGPParameter gpParam;
                IGPValue gpValue;
                gpParam = (IGPParameter)paramvalues.get_Element(0);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                IGPValueTable dmFilesValueTable = (IGPValueTable)gpValue;

                gpParam = (IGPParameter)paramvalues.get_Element(1);
                string dm_crsys = gpParam.Value.GetAsText();
                gpParam = (IGPParameter)paramvalues.get_Element(2);
                int dm_crzno = 0;
                // A zone that fails to parse stays 0, so only the datum base is used for the
                // coordinate system code.
                Int32.TryParse(gpParam.Value.GetAsText(), out dm_crzno);
                gpParam = (IGPParameter)paramvalues.get_Element(3);
                string lang = (gpParam.Value.GetAsText()).Trim();
                // Encoding text such as SJIS or JIS is passed to the importer unchanged.
                importer.InLang = lang;
                gpParam = (IGPParameter)paramvalues.get_Element(4);
                string file_out = gpParam.Value.GetAsText();
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                IDEWorkspace ws = (IDEWorkspace)gpValue;  //get workspace
                OBVOZO.ArcGIS.DMImporter.OutTypeEnum outType;
                // Picks the output type from the workspace factory ProgID: Access, file
                // geodatabase or SDE; anything else throws and ends in the catch below.
                if (ws.WorkspaceFactoryProgID.Contains("AccessWorkspace"))
                    outType = OBVOZO.ArcGIS.DMImporter.OutTypeEnum.OUT_GDB;
                else if (ws.WorkspaceFactoryProgID.Contains("FileGDBWorkspace"))
                    outType = OBVOZO.ArcGIS.DMImporter.OutTypeEnum.OUT_FGDB;
                else if (ws.WorkspaceFactoryProgID.Contains("SdeWorkspace"))
                    outType = OBVOZO.ArcGIS.DMImporter.OutTypeEnum.OUT_SDE;
                else throw new Exception("無効な出力ジオデータベースが指定されました");

                // The prefix is trimmed here; Validate has already rejected flagged characters and
                // a leading digit.
                gpParam = (IGPParameter)paramvalues.get_Element(5);
                string file_pfx = (gpParam.Value.GetAsText()).Trim();

                gpParam = (IGPParameter)paramvalues.get_Element(6);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                IGPBoolean chk_cmb = (IGPBoolean)gpValue;
                bool outputCombine = chk_cmb.Value;
                gpParam = (IGPParameter)paramvalues.get_Element(7);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                chk_cmb = (IGPBoolean)gpValue;
                // This flag comes from parameter 7, chk_lyr, even though the variable chk_cmb is
                // reused; it turns on layer file output.
                bool symDom = chk_cmb.Value;
                if (symDom)
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(8);
                    string dirLyrOutput = gpParam.Value.GetAsText();
                    // With no folder given, a non-SDE output uses the parent folder of the output
                    // path, so C:\work\out.gdb gives C:\work. SDE has no such path, so it throws.
                    if (string.IsNullOrEmpty(dirLyrOutput))
                    {
                        if (outType == OBVOZO.ArcGIS.DMImporter.OutTypeEnum.OUT_SDE)
                            throw new Exception("SDE に出力する場合、「レイヤー ファイル出力フォルダー」の指定は必須です");
                        else
                            dirLyrOutput = System.IO.Path.GetDirectoryName(file_out);
                    }
                    Assembly thisExe;
                    thisExe = System.Reflection.Assembly.GetExecutingAssembly();
                    // The template folder is found from the location of the running assembly,
                    // turned from a URI into a local path.
                    System.Uri path = new System.Uri(thisExe.CodeBase);
                    string dirLyrConfig = System.IO.Path.GetDirectoryName(path.LocalPath);
                    // If the assembly folder name ends in "Debug", a fixed folder is used;
                    // otherwise the templates are read from the Layer_tmps folder next to the
                    // assembly.
                    if (dirLyrConfig.Substring(dirLyrConfig.Length - 5, 5) == "Debug")
                        dirLyrConfig = @"C:\Program Files (X86)\ArcGIS\Desktop10.2\SoldaDor\Layer_tmps";
                    else
                        dirLyrConfig += @"\Layer_tmps";
                    importer.InLayerFolder = dirLyrConfig;
                    importer.OutLayerFolder = dirLyrOutput;
                }

                // Parameters 9 and 10 are read without checking that the value is a boolean; they
                // rely on the declared GPBooleanType.
                gpParam = (IGPParameter)paramvalues.get_Element(9);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                chk_cmb = (IGPBoolean)gpValue;
                importer.Kbn99 = chk_cmb.Value;

                gpParam = (IGPParameter)paramvalues.get_Element(10);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                chk_cmb = (IGPBoolean)gpValue;
                importer.MaskSize = (chk_cmb.Value == true) ? 1 : 0;

                // When several files are imported separately, the prefix is cleared, so each call
                // gets an empty name rather than one shared name.
                if (dmFilesValueTable.RecordCount > 1 && outputCombine != true) file_pfx = "";

                ESRI.ArcGIS.Geometry.ISpatialReferenceFactory i_spfct;
                i_spfct = new ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass();
                // The factory code is the zone number plus a base chosen by datum. TOKYO zone 9
                // gives 30169, JGD2011 zone 9 gives 102618, and any other datum text, JGD2000
                // included, gives 2451.
                if (dm_crsys == "TOKYO")
                { dm_crzno = dm_crzno + 30160; }
                else if (dm_crsys == "JGD2011")
                { dm_crzno = dm_crzno + 102609; }
                else { dm_crzno = dm_crzno + 2442; }
                ESRI.ArcGIS.Geometry.ISpatialReference i_spref;
                // One spatial reference is built once and passed to every importer call.
                i_spref = i_spfct.CreateProjectedCoordinateSystem(dm_crzno);

                // Set the stepprogressor
                IStepProgressor pStepProgressor = null;
                // Progress setup is best effort; if any step throws, TrackCancel is set to null,
                // so later loops skip progress and cancel checks and the final catch does not call
                // Cancel.
                try
                {
                    TrackCancel.CancelOnClick = true;
                    TrackCancel.CancelOnKeyPress = true;
                    pStepProgressor = TrackCancel.Progressor as IStepProgressor;
                    if (pStepProgressor != null)
                    {
                        pStepProgressor.MinRange = 0;
                        // The range is the file count plus one, with one step per file; the
                        // position is reset to 0 between the 3D scan and the import pass.
                        pStepProgressor.MaxRange = dmFilesValueTable.RecordCount + 1;
                        pStepProgressor.StepValue = 1;
                        pStepProgressor.Show();
                    }
                }
                catch (Exception)
                {
                    TrackCancel = null;
                }

                // For combined output, every existing file is scanned first, and the 3D layer
                // names are gathered into one list before any import begins.
                if (outputCombine)
                {
                    IList<string> lays3d = new List<string>();
                    for (int j = 0; j < dmFilesValueTable.RecordCount; j++)
                    {
                        string file_in = dmFilesValueTable.GetValue(j, 0).GetAsText();
                        if (System.IO.File.Exists(file_in) == false)
                        {
                            continue;
                        }

                        if (TrackCancel != null)
                        {
                            int step = j + 1;
                            if (pStepProgressor != null)
                                pStepProgressor.Message = step.ToString() + "/" + dmFilesValueTable.RecordCount.ToString() + " ３次元データ判別処理中:" + file_in;
                            if (!TrackCancel.Continue())
                            {
                                TrackCancel.Cancel();
                                message.AddWarning("処理をキャンセルしました");
                                return;
                            }
                            if (pStepProgressor != null) pStepProgressor.Position = step;
                        }
                        // Check3D adds to the shared list through ref, so layers found in any file
                        // end up in the single Layers3D set.
                        importer.Check3D(file_in, false, ref lays3d);
                    }
                    importer.Layers3D = lays3d;
                }

                // The static Importer.GPMessages is set to this run's message object before any
                // import call.
                OBVOZO.ArcGIS.DMImporter.Importer.GPMessages = message;
                // Position is reset because the 3D scan may already have moved the progressor to
                // the end.
                if (pStepProgressor != null) pStepProgressor.Position = 0;
                for (int i = 0; i < dmFilesValueTable.RecordCount; i++)
                {
                    string file_in = dmFilesValueTable.GetValue(i, 0).GetAsText();
                    if (System.IO.File.Exists(file_in) == false)
                    {
                        continue;
                    }

                    // Without combining, each file gets a fresh 3D list, so layers found in
                    // earlier files do not carry over.
                    if (!outputCombine)
                    {
                        IList<string> lays3d = new List<string>();
                        importer.Check3D(file_in, false, ref lays3d);
                        importer.Layers3D = lays3d;
                    }

                    if (TrackCancel != null)
                    {
                        int step = i + 1;
                        if (pStepProgressor != null)
                            pStepProgressor.Message = step.ToString() + "/" + dmFilesValueTable.RecordCount.ToString() + " 処理中:" + file_in;
                        // Cancelling during the import stops the loop but keeps files already
                        // written; cancelling during the 3D scan returns before any import.
                        if (!TrackCancel.Continue())
                        {
                            TrackCancel.Cancel();
                            message.AddWarning("処理をキャンセルしました");
                            break;
                        }
                        if (pStepProgressor != null) pStepProgressor.Position = step;
                    }


                    bool bflag = true;
                    // bflag is true for every file imported separately. When combining, it is true
                    // only at index 0, so only that first call is marked differently from the
                    // later calls that write under the same name. SDE output passes the workspace
                    // connection properties instead of a path.
                    if (outputCombine && i > 0)
                        bflag = false;

                    //Call the method.
                    if (outType == OBVOZO.ArcGIS.DMImporter.OutTypeEnum.OUT_SDE)
                        importer.Execute(file_in, ws.ConnectionProperties, i_spref, file_pfx, bflag);
                    else
                        importer.Execute(file_in, file_out, outType, i_spref, file_pfx, bflag);
                }
            }
            catch (Exception e)
            {
                // Any failure cancels tracking if it is still available, and the exception text
                // becomes the tool's error message.
                if (TrackCancel != null) TrackCancel.Cancel();
                message.AddError(-1, e.Message);
                return;
            }
        }

        #endregion

    }
}

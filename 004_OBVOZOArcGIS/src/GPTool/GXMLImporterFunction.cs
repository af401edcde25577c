/*
 * Wraps the G-XML converter's Importer as a geoprocessing tool that loads one G-XML file into an
 * output workspace. ParameterInfo declares eight parameters in a fixed order, and both Validate
 * and Execute read them by position, so inserting or reordering one shifts every index after it.
 * Validate runs the standard validation, remembers the last input path so its extension is tested
 * only when it changes, and rejects an ordinary folder as the output. Execute validates again
 * against the definitions that Validate cached, opens the output workspace from a workspace name,
 * copies the field-size settings and two switches onto the importer, and then runs it.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.DataSourcesFile;
using OBVOZO.ArcGIS.GXMLConverter;


namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// G-XML datasetをGeodatabaseに取り込むGeoprocessingPluginです
    /// G-XML直接読み込みに対応したバージョンです
    /// </summary>
	public class GXMLImporterFunction : IGPFunction
	{
	    /// <summary>
	    /// Parameter definitions cached on the first Validate call. Execute passes this field to
	    /// InternalValidate, so it depends on Validate having been called before it.
	    /// </summary>
	    private IArray m_Parameters;
        string m_ToolName = "GXMLtoGeodatabase";
        string m_MetaDataFile = "GXMLtoGeodatabase.xml";

        /// <summary>
        /// Geoprocessing utilities shared by Validate and Execute for unpacking values and running
        /// standard validation.
        /// </summary>
        IGPUtilities3 m_GPUtilities = null;
        public GXMLImporterFunction()
        {
            Type t = typeof(GPUtilitiesClass);
            m_GPUtilities = (IGPUtilities3)Activator.CreateInstance(t);
        }
        /// <summary>
        /// Releases the COM reference at finalization, only when the field is set and holds a COM
        /// object.
        /// </summary>
        ~GXMLImporterFunction()
        {
            if (m_GPUtilities != null)
            {
                if (Marshal.IsComObject(m_GPUtilities)) Marshal.ReleaseComObject(m_GPUtilities);
            }
        }
        /// <summary>
        /// Last input path seen by Validate. The extension test runs only when the current path
        /// differs from this one.
        /// </summary>
        private string m_strIn = "";

        #region "IGPFunction Members"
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
            get { return "G-XML → ジオデータベース （G-XML to Geodatabase）"; }
        }
        /// <summary>
        /// ツールが使用するパラメータ情報
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IGPParameterEdit3 pParam;
                IArray paramArray = new ArrayClass();

                // 入力ファイル
                pParam = new GPParameterClass();
                // Index 0: the G-XML file to import. Execute reads its text as the importer's file
                // path.
                pParam.DataType = new ESRI.ArcGIS.DataSourcesFile.DEFileTypeClass() as IGPDataType;
                pParam.Value = new ESRI.ArcGIS.DataSourcesFile.DEFileClass() as IGPValue;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "入力ファイル";
                pParam.Name = "input_file";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramArray.Add(pParam);

                // 出力ワークスペース
                pParam = new GPParameterClass();
                // Index 1: the output workspace. Validate rejects plain folders here, and Execute
                // opens it through a workspace name.
                pParam.DataType = new DEWorkspaceTypeClass();
                pParam.Value = new DEWorkspaceClass();
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "出力ジオデータベース";
                pParam.Name = "output_ws";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramArray.Add(pParam);

                // 文字列長
                IGPLong lng_strlen = new GPLongClass();
                lng_strlen.Value = 255;
                pParam = new GPParameterClass();
                pParam.DataType = new GPLongTypeClass();
                pParam.Value = lng_strlen as IGPValue;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                pParam.DisplayName = "文字列(string)の桁数";
                pParam.Name = "string_length";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramArray.Add(pParam);

                // 整数桁数
                IGPLong lng_inteval = new GPLongClass();
                lng_inteval.Value = 9;
                pParam = new GPParameterClass();
                pParam.DataType = new GPLongTypeClass();
                pParam.Value = lng_inteval as IGPValue;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                pParam.DisplayName = "整数(integer)の桁数";
                pParam.Name = "integer_length";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramArray.Add(pParam);

                // 実数総桁数
                IGPLong lng_realp = new GPLongClass();
                lng_realp.Value = 15;
                pParam = new GPParameterClass();
                pParam.DataType = new GPLongTypeClass();
                pParam.Value = lng_realp as IGPValue;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                pParam.DisplayName = "実数(real)の総桁数";
                pParam.Name = "real_precision_length";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramArray.Add(pParam);

                // 実数小数部
                IGPLong lng_realsc = new GPLongClass();
                lng_realsc.Value = 5;
                pParam = new GPParameterClass();
                pParam.DataType = new GPLongTypeClass();
                pParam.Value = lng_realsc as IGPValue;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                pParam.DisplayName = "実数(real)の小数部桁数";
                pParam.Name = "real_scale_length";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paramArray.Add(pParam);

                // チェックボックス：読み込み設定
                pParam = new GPParameterClass();
                pParam.DataType = new GPBooleanTypeClass();
                IGPBoolean boolVal = new GPBooleanClass();
                boolVal.Value = false;
                pParam.Value = boolVal as IGPValue;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "XML の読み込み設定：DTD を照合して読み込みを行う";
                pParam.Name = "chk_use_dtd";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                paramArray.Add(pParam);

                // チェックボックス：互換設定
                pParam = new GPParameterClass();
                pParam.DataType = new GPBooleanTypeClass();
                boolVal = new GPBooleanClass();
                boolVal.Value = false;
                pParam.Value = boolVal as IGPValue;
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "Ver 2.0 との互換性：座標単位の初期値を度またはメートルにする";
                pParam.Name = "chk_ver2";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                paramArray.Add(pParam);

                return paramArray;
            }
        }
        /// <summary>
        /// バリデーションなど
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="updateValues">Validationを強制的に行うかどうか</param>
        /// <param name="envMgr"></param>
        /// <returns></returns>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            // Builds the parameter definitions once and keeps them for later calls and for
            // Execute.
            if (m_Parameters == null)
            {
                m_Parameters = ((IGPFunction)this).ParameterInfo;
            }

            // 入力ファイル
            IGPParameter pparam = (IGPParameter)paramvalues.get_Element(0);
            IGPValue pIN = m_GPUtilities.UnpackGPValue(pparam);

            // 標準バリデーション
            IGPMessages retMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage retIGPMsg = (IGPMessage)retMsgs;

            // Standard validation errors are returned unchanged, before the extension and folder
            // checks run.
            if (retIGPMsg.IsError())
            {
                return retMsgs;
            }

            //
            // 入力ファイルに指定があって，拡張子がGXML/XMLのもののみPreloadを試みる
            //
            string strIn = pIN.GetAsText();
            // Example: the first call with a.txt stores that path and returns null. A later call
            // with the same a.txt skips this block and goes on to the output check.
            if (m_strIn != strIn)
            {
                m_strIn = strIn;
                if (!string.IsNullOrEmpty(strIn))
                {
                    string ext = Path.GetExtension(strIn).ToLower();
                    // A non-empty path whose lower-cased extension is neither .xml nor .gxml makes
                    // Validate return null instead of the standard messages.
                    if (!(ext == ".xml" || ext == ".gxml"))
                    {
                        return null;
                    }
                }
            }

            // 有効なパス
            pparam = (IGPParameter)paramvalues.get_Element(1);
            // Index 1 is the output workspace, tested as trimmed text.
            string strOut = pparam.Value.GetAsText().Trim();

            if (!string.IsNullOrEmpty(strOut))
            {
                // 出力先にフォルダーが存在
                if (!System.IO.File.Exists(strOut) && System.IO.Directory.Exists(strOut))
                {
                    if (Path.GetExtension(strOut).ToLower() != ".gdb")
                    {
                        retMsgs.GetMessage(1).Type = esriGPMessageType.esriGPMessageTypeError;
                        retMsgs.GetMessage(1).Description = "出力先にフォルダーは指定できません";
                    }
                }

            }

            return retMsgs;
        }
        /// <summary>
        /// Importerの呼び出し
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="TrackCancel"></param>
        /// <param name="envMgr"></param>
        /// <param name="message"></param>
        public void Execute(IArray paramvalues, ITrackCancel TrackCancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // tool validation
            IGPMessages retMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            IGPMessage retIGPMsg = (IGPMessage)retMsgs;
            if (retIGPMsg.IsError())
            {
                message.AddMessages(retMsgs);
                return;
            }
            try
            {
                // GXML 2 Geodatabase
                OBVOZO.ArcGIS.GXMLConverter.Importer gxmlImporter = new OBVOZO.ArcGIS.GXMLConverter.Importer();

                // 入力ファイル（必須）
                IGPParameter inparam = (IGPParameter)paramvalues.get_Element(0);
                IGPValue pValue = m_GPUtilities.UnpackGPValue(inparam);
                gxmlImporter.gxmlFilePath = pValue.GetAsText();

                // 出力ジオデータベース（必須）
                inparam = (IGPParameter)paramvalues.get_Element(1);
                pValue = m_GPUtilities.UnpackGPValue(inparam);
                IDEWorkspace pDEWSpace = (IDEWorkspace)pValue;
                IWorkspaceName pWorkspaceName = new WorkspaceNameClass();
                // An empty factory ProgID falls back to the shapefile workspace factory with the
                // path text. Otherwise the given factory is used, opened by path when there are no
                // connection properties and by those properties when there are.
                if (string.IsNullOrEmpty(pDEWSpace.WorkspaceFactoryProgID))
                {
                    pWorkspaceName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory.1";
                    pWorkspaceName.PathName = pValue.GetAsText();
                }
                else
                {
                    pWorkspaceName.WorkspaceFactoryProgID = pDEWSpace.WorkspaceFactoryProgID;
                    if (pDEWSpace.ConnectionProperties == null)
                    {
                        pWorkspaceName.PathName = pValue.GetAsText();
                    }
                    else
                        pWorkspaceName.ConnectionProperties = pDEWSpace.ConnectionProperties;
                }
                // Opening the name gives the workspace the importer writes into; a failure to open
                // is caught by the handler below.
                gxmlImporter.workspace = (pWorkspaceName as IName).Open() as IWorkspace;

                // 入力パラメータ（文字列長）
                inparam = (IGPParameter)paramvalues.get_Element(2);
                pValue = m_GPUtilities.UnpackGPValue(inparam);
                gxmlImporter.stringLength = ((pValue as IGPLong).Value);

                // 整数桁数
                inparam = (IGPParameter)paramvalues.get_Element(3);
                pValue = m_GPUtilities.UnpackGPValue(inparam);
                gxmlImporter.integerPrecision = ((pValue as IGPLong).Value);

                // 実数総桁数
                inparam = (IGPParameter)paramvalues.get_Element(4);
                pValue = m_GPUtilities.UnpackGPValue(inparam);
                gxmlImporter.realPrecision = ((pValue as IGPLong).Value);

                // 実数小数部
                inparam = (IGPParameter)paramvalues.get_Element(5);
                pValue = m_GPUtilities.UnpackGPValue(inparam);
                gxmlImporter.realScale = ((pValue as IGPLong).Value);

                // チェックボックス：読み込み設定
                inparam = (IGPParameter)paramvalues.get_Element(6);
                pValue = m_GPUtilities.UnpackGPValue(inparam);
                // The importer takes both switches as integers: 1 when checked and 0 otherwise.
                gxmlImporter.checkDTD = ((pValue as IGPBoolean).Value ? 1 : 0);

                // チェックボックス：互換設定
                inparam = (IGPParameter)paramvalues.get_Element(7);
                pValue = m_GPUtilities.UnpackGPValue(inparam);
                gxmlImporter.checkVer20 = ((pValue as IGPBoolean).Value ? 1 : 0);

                // プログレスウィンドウ
                if (TrackCancel != null)
                {
                    TrackCancel.CancelOnClick = true;
                    TrackCancel.CancelOnKeyPress = true;
                }

                // run Converter
                gxmlImporter.Execute(TrackCancel, message);

                return;
            }
            catch (Exception e)
            {
                // Any exception cancels the tracker and reports only the exception's message text
                // as an error.
                if (TrackCancel != null) TrackCancel.Cancel();
                message.AddError(-1, e.Message);
                return;
            }
        }

        /// <summary>
        /// ToolGuide で表示する情報
        /// </summary>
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
        public bool IsLicensed()
        {
            // Performs no license check; the tool reports itself as licensed.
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

/*
 * Geoprocessing tool that imports an SFC or P21 file into a geodatabase through a native converter
 * library. ParameterInfo defines three parameters, read by index: 0 input file, 1 target
 * workspace, 2 coordinate option. Validate caches the definitions in m_Parameters and runs the
 * standard checks. It then overwrites the messages for the input and the workspace with its own
 * errors, and keeps the last accepted input path in m_strIn. Execute reuses the cached
 * definitions, builds a workspace name, derives the feature dataset name from the input file name
 * and calls ImportSXF.
 */
using System;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.ADF;
using System.Runtime.InteropServices;
using System.IO;

namespace OBVOZO.ArcGIS.GPTool
{
    public class SXFImporterFunction : IGPFunction
    {
        /// <summary>
        /// Filled by the first Validate call; Execute validates against the same definitions.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Native import entry point; strings are marshalled as ANSI pointers, and the target is
        /// passed as a workspace name rather than as an opened workspace.
        /// </summary>
        [DllImport("OBVOZO.ArcGIS.SXFConverter.dll")]
        private static extern int ImportSXF(
            [MarshalAs(UnmanagedType.LPStr)]string in_file,
            IWorkspaceName out_workspace,
            [MarshalAs(UnmanagedType.LPStr)]string feature_dataset_name,
            int option,
            ITrackCancel track_cancel,
            IGPMessages messages
            );

        #region private variables

        //ツール名, メタデータ名
        private string m_ToolName = "SXFtoGeodatabase";
        private string m_MetaDataFile = "SXFtoGeodatabase.xml";
        private IGPUtilities3 m_GPUtilities = null;

        //ディレイと用
        private string m_strIn = "";

        #endregion private variables

        #region constructor

        public SXFImporterFunction()
        {
            //GPUtilities初期化
            Type t = typeof(GPUtilitiesClass);
            m_GPUtilities = (IGPUtilities3)Activator.CreateInstance(t);
        }

        ~SXFImporterFunction()
        {
            if (m_GPUtilities != null)
            {
                if (System.Runtime.InteropServices.Marshal.IsComObject(m_GPUtilities)) System.Runtime.InteropServices.Marshal.ReleaseComObject(m_GPUtilities);
            }
        }

        #endregion constructor


        #region IGPFunction 実装

        public string Name
        {
            get { return m_ToolName; }
        }

        public string DisplayName
        {
            get { return "SXF → ジオデータベース（SXF to Geodatabase）"; }
        }

        /// <summary>
        /// The Add order fixes indexes 0 input file, 1 output workspace and 2 coordinate option,
        /// which Validate and Execute read by position.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IGPParameterEdit3 paramvar;
                IArray paraArray = new ESRI.ArcGIS.esriSystem.ArrayClass();

                // 入力ファイル
                paramvar = new GPParameterClass();
                paramvar.DataType = new ESRI.ArcGIS.DataSourcesFile.DEFileType() as IGPDataType;
                paramvar.Value = new ESRI.ArcGIS.DataSourcesFile.DEFile() as IGPValue;
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramvar.DisplayName = "入力ファイル";
                paramvar.Name = "input_file";
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paraArray.Add(paramvar);

                // 出力ジオデータベース
                paramvar = new GPParameterClass();
                paramvar.DataType = new DEWorkspaceType();
                paramvar.Value = new DEWorkspaceClass();
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramvar.DisplayName = "出力ジオデータベース";
                paramvar.Name = "output_ws";
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paraArray.Add(paramvar);

                // 出力座標値
                IGPValue pgpvar2 = new GPStringClass();
                // Default PAPER; Execute passes option 0 for PAPER and 1 for PARTS.
                pgpvar2.SetAsText("PAPER");
                paramvar = new GPParameterClass();
                paramvar.DataType = new GPStringType();
                IGPCodedValueDomain pgpdomain2 = new GPCodedValueDomainClass();
                pgpdomain2.AddStringCode("PAPER", "用紙座標");
                pgpdomain2.AddStringCode("PARTS", "部品図座標");
                paramvar.Domain = pgpdomain2;
                paramvar.Value = pgpvar2;
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                paramvar.DisplayName = "出力座標値";
                paramvar.Name = "output_coord";
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paraArray.Add(paramvar);

                return paraArray;
            }
        }

        /// <summary>
        /// The custom checks below edit the messages that InternalValidate returns: index 0 belongs
        /// to the input file and index 1 to the workspace.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
            {
                m_Parameters = this.ParameterInfo;
            }

            IGPParameter pGpParam = (IGPParameter)paramvalues.get_Element(0);
            IGPValue pVarValue = m_GPUtilities.UnpackGPValue(pGpParam);

            IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage message = (IGPMessage)messages;

            string strIn = pVarValue.GetAsText();
            // The checks are skipped for an unchanged input that passed them. A path that fails is
            // forgotten, so the next pass with the same path sets the custom error again.
            if (m_strIn != strIn)
            {
                m_strIn = strIn;
                // Example: C:\data\road.SFC passes because the extension is lower-cased first,
                // while C:\data\road.dxf gets the extension error.
                if (!string.IsNullOrEmpty(strIn))
                {
                    string ex = Path.GetExtension(strIn).ToLower();
                    if (ex != ".sfc" && ex != ".p21")
                    {
                        messages.GetMessage(0).Type = esriGPMessageType.esriGPMessageTypeError;
                        messages.GetMessage(0).Description = "SFC,P21以外のファイルが指定されています。";
                        m_strIn = "";
                    }

                    // Execute uses this file name without its extension as the feature dataset
                    // name, so a name such as 1road.sfc is rejected. Both checks write message 0,
                    // so when both fail, the digit message replaces the extension message.
                    string filename = Path.GetFileName(strIn);
                    char ch = filename.ToCharArray()[0];
                    if (ch >= '0' && ch <= '9')
                    {
                        messages.GetMessage(0).Type = esriGPMessageType.esriGPMessageTypeError;
                        messages.GetMessage(0).Description = "数字で始まるファイル名は指定できません。";
                        m_strIn = "";
                    }
                }
            }

            // 出力ジオデータベース
            pGpParam = (IGPParameter)paramvalues.get_Element(1);
            // Reads the parameter's raw text instead of an unpacked value, with surrounding spaces
            // trimmed.
            string strOut = pGpParam.Value.GetAsText().Trim();
            IGPValue outValue = pVarValue;
            if (!string.IsNullOrEmpty(strOut))
            {
                // Only an existing folder whose name does not end in .gdb is rejected. An existing
                // file, a path that does not exist yet, or a .gdb folder passes.
                if (!File.Exists(strOut))
                {
                    if (Directory.Exists(strOut))
                    {
                        if (Path.GetExtension(strOut).ToLower() != ".gdb")
                        {
                            messages.GetMessage(1).Type = esriGPMessageType.esriGPMessageTypeError;
                            messages.GetMessage(1).Description = "出力先にフォルダーは指定できません";
                        }
                    }
                }
            }

            return messages;
        }

        /// <summary>
        /// Stops with the validation messages on error; otherwise it gathers the file, workspace
        /// and option and hands them to ImportSXF with the tracker and message list.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel TrackCancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // Validate
            IGPMessages valMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            IGPMessage messageValidate = (IGPMessage)valMessages;

            // Validateでエラーならば、処理終了
            if (messageValidate.IsError())
            {
                message.AddMessages(valMessages);
                return;
            }

            try
            {
                IGPParameter pGpPara = (IGPParameter)paramvalues.get_Element(0);
                IGPValue pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                string fileIn = pGpValue.GetAsText();

                pGpPara = (IGPParameter)paramvalues.get_Element(1);
                pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                IDEWorkspace ws = (IDEWorkspace)pGpValue;
                
                IWorkspaceName fileGDB = new WorkspaceName();

                // A workspace with no factory ProgID is not accepted as a geodatabase, and the
                // tool stops with an error.
                if (string.IsNullOrEmpty(ws.WorkspaceFactoryProgID))
                {
                    message.AddError(-1, "ワークスペースにはジオデータベースを指定してください");
                    return;
                }
                else
                {
                    fileGDB.WorkspaceFactoryProgID = ws.WorkspaceFactoryProgID;
                    // Without connection properties, the workspace is identified by its path text;
                    // otherwise its connection properties are copied.
                    if (ws.ConnectionProperties == null)
                    {
                        fileGDB.PathName = pGpValue.GetAsText();
                    }
                    else
                    {
                        fileGDB.ConnectionProperties = ws.ConnectionProperties;
                    }
                }

                pGpPara = (IGPParameter)paramvalues.get_Element(2);
                pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                int option = 0;
                // Any text other than PAPER (PARTS in practice) selects option 1.
                if (pGpValue.GetAsText() != "PAPER") option = 1;

                // Example: C:\data\road.sfc gives the dataset name road.
                string feature_dataset_name = Path.GetFileNameWithoutExtension(fileIn);

                ImportSXF(fileIn, fileGDB, feature_dataset_name, option, TrackCancel, message);
            }
            catch (System.Exception e)
            {
                // Cancels the tracker, then adds the exception text as error -1.
                if (TrackCancel != null) TrackCancel.Cancel();
                message.AddError(-1,e.Message);
            }
        }


        /// <summary>
        /// Looks up the name object for m_ToolName in a new function factory.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                IGPFunctionFactory pFact = new GPFunctionFactory();
                return (IName)pFact.GetFunctionName(m_ToolName);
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

        /// <summary>
        /// Null means the framework shows its standard dialog.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; }
        }

        #endregion IGPFunction 実装

    }
}

/*
 * Geoprocessing tool that exports a layer file to an SXF drawing file of type SFC or P21 by
 * passing the work to a native converter library. ParameterInfo defines six parameters, and
 * Validate and Execute both read them by position. Validate caches the definitions in m_Parameters
 * and makes the output file's extension match the chosen type. Execute reuses that cached list, so
 * Validate must have run first. Execute then turns the parameter texts into the extent and integer
 * codes that ExportSXF takes, and reports any exception as a tool error.
 */
using System;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.ADF;
using System.Runtime.InteropServices;
using System.IO;

namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// Implements IGPFunction so the geoprocessing framework can list, validate and run the export;
    /// each instance holds one GPUtilities COM object for its lifetime.
    /// </summary>
    public class SXFExporterFunction: IGPFunction
    {
        /// <summary>
        /// Filled from ParameterInfo on the first Validate call; InternalValidate checks against it
        /// in both Validate and Execute.
        /// </summary>
        private IArray m_Parameters;

        /// <summary>
        /// Native conversion entry point; the strings are marshalled as ANSI char pointers, and the
        /// cancel tracker and message list are passed as COM interfaces. The bounds go in xmin,
        /// xmax, ymin, ymax order, not corner by corner.
        /// </summary>
        [DllImport("OBVOZO.ArcGIS.SXFConverter.dll")]
        private static extern int ExportSXF(
            [MarshalAs(UnmanagedType.LPStr)]string in_layer,
            double xmin,
            double xmax,
            double ymin,
            double ymax,
            [MarshalAs(UnmanagedType.LPStr)]string out_file,
            int out_type,
            int paper_type,
            int paper_dir,
            ITrackCancel track_cancel,
            IGPMessages messages
            );

        #region private variables

        //ツール名, メタデータ名
        private string m_ToolName = "ExporttoSXF";
        private string m_MetaDataFile = "ExporttoSXF.xml";
        /// <summary>
        /// Used to unpack parameter values and to run the standard validation; it is created in the
        /// constructor and released in the finalizer.
        /// </summary>
        private IGPUtilities3 m_GPUtilities = null;

        #endregion private variables

        #region constructor

        public SXFExporterFunction()
        {
            //GPUtilities初期化
            Type t = typeof(GPUtilitiesClass);
            m_GPUtilities = (IGPUtilities3)Activator.CreateInstance(t);
        }

        ~SXFExporterFunction()
        {
            if (m_GPUtilities != null)
            {
                // The IsComObject check is needed because ReleaseComObject throws on an object
                // that is not a COM object.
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
            get { return "SXFへエクスポート（Export to SXF）"; }
        }

        /// <summary>
        /// Builds a new array on every read. The order of the Add calls fixes the indexes: 0 input
        /// layer, 1 extent, 2 output file, 3 output type, 4 paper size, 5 paper orientation. Any
        /// reordering here must also be made in Validate and Execute.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IGPParameterEdit3 paramvar;
                IArray paraArray = new ESRI.ArcGIS.esriSystem.ArrayClass();

                // 入力ファイル
                paramvar = new GPParameterClass();
                // Layer-file data element; Execute opens the parameter text as a layer file path
                // with LayerFileClass.
                paramvar.DataType = new ESRI.ArcGIS.DataSourcesFile.DELayerType() as IGPDataType;
                paramvar.Value = new ESRI.ArcGIS.DataSourcesFile.DELayer() as IGPValue;
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramvar.DisplayName = "入力レイヤー";
                paramvar.Name = "input_layer";
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paraArray.Add(paramvar);

                // 出力範囲
                paramvar = new GPParameterClass();
                paramvar.DataType = new GPExtentType();
                paramvar.Value = new GPExtent();
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramvar.DisplayName = "出力範囲";
                paramvar.Name = "input_extent";
                // Optional, so when no extent is set Execute gets a default extent and falls back
                // to the layer's area of interest.
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeOptional; 
                paraArray.Add(paramvar);

                // 出力ファイル
                paramvar = new GPParameterClass();
                paramvar.DataType = new ESRI.ArcGIS.DataSourcesFile.DEFileType() as IGPDataType;
                paramvar.Value = new ESRI.ArcGIS.DataSourcesFile.DEFile() as IGPValue;
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                paramvar.DisplayName = "出力ファイル";
                paramvar.Name = "output_file";
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paraArray.Add(paramvar);

                //出力ファイル種別
                IGPValue pgpvar2 = new GPStringClass();
                // Default SFC; the coded domain allows only SFC and P21, which are the two texts
                // that Validate and Execute test for.
                pgpvar2.SetAsText("SFC");

                paramvar = new GPParameterClass();
                paramvar.DataType = new GPStringType();
                IGPCodedValueDomain pgpdomain2 = new GPCodedValueDomainClass();
                pgpdomain2.AddStringCode("SFC", "SFC");
                pgpdomain2.AddStringCode("P21", "P21");
                paramvar.Domain = pgpdomain2;
                paramvar.Value = pgpvar2;
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramvar.DisplayName = "出力ファイル種別";
                paramvar.Name = "output_type";
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paraArray.Add(paramvar);

                //用紙サイズ
                pgpvar2 = new GPStringClass();
                // Default A0; Execute maps the codes A0 to A4 to 0 to 4, and the domain names only
                // add the sheet size for display.
                pgpvar2.SetAsText("A0");

                paramvar = new GPParameterClass();
                paramvar.DataType = new GPStringType();
                pgpdomain2 = new GPCodedValueDomainClass();
                pgpdomain2.AddStringCode("A0", "A0（841mm×1170mm)");
                pgpdomain2.AddStringCode("A1", "A1（594mm×841mm)");
                pgpdomain2.AddStringCode("A2", "A2（420mm×594mm)");
                pgpdomain2.AddStringCode("A3", "A3（297mm×420mm)");
                pgpdomain2.AddStringCode("A4", "A4（210mm×297mm)");
                paramvar.Domain = pgpdomain2;
                paramvar.Value = pgpvar2;
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramvar.DisplayName = "用紙サイズ";
                paramvar.Name = "paper_size";
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paraArray.Add(paramvar);

                //用紙の向き
                pgpvar2 = new GPStringClass();
                // Default LAND; Execute passes 1 for LAND and 0 for PORT.
                pgpvar2.SetAsText("LAND");

                paramvar = new GPParameterClass();
                paramvar.DataType = new GPStringType();
                pgpdomain2 = new GPCodedValueDomainClass();
                pgpdomain2.AddStringCode("LAND", "横向き");
                pgpdomain2.AddStringCode("PORT", "縦向き");
                paramvar.Domain = pgpdomain2;
                paramvar.Value = pgpvar2;
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                paramvar.DisplayName = "用紙の向き";
                paramvar.Name = "paper_dir";
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                paraArray.Add(paramvar);

                return paraArray;
            }
        }

        /// <summary>
        /// Changes the output file value in place, then returns the messages from InternalValidate
        /// for all parameters against the cached definitions.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
            {
                m_Parameters = this.ParameterInfo;
            }

            IGPParameter3 pVarOut = (IGPParameter3)paramvalues.get_Element(0);
            IGPValue pGpValue = m_GPUtilities.UnpackGPValue(pVarOut);

            // Index 3 is the output file type (SFC or P21), not a paper setting.
            pVarOut = (IGPParameter3)paramvalues.get_Element(3);
            pGpValue = m_GPUtilities.UnpackGPValue(pVarOut);
            string paperType = pGpValue.GetAsText();

            pVarOut = (IGPParameter3)paramvalues.get_Element(2);
            pGpValue = m_GPUtilities.UnpackGPValue(pVarOut);
            string fileOut = pGpValue.GetAsText();
            // Example: with type P21, C:\out\map.sfc becomes C:\out\map.p21, and a path without an
            // extension gets .p21 appended. The lower-cased comparison keeps .SFC unchanged. An
            // empty path is left for InternalValidate to report.
            if (!string.IsNullOrEmpty(fileOut))
            {
                switch (paperType)
                {
                    case "SFC":
                        if (Path.GetExtension(fileOut).ToLower() != ".sfc")
                        {
                            pGpValue.SetAsText(Path.Combine(Path.GetDirectoryName(fileOut), Path.GetFileNameWithoutExtension(fileOut)) + ".sfc");
                        }
                        break;
                    case "P21":
                        if (Path.GetExtension(fileOut).ToLower() != ".p21")
                        {
                            pGpValue.SetAsText(Path.Combine(Path.GetDirectoryName(fileOut), Path.GetFileNameWithoutExtension(fileOut)) + ".p21");
                        }
                        break;
                }
            }

            IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage messageValidate = (IGPMessage)validateMessages;
            return validateMessages;
        }

        /// <summary>
        /// Validates again without updating values, opens the input layer file to find a fallback
        /// extent, converts each parameter to an ExportSXF argument and calls the converter with
        /// the tool's tracker and message list.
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
                // Releases the layer file and the layer registered with ManageLifetime when the
                // block ends, including when an exception leaves it.
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    IGPParameter pGpPara = (IGPParameter)paramvalues.get_Element(0);
                    IGPValue pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                    string path_in = pGpValue.GetAsText();

                    ILayerFile lf = new LayerFileClass();
                    comReleaser.ManageLifetime(lf);
                    // The layer is opened only to read its area of interest; ExportSXF gets the
                    // file path, not this object.
                    lf.Open(path_in);

                    ILayer layer = lf.Layer;
                    comReleaser.ManageLifetime(layer);

                    pGpPara = (IGPParameter)paramvalues.get_Element(1);
                    pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                    esriGPExtentEnum emExtent;
                    IEnvelope myEnvelope = (pGpValue as IGPExtent).GetExtent(out emExtent);

                    // Default, MaxOf and MinOf all use the layer's area of interest; every other
                    // extent kind keeps the envelope the user gave.
                    switch (emExtent)
                    {
                        case esriGPExtentEnum.esriGPExtentDefault:
                        case esriGPExtentEnum.esriGPExtentMaxOf:
                            myEnvelope = layer.AreaOfInterest;
                            break;
                        case esriGPExtentEnum.esriGPExtentMinOf:
                            myEnvelope = layer.AreaOfInterest;
                            break;
                    }
                    // A null or empty envelope has no bounds, so it becomes an exception that the
                    // catch block below reports.
                    if (myEnvelope == null || myEnvelope.IsEmpty)
                    {
                        throw new Exception("出力範囲を取得できません");
                    }

                    pGpPara = (IGPParameter)paramvalues.get_Element(2);
                    pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                    string path_out = pGpValue.GetAsText();

                    pGpPara = (IGPParameter)paramvalues.get_Element(3);
                    pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                    int out_type = 1;
                    // SFC maps to 2, and any other text (P21 in practice) to 1.
                    if (pGpValue.GetAsText() == "SFC") out_type = 2;

                    pGpPara = (IGPParameter)paramvalues.get_Element(4);
                    pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                    // Starts at 0, so a size not listed below falls back to the A0 code.
                    int paper_type = 0;
                    switch(pGpValue.GetAsText())
                    {
                        case "A0":
                            paper_type = 0;
                            break;
                        case "A1":
                            paper_type = 1;
                            break;
                        case "A2":
                            paper_type = 2;
                            break;
                        case "A3":
                            paper_type = 3;
                            break;
                        case "A4":
                            paper_type = 4;
                            break;
                    }

                    pGpPara = (IGPParameter)paramvalues.get_Element(5);
                    pGpValue = m_GPUtilities.UnpackGPValue(pGpPara);
                    int paper_dir = 0;
                    if (pGpValue.GetAsText() == "LAND") paper_dir = 1;

                    // Example: an extent from 100 to 500 in X and 200 to 800 in Y is passed as
                    // 100, 500, 200, 800.
                    ExportSXF(
                        path_in, 
                        myEnvelope.XMin,
                        myEnvelope.XMax,
                        myEnvelope.YMin,
                        myEnvelope.YMax,
                        path_out, out_type, paper_type, paper_dir, TrackCancel, message);
                }
            }
            catch (System.Exception e)
            {
                // Cancels the tracker, then adds the exception text as error -1; this also covers
                // a layer file that fails to open and the empty-extent case.
                if (TrackCancel != null) TrackCancel.Cancel();
                message.AddError(-1, e.Message);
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

/*
 * Exports survey data from a geodatabase workspace to a SIMA text file with the "sim" extension.
 * ParameterInfo declares eight parameters in a fixed order: a required point feature class (A01),
 * five optional dataset names (D00, E01, F00, B01, B04), the output file and a decimal-digit
 * count. Validate reacts to a changed A01 input by opening its workspace, turning each optional
 * parameter into a pick list of suitable dataset names and prefilling names derived from the A01
 * name. Execute reads m_Parameters and m_strA01, which Validate fills, so it relies on Validate
 * having run on the same instance first. Execute then collects the chosen names into a Hashtable
 * keyed by suffix, checks which names depend on which, works out the workspace kind and passes
 * everything to the SIMAConverter Exporter.
 */
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.ADF;
using System.Collections;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.DataSourcesFile;

namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// Geoprocessing function whose parameter indices 0 to 7 are shared by ParameterInfo, Validate
    /// and Execute, so reordering parameters in one place means changing all three.
    /// </summary>
    public class SIMAExporterFunction : IGPFunction
    {
        #region Memberfields

        /// <summary>
        /// Parameter definitions cached on the first Validate call and passed to InternalValidate
        /// by both Validate and Execute.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Returned by Name and also used by FullName to look the function up in the function
        /// factory.
        /// </summary>
        private String m_ToolName = "GeodatabasetoSIMA";
        private String m_MetaDataFile = "GeodatabasetoSIMA.xml";
        /// <summary>
        /// Created in the constructor and released in the finalizer.
        /// </summary>
        private IGPUtilities3 m_GPUtilities = null;

        /// <summary>
        /// Last A01 text seen by Validate; comparing against it lets Validate skip the costly
        /// workspace scan when the input is unchanged, and Execute takes the A01 class name from
        /// it.
        /// </summary>
        private string m_strA01 = "";

        #endregion

        #region Constructor

        public SIMAExporterFunction()
        {
            //Set up Geoprocessing utilities object
            Type factoryType = typeof(GPUtilitiesClass);
            // The utilities object is created from its COM class type through Activator.
            m_GPUtilities = (IGPUtilities3)Activator.CreateInstance(factoryType);

        }

        ~SIMAExporterFunction()
        {
            // The reference is released only when it really is a COM object.
            if (System.Runtime.InteropServices.Marshal.IsComObject(m_GPUtilities)) System.Runtime.InteropServices.Marshal.ReleaseComObject(m_GPUtilities);
        }

        #endregion


        public string Name
        {
            //Return the function name
            get { return m_ToolName; }
        }

        //Return the display name
        public string DisplayName
        {
            get { return "ジオデータベース → SIMA （Geodatabase to SIMA）"; }
        }

        /// <summary>
        /// A new array is built on every call; index 0 is A01, 1 to 5 are D00, E01, F00, B01, B04,
        /// 6 is the output file and 7 the digit count.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                //Input features
                IGPParameterEdit3 fcParam = new GPParameterClass();
                fcParam.DataType = new DEFeatureClassTypeClass();
                fcParam.Value = new DEFeatureClassClass();
                fcParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                fcParam.DisplayName = "入力フィーチャクラス（座標データ xxx_A01）";
                fcParam.Name = "input_fcA01";
                fcParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                // Restricts the first input to simple feature classes with point geometry.
                IGPFeatureClassDomain FCDomain = new GPFeatureClassDomainClass();
                FCDomain.AddType(esriGeometryType.esriGeometryPoint);
                FCDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                fcParam.Domain = (IGPDomain)FCDomain;

                //Build the array
                IArray parameters = new ArrayClass();
                parameters.Add(fcParam);


                // The five optional inputs are plain strings with empty coded value domains;
                // Validate later swaps in a domain of dataset names from the A01 workspace, so the
                // user picks a name rather than a dataset path.
                fcParam = new GPParameterClass();
                fcParam.DataType = new GPStringTypeClass();
                fcParam.Domain = new GPCodedValueDomainClass();
                fcParam.Value = new GPStringClass();
                fcParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                fcParam.DisplayName = "入力フィーチャクラス（図地データ xxx_D00/D00_Line）";
                fcParam.Name = "input_fcD00";
                fcParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameters.Add(fcParam);

                fcParam = new GPParameterClass();
                fcParam.DataType = new GPStringTypeClass();
                fcParam.Domain = new GPCodedValueDomainClass();
                fcParam.Value = new GPStringClass();
                fcParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                fcParam.DisplayName = "入力フィーチャクラス（三角形データ xxx_E01）";
                fcParam.Name = "input_fcE01";
                fcParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameters.Add(fcParam);

                fcParam = new GPParameterClass();
                fcParam.DataType = new GPStringTypeClass();
                fcParam.Domain = new GPCodedValueDomainClass();
                fcParam.Value = new GPStringClass();
                fcParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                fcParam.DisplayName = "入力フィーチャクラス（路線データ xxx_F00）";
                fcParam.Name = "input_fcF00";
                fcParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameters.Add(fcParam);

                fcParam = new GPParameterClass();
                fcParam.DataType = new GPStringTypeClass();
                fcParam.Domain = new GPCodedValueDomainClass();
                fcParam.Value = new GPStringClass();
                fcParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                fcParam.DisplayName = "入力フィーチャクラス（構成点データ xxx_B01）";
                fcParam.Name = "input_fcB01";
                fcParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameters.Add(fcParam);

                fcParam = new GPParameterClass();
                fcParam.DataType = new GPStringTypeClass();
                fcParam.Domain = new GPCodedValueDomainClass();
                fcParam.Value = new GPStringClass();
                fcParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                // Unlike the other optional inputs, this one lists tables, not feature classes.
                fcParam.DisplayName = "入力テーブル（幅杭属性データ xxx_B04）";
                fcParam.Name = "input_tblB04";
                fcParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameters.Add(fcParam);

                fcParam = new GPParameterClass();
                fcParam.DataType = new DEFileTypeClass();
                fcParam.Value = new DEFileClass();
                fcParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                fcParam.DisplayName = "出力 SIMA ファイル";
                fcParam.Name = "output_file";
                fcParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                // Limits the output file to the "sim" extension.
                IGPFileDomain fileDomain = new GPFileDomainClass();
                fileDomain.AddType("sim");
                fcParam.Domain = (IGPDomain)fileDomain;
                parameters.Add(fcParam);

                fcParam = new GPParameterClass();
                fcParam.DataType = new GPLongTypeClass();
                IGPLong GPLongDefaultValue = new GPLongClass();
                GPLongDefaultValue.Value = 3;
                fcParam.Value = (IGPValue)GPLongDefaultValue;
                // Execute unpacks this value as an IGPLong and hands it to the exporter as
                // SigDecimal; with no change by the user it is 3.
                fcParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                fcParam.DisplayName = "小数点以下桁数";
                fcParam.Name = "output_sig";
                fcParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameters.Add(fcParam);

                return parameters;
            }
        }

        /// <summary>
        /// Rebuilds the optional parameters' pick lists and prefills their names whenever the A01
        /// input changes, then lets InternalValidate check everything.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues,
            IGPEnvironmentManager envMgr)
        {
            //Set the global parameters to the tool parameters if null
            if (m_Parameters == null)
                m_Parameters = ((IGPFunction)this).ParameterInfo;

            // One message slot per parameter, so slot 0 reports against the A01 input.
            IGPMessages validateMsgs = new GPMessagesClass();
            validateMsgs.InitializeMessages(paramvalues.Count);

            // Suffix list whose entry ii-1 belongs to parameter ii, so its order must match
            // ParameterInfo indices 1 to 5.
            List<string> FClassNames = new List<string>() { "D00", "E01", "F00", "B01", "B04" };

            IGPParameter pInParam = (IGPParameter)paramvalues.get_Element(0);
            IGPValue pInValue = pInParam.Value;

            // When the A01 text is unchanged the scan and prefill are skipped and only
            // InternalValidate runs.
            if (m_strA01 != pInValue.GetAsText())
            {
                m_strA01 = pInValue.GetAsText();

                // An empty A01 text is stored as is and nothing is rebuilt.
                if (!string.IsNullOrEmpty(m_strA01))
                {
                    IDataset pInDataset = m_GPUtilities.OpenDataset(pInValue);
                    IWorkspace pInWorkspace = pInDataset.Workspace;
                    if (pInWorkspace.Type == esriWorkspaceType.esriLocalDatabaseWorkspace)
                    {
                        // A personal geodatabase path ending in .mdb is rejected: m_strA01 is
                        // cleared so the same path is checked and reported again on the next call,
                        // and the method returns before InternalValidate.
                        if (pInWorkspace.PathName.EndsWith(".mdb", StringComparison.CurrentCultureIgnoreCase))
                        {
                            m_strA01 = "";
                            validateMsgs.ReplaceError(0, -1, "パーソナルジオデータベースは使用できません:" + pInWorkspace.PathName);
                            return validateMsgs;
                        }
                    }

                    // The three enumerators are fetched once and reset before each pass, because
                    // each of the five parameters walks them again.
                    IEnumDataset pDsFDs = pInWorkspace.get_Datasets(esriDatasetType.esriDTFeatureDataset);
                    IEnumDataset pDsPFC = pInWorkspace.get_Datasets(esriDatasetType.esriDTFeatureClass);
                    IEnumDataset pDsTable = pInWorkspace.get_Datasets(esriDatasetType.esriDTTable);

                    string strD00 = null;
                    string strF00 = null;

                    // ii runs from 1 to 5 over the optional parameters, skipping A01 at index 0.
                    for (int ii = 1; ii <= FClassNames.Count; ii ++)
                    {
                        pInParam = (IGPParameter)paramvalues.get_Element(ii);
                        pInValue = pInParam.Value;

                        IGPParameterEdit3 pInputParam = (IGPParameterEdit3)pInParam;

                        // A fresh domain per parameter keeps one parameter's names out of
                        // another's list.
                        IGPCodedValueDomain pCodedValueDomain = new GPCodedValueDomainClass();
                        // B04 offers every table in the workspace with no further filter.
                        if (FClassNames[ii - 1] == "B04")
                        {
                            //Add table names to the domain
                            pDsTable.Reset();
                            pInDataset = pDsTable.Next();
                            while (pInDataset != null)
                            {
                                pCodedValueDomain.AddStringCode(pInDataset.Name, pInDataset.Name);
                                pInDataset = pDsTable.Next();
                            }
                        }
                        else
                        {
                            //Add fc names to the domain
                            pDsPFC.Reset();
                            // First pass covers feature classes at the workspace root.
                            pInDataset = pDsPFC.Next();
                            while (pInDataset != null)
                            {
                                IFeatureClass pFC = (IFeatureClass)pInDataset;
                                // D00 accepts polylines or polygons; the others need one exact
                                // type: E01 polygon, F00 polyline, B01 point.
                                if (FClassNames[ii - 1] == "D00")
                                {
                                    if (pFC.ShapeType == esriGeometryType.esriGeometryPolyline || pFC.ShapeType == esriGeometryType.esriGeometryPolygon)
                                    {
                                        pCodedValueDomain.AddStringCode(pInDataset.Name, pInDataset.Name);
                                    }
                                }
                                else
                                {
                                    esriGeometryType esriGeometry = esriGeometryType.esriGeometryPoint;
                                    if (FClassNames[ii - 1] == "E01") esriGeometry = esriGeometryType.esriGeometryPolygon;
                                    if (FClassNames[ii - 1] == "F00") esriGeometry = esriGeometryType.esriGeometryPolyline;
                                    if (FClassNames[ii - 1] == "B01") esriGeometry = esriGeometryType.esriGeometryPoint;
                                    if (pFC.ShapeType == esriGeometry)
                                    {
                                        pCodedValueDomain.AddStringCode(pInDataset.Name, pInDataset.Name);
                                    }
                                }
                                pInDataset = pDsPFC.Next();
                            }

                            //Add fc names in FDs to the domain
                            pDsFDs.Reset();
                            // Second pass covers feature classes inside feature datasets with the
                            // same geometry filter, listed by their dataset Name.
                            IFeatureDataset pInFD = (IFeatureDataset)pDsFDs.Next();
                            while (pInFD != null)
                            {
                                IFeatureClassContainer pFCClassContainer = (IFeatureClassContainer)pInFD;
                                IEnumFeatureClass pEnumFC = pFCClassContainer.Classes;
                                pEnumFC.Reset();
                                IFeatureClass pFC = pEnumFC.Next();

                                while (pFC != null)
                                {
                                    pInDataset = (IDataset)pFC;
                                    if (FClassNames[ii - 1] == "D00")
                                    {
                                        if (pFC.ShapeType == esriGeometryType.esriGeometryPolyline || pFC.ShapeType == esriGeometryType.esriGeometryPolygon)
                                        {
                                            pCodedValueDomain.AddStringCode(pInDataset.Name, pInDataset.Name);
                                        }
                                    }
                                    else
                                    {
                                        esriGeometryType esriGeometry = esriGeometryType.esriGeometryPoint;
                                        if (FClassNames[ii - 1] == "E01") esriGeometry = esriGeometryType.esriGeometryPolygon;
                                        if (FClassNames[ii - 1] == "F00") esriGeometry = esriGeometryType.esriGeometryPolyline;
                                        if (FClassNames[ii - 1] == "B01") esriGeometry = esriGeometryType.esriGeometryPoint;
                                        if (pFC.ShapeType == esriGeometry)
                                        {
                                            pCodedValueDomain.AddStringCode(pInDataset.Name, pInDataset.Name);
                                        }
                                    }
                                    pFC = pEnumFC.Next();
                                }

                                pInFD = (IFeatureDataset)pDsFDs.Next();
                            }
                        }

                        // Replaces whatever domain the parameter had before with the list just
                        // built.
                        pInputParam.Domain = (IGPDomain)pCodedValueDomain;

                        // With no matching datasets the value is cleared, so the parameter stays
                        // empty.
                        if (pCodedValueDomain.CodeCount == 0)
                        {
                            pInValue.SetAsText("");
                        }
                        else
                        {
                            if (!pInValue.IsEmpty())
                            {
                                // A value that is not in the new list, such as one picked from a
                                // different workspace, is cleared.
                                IGPMessage pCheckValueMsg = pInParam.DataType.ValidateValue(pInValue, pInParam.Domain);
                                if (pCheckValueMsg.IsError()) pInValue.SetAsText("");
                            }

                            // Prefill happens only when the A01 path ends in "_A01"
                            // (case-sensitive).
                            if (m_strA01.EndsWith("_A01"))
                            {
                                string strValue = pInValue.GetAsText().Trim();
                                // Only empty values are prefilled, so a name the user already
                                // chose is kept.
                                if (string.IsNullOrEmpty(strValue))
                                {
                                    strValue = System.IO.Path.GetFileName(m_strA01);
                                    // Example: A01 path ".../site.gdb/Road_A01" gives file name
                                    // "Road_A01", which becomes "Road_F00" for the F00 parameter;
                                    // if that name is not in the list it is cleared again.
                                    strValue = strValue.Replace("_A01", "_" + FClassNames[ii - 1]);
                                    pInValue.SetAsText(strValue);

                                    IGPMessage pCheckValueMsg2 = pInParam.DataType.ValidateValue(pInValue, pInParam.Domain);
                                    if (pCheckValueMsg2.IsError()) pInValue.SetAsText("");

                                    // strD00 and strF00 are set only here, when D00 or F00 was
                                    // itself prefilled; D00 (ii=1) and F00 (ii=3) come before
                                    // their dependents, so a prefilled E01 is kept only if D00 was
                                    // prefilled, and B01 and B04 only if F00 was.
                                    if (FClassNames[ii - 1] == "D00") strD00 = pInValue.GetAsText();
                                    if (FClassNames[ii - 1] == "F00") strF00 = pInValue.GetAsText();
                                    if (FClassNames[ii - 1] == "E01" && string.IsNullOrEmpty(strD00)) pInValue.SetAsText("");
                                    if (FClassNames[ii - 1] == "B01" && string.IsNullOrEmpty(strF00)) pInValue.SetAsText("");
                                    if (FClassNames[ii - 1] == "B04" && string.IsNullOrEmpty(strF00)) pInValue.SetAsText("");
                                }
                            }
                        }
                    }
                }
            }

  
            //Return any warning and error messages induced in this method.
            IGPMessages internalMsgs = null;
            // Apart from the .mdb case, the caller gets these messages, not validateMsgs.
            internalMsgs = m_GPUtilities.InternalValidate(m_Parameters,
                      paramvalues, updateValues, true, envMgr);
            return internalMsgs;
        }

        /// <summary>
        /// Runs the export; any failure ends up as one error message rather than an exception
        /// leaving the method.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel TrackCancel,
                IGPEnvironmentManager envMgr, IGPMessages message)
        {
            IGPMessages pEvalMsgs;
            // Revalidates without updating values, so an invalid set of inputs stops the run
            // before any file is written.
            pEvalMsgs = m_GPUtilities.InternalValidate(m_Parameters,
                       paramvalues, false, false, envMgr);
            // The message set is cast to a single message so IsError can test the whole set at
            // once.
            IGPMessage pEvalMsg = (IGPMessage)pEvalMsgs;
            // Execute stops when internal validation fails; the errors are copied into the
            // message object.
            if (pEvalMsg.IsError())
            {
                message.AddMessages(pEvalMsgs);
                return;
            }

            try
            {
                OBVOZO.ArcGIS.SIMAConverter.Exporter pSIMAExporter = new OBVOZO.ArcGIS.SIMAConverter.Exporter();

                IGPParameter pEnumParam = (IGPParameter)paramvalues.get_Element(0);

                // The A01 name comes from m_strA01 as Validate stored it, taking only the last
                // path part, such as "Road_A01".
                string pInFcA01name = System.IO.Path.GetFileName(m_strA01);

                // The workspace is opened from parameter 0 and is the one all other names are
                // looked up in.
                IDataset pInDataset = m_GPUtilities.OpenDataset(pEnumParam.Value);
                IWorkspace pInWorkspace = pInDataset.Workspace;


                pEnumParam = (IGPParameter)paramvalues.get_Element(1);
                // Names are read by the same indices that ParameterInfo assigned.
                string pInFcD00name = pEnumParam.Value.GetAsText().Trim();

                pEnumParam = (IGPParameter)paramvalues.get_Element(2);
                string pInFcE01name = pEnumParam.Value.GetAsText().Trim();

                pEnumParam = (IGPParameter)paramvalues.get_Element(3);
                string pInFcF00name = pEnumParam.Value.GetAsText().Trim();

                pEnumParam = (IGPParameter)paramvalues.get_Element(4);
                string pInFcB01name = pEnumParam.Value.GetAsText().Trim();

                pEnumParam = (IGPParameter)paramvalues.get_Element(5);
                string pInFcB04name = pEnumParam.Value.GetAsText().Trim();


                // Only non-empty names are added, keyed by suffix; with A01 and F00 alone the
                // table holds two entries, and it is passed to the exporter by reference.
                Hashtable pFCHashTable = new Hashtable();
                if (!string.IsNullOrEmpty(pInFcA01name)) pFCHashTable.Add("A01", pInFcA01name);

                if (!string.IsNullOrEmpty(pInFcD00name)) pFCHashTable.Add("D00", pInFcD00name);
                if (!string.IsNullOrEmpty(pInFcE01name)) pFCHashTable.Add("E01", pInFcE01name);
                if (!string.IsNullOrEmpty(pInFcF00name)) pFCHashTable.Add("F00", pInFcF00name);
                if (!string.IsNullOrEmpty(pInFcB01name)) pFCHashTable.Add("B01", pInFcB01name);
                if (!string.IsNullOrEmpty(pInFcB04name)) pFCHashTable.Add("B04", pInFcB04name);

                // The dependency rules are checked here too, since the user can type or clear
                // names by hand; each throw lands in the catch below.
                if (string.IsNullOrEmpty(pInFcD00name) && !string.IsNullOrEmpty(pInFcE01name))
                {
                    throw new Exception("三角形データ（E01）の指定時には、図地データ（D00）が必要です");
                }

                if (string.IsNullOrEmpty(pInFcF00name) && !string.IsNullOrEmpty(pInFcB01name))
                {
                    throw new Exception("構成点データ（B01）の指定時には、路線データ（F00）が必要です");
                }
                if (string.IsNullOrEmpty(pInFcF00name) && !string.IsNullOrEmpty(pInFcB04name))
                {
                    throw new Exception("幅杭属性データ（B04）の指定時には、路線データ（F00）が必要です");
                }

                // Any workspace that is neither a local nor a remote database is treated as
                // shapefiles.
                OBVOZO.ArcGIS.SIMAConverter.InTypeEnum InType = OBVOZO.ArcGIS.SIMAConverter.InTypeEnum.IN_SHP;
                if (pInWorkspace.Type == esriWorkspaceType.esriLocalDatabaseWorkspace)
                {
                    // A local database stored as a directory counts as a file geodatabase;
                    // otherwise it is IN_GDB.
                    InType = System.IO.Directory.Exists(pInWorkspace.PathName) ? OBVOZO.ArcGIS.SIMAConverter.InTypeEnum.IN_FGDB : OBVOZO.ArcGIS.SIMAConverter.InTypeEnum.IN_GDB;
                }
                else if (pInWorkspace.Type == esriWorkspaceType.esriRemoteDatabaseWorkspace)
                {
                    InType = OBVOZO.ArcGIS.SIMAConverter.InTypeEnum.IN_SDE;
                }


                pEnumParam = (IGPParameter)paramvalues.get_Element(6);
                string pOutFilePath = pEnumParam.Value.GetAsText().Trim();

                pEnumParam = (IGPParameter)paramvalues.get_Element(7);
                // UnpackGPValue yields the value that is then cast to IGPLong.
                IGPValue pOutValue2 = m_GPUtilities.UnpackGPValue(pEnumParam);
                IGPLong igpSigDec = (IGPLong)pOutValue2;  // SIMAの小数点桁数
                pSIMAExporter.SigDecimal = igpSigDec.Value;

                // Tracker setup has its own try so that, if it fails, TrackCancel is nulled and
                // the outer catch skips calling Cancel on it.
                try
                {
                    TrackCancel.CancelOnClick = true;
                    TrackCancel.CancelOnKeyPress = true;
                    pSIMAExporter.TrackCancel = TrackCancel;
                }
                catch (Exception)
                {
                    TrackCancel = null;
                }

                bool blnExecute;
                // SDE connections are passed as the workspace's connection properties; every other
                // kind is passed as a path name.
                if (InType == OBVOZO.ArcGIS.SIMAConverter.InTypeEnum.IN_SDE)
                {
                    blnExecute = pSIMAExporter.Execute(pInWorkspace.ConnectionProperties, InType, ref pFCHashTable, pOutFilePath);
                }
                else
                {
                    blnExecute = pSIMAExporter.Execute(pInWorkspace.PathName, InType, ref pFCHashTable, pOutFilePath);
                }
                // False means the workspace could not be opened or the export stopped, so the
                // file is missing or incomplete.
                if (!blnExecute) throw new Exception("SIMA ファイルを出力できませんでした: " + pOutFilePath);
            }
            catch (Exception ex)
            {
                // Cancels the tracker, when there is one, before reporting the exception text as
                // an error.
                if (TrackCancel != null) TrackCancel.Cancel();
                message.AddError(-1, ex.Message);
            }
        }

        //Other Methods
        public IName FullName
        {
            get
            {
                // Looks up this tool's name object by m_ToolName from a new function factory.
                IGPFunctionFactory functionFactory = new GPFunctionFactory();
                return (IName)functionFactory.GetFunctionName(m_ToolName);
            }
        }
        /// <summary>
        /// Returning null leaves the renderer choice to the default.
        /// </summary>
        public object GetRenderer(IGPParameter pParam)
        {
            //Used to associate a renderer or custom layer implementation for a given parameter. 
            //GPLayer and GPLayerEditor provide a default for Layer/Table
            return null;
        }
        /// <summary>
        /// Zero help context and an empty help file mean no help topic is linked.
        /// </summary>
        public int HelpContext
        {
            get { return 0; }
        }
        public string HelpFile
        {
            get { return ""; }
        }
        /// <summary>
        /// Returns true unconditionally, so the tool never reports itself as unlicensed.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }
        /// <summary>
        /// Name of the metadata file kept in m_MetaDataFile.
        /// </summary>
        public string MetadataFile
        {
            get { return m_MetaDataFile; }
        }
        /// <summary>
        /// Returns null, so no custom dialog class is supplied.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }
    }
}

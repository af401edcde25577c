/*
 * Publishes twelve import, export and check tools for Japanese geospatial file formats to the
 * ArcGIS geoprocessing framework through a COM-visible function factory. COM registration adds the
 * factory's keys. The host then calls GetFunctionNames to list every tool, GetFunctionName to look
 * one up, and GetFunction to get a working instance. All three paths depend on the same tool-name
 * strings. CreateGPFunctionNames holds the display metadata behind a numeric index from 0 to 11. A
 * new tool therefore needs a case in CreateGPFunctionNames, matching cases in GetFunctionName and
 * GetFunction, and a raised loop bound in GetFunctionNames.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace OBVOZO.ArcGIS.GPTool
{
    /// <summary>
    /// The CLSID property reads this GUID back through GetType().GUID, so it is the factory's COM
    /// identity. Changing it means registering the assembly again.
    /// </summary>
    [Guid("41DB0437-3A77-4fe6-9F45-8FDE045972D9"),
    ComVisible(true)]
    public class GPFunctionFactory: IGPFunctionFactory
    {

        /// <summary>
        /// Required method for Function factory registration.  This code adds the Geoprocessor function keys.
        /// </summary>
        /// <param name="regKey"></param>
        [ComRegisterFunction()]
        static void Reg(string regKey)
        {
            // The registration services pass in the registry key being written, and
            // GPFunctionFactories adds the geoprocessing factory keys under it.
            GPFunctionFactories.Register(regKey);
        }

        /// <summary>
        /// Required method for Function factory unregistration.  This code removes the Geoprocessor function keys.
        /// </summary>
        /// <param name="regKey"></param>
        [ComUnregisterFunction()]
        static void Unreg(string regKey)
        {
            GPFunctionFactories.Unregister(regKey);
        }

        /// <summary>
        /// Builds the metadata for one tool, selected by a fixed index. An index outside 0 to 11
        /// matches no case and returns a GPFunctionNameClass with no properties set, not null.
        /// Setting Factory to this links each name back to this object, so the host can later
        /// resolve the tool through GetFunction.
        /// </summary>
        private IGPFunctionName CreateGPFunctionNames(long index)
        {
            IGPFunctionName gpFuncName = new GPFunctionNameClass();

            switch (index)
            {
                // The Name set in each case must match, character for character, the case labels
                // in GetFunction and GetFunctionName, because those switches compare strings
                // case-sensitively.
                case 0:
                    (gpFuncName as IGPName).Category = "DM";
                    (gpFuncName as IGPName).Description = "DM ファイルをジオデータベースに変換します。";
                    (gpFuncName as IGPName).DisplayName = "DM → ジオデータベース （DM to Geodatabase）";
                    (gpFuncName as IGPName).Name = "DMtoGeodatabase";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 1:
                    (gpFuncName as IGPName).Category = "DM";
                    (gpFuncName as IGPName).Description = "DM ファイルのチェックを行います。";
                    (gpFuncName as IGPName).DisplayName = "DM データのチェック （Check DM）";
                    (gpFuncName as IGPName).Name = "CheckDM";
                    (gpFuncName as IGPName).Factory = this;
                    break;                    
                case 2:
                    (gpFuncName as IGPName).Category = "G-XML";
                    (gpFuncName as IGPName).Description = "G-XML ファイルをインポートします。";
                    (gpFuncName as IGPName).DisplayName = "G-XML → ジオデータベース （G-XML to Geodatabase）";
                    (gpFuncName as IGPName).Name = "GXMLtoGeodatabase";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 3:
                    (gpFuncName as IGPName).Category = "SIMA";
                    (gpFuncName as IGPName).Description = "SIMA ファイルをジオデータベースに変換します。";
                    (gpFuncName as IGPName).DisplayName = "SIMA → ジオデータベース （SIMA to Geodatabase）";
                    (gpFuncName as IGPName).Name = "SIMAtoGeodatabase";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 4:
                    (gpFuncName as IGPName).Category = "SIMA";
                    (gpFuncName as IGPName).Description = "ジオデータベースをSIMA ファイルに変換します。";
                    (gpFuncName as IGPName).DisplayName = "ジオデータベース → SIMA （Geodatabase to SIMA）";
                    (gpFuncName as IGPName).Name = "GeodatabasetoSIMA";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 5:
                    (gpFuncName as IGPName).Category = "SXF Ver3.0";
                    (gpFuncName as IGPName).Description = "SXF Ver3.0 ファイルをジオデータベースに変換します。";
                    (gpFuncName as IGPName).DisplayName = "SXF → ジオデータベース （SXF to Geodatabase）";
                    (gpFuncName as IGPName).Name = "SXFtoGeodatabase";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 6:
                    (gpFuncName as IGPName).Category = "SXF Ver3.0";
                    (gpFuncName as IGPName).Description = "ジオデータベースをSXF Ver3.0 ファイルに変換します。";
                    (gpFuncName as IGPName).DisplayName = "SXF へエクスポート（Export to SXF）";
                    (gpFuncName as IGPName).Name = "ExporttoSXF";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 7:
                    (gpFuncName as IGPName).Category = "地籍フォーマット2000";
                    (gpFuncName as IGPName).Description = "地籍フォーマット2000 ファイルをジオデータベースに変換します。";
                    (gpFuncName as IGPName).DisplayName = "地籍フォーマット2000 → ジオデータベース （chiseki2000 to Geodatabase）";
                    (gpFuncName as IGPName).Name = "chiseki2000toGeodatabase";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 8:
                    (gpFuncName as IGPName).Category = "地籍フォーマット2000";
                    (gpFuncName as IGPName).Description = "ジオデータベースを地籍フォーマット2000 ファイルに変換します。";
                    (gpFuncName as IGPName).DisplayName = "ジオデータベース → 地籍フォーマット2000 （Geodatabase to chiseki2000）";
                    (gpFuncName as IGPName).Name = "Geodatabasetochiseki2000";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 9:
                    (gpFuncName as IGPName).Category = "国土地理院";
                    (gpFuncName as IGPName).Description = "基盤地図情報ファイル (GML) をインポートします。";
                    (gpFuncName as IGPName).DisplayName = "基盤地図情報 (GML) のインポート (Import FGD(GML))";
                    (gpFuncName as IGPName).Name = "ImportFGDGML";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 10:
                    (gpFuncName as IGPName).Category = "国土地理院";
                    (gpFuncName as IGPName).Description = "数値地図（国土基本情報) (GML) をインポートします。";
                    (gpFuncName as IGPName).DisplayName = "数値地図（国土基本情報) (GML) のインポート (Import KG(GML))";
                    (gpFuncName as IGPName).Name = "ImportKGGML";
                    (gpFuncName as IGPName).Factory = this;
                    break;
                case 11:
                    (gpFuncName as IGPName).Category = "法務省";
                    (gpFuncName as IGPName).Description = "法務省 地図XML をインポートします。";
                    (gpFuncName as IGPName).DisplayName = "法務省 地図XML のインポート (Import MOJ)";
                    (gpFuncName as IGPName).Name = "ImportMOJ";
                    (gpFuncName as IGPName).Factory = this;
                    break;
            }

            // The object is returned even when no case matched, so callers only get populated
            // names if they pass a valid index.
            return gpFuncName;
        }

        /// <summary>
        /// Get the Name of Function Factory
        /// </summary>
        /// <value>name</value>
        public string Name
        {
            // This is the factory's display name, shown as the toolbox heading for all twelve
            // tools.
            get { return "変換 ツール （国内データ）"; }
        }

        /// <summary>
        /// Get the Alias of Function Factory
        /// </summary>
        /// <value>alias</value>
        public string Alias
        {
            // The alias is a fixed short name for the factory, separate from the display name
            // above.
            get { return "OBVOZO Tool"; }
        }

        /// <summary>
        /// CLSID of GPFunction(s) GUID
        /// </summary>
        /// <value>UID</value>
        public ESRI.ArcGIS.esriSystem.UID CLSID
        {
            get
            {
                UID clsid = new UIDClass();
                // The "B" format gives the braced GUID form, for example
                // {41DB0437-3A77-4fe6-9F45-8FDE045972D9}. A new UID object is built on every get.
                clsid.Value = GetType().GUID.ToString("B");
                return clsid;
            }
        }

        /// <summary>
        /// Get the IGPFunction interface given its name.
        /// </summary>
        /// <param name="Name">name of IGPFunction</param>
        /// <returns>IGPFunction</returns>
        public ESRI.ArcGIS.Geoprocessing.IGPFunction GetFunction(string Name)
        {

            // An unknown or differently cased name matches no case, so null is returned.
            IGPFunction gpFunction = null;


            // Each call creates a new function object, so no state is shared between separate tool
            // runs through this factory.
            switch (Name)
            {
                //For each function, return an initialized instance
                case "DMtoGeodatabase":
                    gpFunction = new DMImporterFunction();
                    break;
                case "CheckDM":
                    gpFunction = new DMCheckFunction();
                    break;
                case "GXMLtoGeodatabase":
                    gpFunction = new GXMLImporterFunction();
                    break;
                case "SIMAtoGeodatabase":
                    gpFunction = new SIMAImporterFunction();
                    break;
                case "GeodatabasetoSIMA":
                    gpFunction = new SIMAExporterFunction();
                    break;
                case "SXFtoGeodatabase":
                    gpFunction = new SXFImporterFunction();
                    break;
                case "ExporttoSXF":
                    gpFunction = new SXFExporterFunction();
                    break;
                case "chiseki2000toGeodatabase":
                    gpFunction = new ChisekiImporterFunction();
                    break;
                case "Geodatabasetochiseki2000":
                    gpFunction = new ChisekiExporterFunction();
                    break;
                case "ImportFGDGML":
                    gpFunction = new KibanImporterFunction();
                    break;
                case "ImportKGGML":
                    gpFunction = new KGGMLImporterFunction();
                    break;
                case "ImportMOJ":
                    gpFunction = new MOJImporterFunction();
                    break;
            }

            return gpFunction;

        }

        /// <summary>
        /// Function environments for all geoprocessing functions within the factory are enumerated from this method.
        /// </summary>
        /// <returns>IEnumGPEnvironment</returns>
        public IEnumGPEnvironment GetFunctionEnvironments()
        {
            // Returning null means the factory adds no environment settings for its tools.
            return null;
        }

        /// <summary>
        /// Return the IGPFunctionName interface given its name.
        /// </summary>
        /// <param name="Name">name of IGPFunctionName</param>
        /// <returns>IGPFunctionName</returns>
        public IGPName GetFunctionName(string Name)
        {
            ESRI.ArcGIS.Geodatabase.IGPName gpName = (ESRI.ArcGIS.Geodatabase.IGPName)new ESRI.ArcGIS.Geoprocessing.GPFunctionNameClass();

            // Maps the tool name to its metadata index. For example, "SIMAtoGeodatabase" gives
            // index 3, which gets category "SIMA" and Factory set to this. Unlike
            // CreateGPFunctionNames, an unmatched name here returns null instead of an empty name
            // object.
            switch (Name)
            {
                case "DMtoGeodatabase":
                    return (CreateGPFunctionNames(0) as IGPName);
                case "CheckDM":
                    return (CreateGPFunctionNames(1) as IGPName);
                case "GXMLtoGeodatabase":
                    return (CreateGPFunctionNames(2) as IGPName);
                case "SIMAtoGeodatabase":
                    return (CreateGPFunctionNames(3) as IGPName);
                case "GeodatabasetoSIMA":
                    return (CreateGPFunctionNames(4) as IGPName);
                case "SXFtoGeodatabase":
                    return (CreateGPFunctionNames(5) as IGPName);
                case "ExporttoSXF":
                    return (CreateGPFunctionNames(6) as IGPName);
                case "chiseki2000toGeodatabase":
                    return (CreateGPFunctionNames(7) as IGPName);
                case "Geodatabasetochiseki2000":
                    return (CreateGPFunctionNames(8) as IGPName);
                case "ImportFGDGML":
                    return (CreateGPFunctionNames(9) as IGPName);
                case "ImportKGGML":
                    return (CreateGPFunctionNames(10) as IGPName);
                case "ImportMOJ":
                    return (CreateGPFunctionNames(11) as IGPName);
            }

            return null;
        }

        /// <summary>
        /// Enumerate the IGPFunctionName interfaces contained with this factory.
        /// </summary>
        /// <returns>IEnumGPName</returns>
        public IEnumGPName GetFunctionNames()
        {
            // The enumerator is filled through its IArray interface and then handed back as
            // IEnumGPName. Both interfaces refer to the same object.
            ESRI.ArcGIS.esriSystem.IArray functionNames = new ESRI.ArcGIS.Geoprocessing.EnumGPNameClass();

            //Add function names to the returned enumerator
            for (int x = 0; x <= 11; x++)
            {
                // The int counter widens to long for CreateGPFunctionNames. The bound of 11 is
                // hard-coded, so with 12 cases, indices 0 to 11 give one populated name per tool,
                // in case order.
                functionNames.Add(CreateGPFunctionNames(x));
            }

            return functionNames as IEnumGPName;

        }

    }
}

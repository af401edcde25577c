/*
 * Static lookup tables shared by the importer. They hold the layer tags recognised in input file
 * names and GML elements with their display names, WKT text for the JGD2011 geographic system, and
 * the schema path and namespace for each data type.
 */
using System.Collections.Generic;

namespace OBVOZO.ArcGIS.KibanConverter
{
    /// <summary>
    /// Only the static members are read; the public constructor makes an instance with no state of
    /// its own.
    /// </summary>
    class Const
    {
        /// <summary>
        /// Keys are matched in two ways. The file-name checks look for a key's upper-case form
        /// anywhere after the first character of the upper-cased name, and the first key found
        /// while enumerating is returned. XML parsing instead needs an element local name exactly
        /// equal to a key, case as written. DEM and DGHM serve only as a prefix, because the
        /// importer appends the element's type text to form the layer name. RailCL and RailTrCL map
        /// to the same display name.
        /// </summary>
        public static Dictionary<string, string> CheckListValues = new Dictionary<string, string>
                {
                    {"GCP","測量の基準点"},             //1.測量の基準点
                    {"ElevPt", "標高点"},               //2.標高点
                    {"Cntr", "等高線"},                 //3.等高線 
                    {"AdmBdry", "行政区画界線"},        //4.行政区画界線
                    {"CommBdry", "町字界線"},           //5.町字界線
                    {"AdmPt", "行政区画代表点"},        //6.行政区画代表点
                    {"CommPt", "町字の代表点"},         //7.町字の代表点
                    {"AdmArea", "行政区画"},            //8.行政区画
                    {"SBBdry", "街区線"},               //9.街区線
                    {"SBAPt", "街区の代表点"},          //10.街区の代表点
                    {"SBArea", "街区域"},               //11.街区域
                    {"Cstline", "海岸線"},              //12.海岸線
                    {"WL", "水涯線"},                   //13.水涯線
                    {"WA", "水域"},                     //14.水域
                    {"WStrL", "水部構造物線"},          //15.水部構造物線
                    {"WStrA", "水部構造物面"},          //16.水部構造物面
                    {"RvrMgtBdry", "河川区域界線"},     //17.河川区域界線
                    {"LeveeEdge", "河川堤防表肩法線"},  //18.河川堤防表肩法線
                    {"BldL", "建築物の外周線"},         //19.建築物の外周線
                    {"BldA", "建築物"},                 //20.建築物
                    {"RdEdg", "道路縁"},                //21.道路縁
                    {"RdCompt", "道路構成線"},          //22.道路構成線
                    {"RdASL", "道路域分割線"},          //23.道路域分割線
                    {"RdArea", "道路域"},               //24.道路域
                    {"RdSgmtA", "道路区分面"},          //25.道路区分面
                    {"RdMgtBdry", "道路区域界線"},      //26.道路区域界線
                    {"RailCL", "軌道の中心線"},         //27.軌道の中心線
                    {"DEM", "DEM"},                     //28.DEM
                    {"DGHM", "DGHM"},                   //29.DGHM
                    {"Anno", "注記"},                   //30.注記
                    {"RdCL","道路中心線"},              //31.道路中心線
                    {"RailTrCL","軌道の中心線"},        //32.軌道の中心線
                    {"TrfSbl","交通施設記号"},          //33.交通施設記号
                    {"TrfTnnlEnt","交通トンネル口"},    //34.交通トンネル口
                    {"TrfStrct","交通構造物"},          //35.交通構造物
                    {"BldSbl","建物等記号"},            //36.建物等記号
                    {"StrctSbl","構造物記号"},          //37.構造物記号
                    {"StrctLine","構造物線"},           //38.構造物線
                    {"StrctArea","構造物面"},           //39.構造物面
                    {"RvrCL","河川中心線"},             //40.河川中心線
                    {"WfArea","滝"},                    //41.滝
                    {"WRltLine","水部表記線"},          //42.水部表記線
                    {"SpcfArea","特定地区界"},          //43.特定地区界
                    {"Park","公園"},                    //44.公園
                    {"LUSbl","土地利用記号"},           //45.土地利用記号
                    {"Isbt","等深線"},                  //46.等深線
                    {"TpgphArea","地形表記面"},         //47.地形表記面
                    {"TpgphLine","地形表記線"},         //48.地形表記線
                    {"TpgphSbl","地形記号"},            //49.地形記号
                    {"WAltiWDpth","水面標高_水深"},     //50.水面標高・水深
                    {"PwrPlnt","発電所等"},             //51.発電所等
                    {"VegeClassP","植生界点"},          //52.植生界点
                    {"RTwr","電波塔"},                  //53.電波塔
                    {"Monument","記念碑"},              //54.記念碑
                    {"PwrTrnsmL","送電線"},             //55.送電線
                    {"VegeClassL","植生界線"},          //56.植生界線
                    {"WoodRes","樹木に囲まれた居住地"}, //57.樹木に囲まれた居住地
                    {"VLine","補助線"},                 //58.補助線
                    {"NRPt","居住地名"},                //59.居住地名
                    {"NNFPt","自然地名"},               //60.自然地名
                    {"PFPt","公共施設"},                //61.公共施設
                    {"CSPt","信号交差点"}               //62.信号交差点
                };

        /// <summary>
        /// WKT text for the GCS_JGD_2011 geographic coordinate system on the GRS 1980 spheroid,
        /// with Greenwich as prime meridian and angles in degrees. The unit value is pi/180, the
        /// number of radians in one degree.
        /// </summary>
        public static string JGD2011 = @"GEOGCS[""GCS_JGD_2011"",DATUM[""D_JGD_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]";

        /// <summary>
        /// Schema file for each data type, given as a relative path that starts with a backslash;
        /// every DATA_TYPE value has an entry.
        /// </summary>
        public static Dictionary<DATA_TYPE, string> c_colSchemaUri = new Dictionary<DATA_TYPE, string>
                {
                    {DATA_TYPE.FGD, @"\schema\FGD_GMLSchema.xsd"}, 
                    {DATA_TYPE.DKGD, @"\schema\DKGD_GMLSchema.xsd"},
                    {DATA_TYPE.DKGNI, @"\schema\DKGNI_GMLSchema.xsd"},
                    {DATA_TYPE.KKGD, @"\schema\KKGD_GMLSchema.xsd"},
                };

        /// <summary>
        /// Target namespace of each data type's schema, keyed like c_colSchemaUri so both are
        /// looked up with the same DATA_TYPE.
        /// </summary>
        public static Dictionary<DATA_TYPE, string> c_colNameSp = new Dictionary<DATA_TYPE, string>
                {
                    {DATA_TYPE.FGD, @"http://fgd.gsi.go.jp/spec/2008/FGD_GMLSchema"}, 
                    {DATA_TYPE.DKGD, @"http://dkgd.gsi.go.jp/spec/2012/DKGD_GMLSchema"},
                    {DATA_TYPE.DKGNI, @"http://gi.gsi.go.jp/spec/2012/DKGNI_GMLSchema"},
                    {DATA_TYPE.KKGD, @"http://kkgd.gsi.go.jp/spec/2014/KKGD_GMLSchema"},
                };

        /// <summary>
        /// Location of the GML 3.2 base schema, in the same backslash-prefixed relative form as
        /// c_colSchemaUri, paired with the namespace on the next line.
        /// </summary>
        public static string c_gmlUri = @"\schema\ISO_19136_Schemas\gml.xsd";
        public static string c_gmlNameSp = @"http://www.opengis.net/gml/3.2";

        public Const()
        { }
    }
}

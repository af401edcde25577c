/*
 * Holds the fixed table of feature types offered for conversion, each pairing a tag name with a
 * Japanese display name, plus well-known text for the JGD 2011 geographic coordinate system.
 * clsMemory reads CheckListValues to build its tag-to-class-name lookup, so the Type strings here
 * must match the tags used when input files are registered and looked up. The table holds 29
 * entries, from FGDFeature to DEM.
 */
using System;

namespace OBVOZO.ArcGIS.FGDConverter
{
    /// <summary>
    /// constクラス
    /// </summary>
    class Const
    {
        /// <summary>
        /// FGD　→　Shape	変換対象情報
        /// </summary>
        private static CheckList[] _checkList = new CheckList[]{
            #region 
            new CheckList("FGDFeature",         "基盤地図情報地物"),
            new CheckList("GCP",                "測量の基準点"),
            new CheckList("ElevPt",             "標高点"),
            new CheckList("Cntr",               "等高線"),
            new CheckList("AdmBdry",            "行政区画界線"),
            new CheckList("CommBdry",           "町字界線"),
            new CheckList("AdmPt",              "行政区画代表点"),
            new CheckList("CommPt",             "町字の代表点"),
            new CheckList("AdmArea",            "行政区画"),
            new CheckList("SBBdry",             "街区線"),
            new CheckList("SBAPt",              "街区の代表点"),
            new CheckList("SBArea",             "街区域"),
            new CheckList("Cstline",            "海岸線"),
            new CheckList("WL",                 "水涯線"),
            new CheckList("WA",                 "水域"),
            new CheckList("WStrL",              "水部構造物線"),
            new CheckList("WStrA",              "水部構造物面"),
            new CheckList("RvrMgtBdry",         "河川区域界線"),
            new CheckList("LeveeEdge",          "河川堤防表肩法線"),
            new CheckList("BldL",               "建築物の外周線"),
            new CheckList("BldA",               "建築物"),
            new CheckList("RdEdg",              "道路縁"),
            new CheckList("RdCompt",            "道路構成線"),
            new CheckList("RdASL",              "道路域分割線"),
            new CheckList("RdArea",             "道路域"),
            new CheckList("RdSgmtA",            "道路区分面"),
            new CheckList("RdMgtBdry",          "道路区域界線"),
            new CheckList("RailCL",             "軌道の中心線"),
            new CheckList("DEM",                "DEM区画")
            #endregion
        };

        /// <summary>
        /// Returns the same array instance on every call, so a caller that replaces an element
        /// changes the table for every later reader, including any clsMemory built afterwards.
        /// </summary>
        public static CheckList[] CheckListValues { get { return _checkList; } }


        //測地系的變數
        public static string JGD2011 = "GEOGCS[\"GCS_JGD_2011\",DATUM[\"D_JGD_2011\",SPHEROID[\"GRS_1980\",6378137.0,298.257222101]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";


        /// <summary>
        /// Pairs a tag name (Type) with its display name (Name). Both fields are public and
        /// writable, and the constructor makes no check for null, empty or duplicate values.
        /// </summary>
        public class CheckList
        {
            public string Type;
            public string Name;

            public CheckList(string type, string name)
            {
                Type = type;
                Name = name;
            }
        }

    }

}

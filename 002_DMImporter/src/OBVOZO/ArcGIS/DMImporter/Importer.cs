// DM 取り込み。中身は issue 5 で書く (それまでは各メンバーが NotImplementedException を投げる)
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
namespace OBVOZO.ArcGIS.DMImporter
{
    public class Importer : IDisposable
    {
        public static IGPMessages GPMessages;
        public static clsLog Logger;
        public int ReadDataSprf(string f) { throw new NotImplementedException("issue 5"); }
        public string ReadDataMID(string f) { throw new NotImplementedException("issue 5"); }
        public int ReadDataVer(string f) { throw new NotImplementedException("issue 5"); }
        public string InLang; public string InLayerFolder; public string OutLayerFolder; public bool Kbn99; public double MaskSize;
        public bool Check3D(string f, bool b, ref IList<string> l) { throw new NotImplementedException("issue 5"); }
        public IList<string> Layers3D;
        public bool Execute(string f, string o, OutTypeEnum t, ISpatialReference sr, string n, bool first) { throw new NotImplementedException("issue 5"); }
        public bool Execute(string f, IPropertySet o, ISpatialReference sr, string n, bool first) { throw new NotImplementedException("issue 5"); }
        public string CheckJIS(string f) { throw new NotImplementedException("issue 5"); }
        public void Dispose() { }
    }
}

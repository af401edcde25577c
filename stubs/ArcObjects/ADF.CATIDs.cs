// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.ADF.CATIDs。COM 登録はないので、登録されたキーを覚えるだけ。
using System.Collections.Generic;

namespace ESRI.ArcGIS.ADF.CATIDs
{
    public static class GPFunctionFactories
    {
        internal static readonly List<string> Keys = new List<string>();
        /// <summary>
        /// The key is only added to a list, whereas ArcGIS registers the class in the component
        /// category.
        /// </summary>
        public static void Register(string regKey) { Keys.Add(regKey); }
        public static void Unregister(string regKey) { Keys.Remove(regKey); }
    }
}

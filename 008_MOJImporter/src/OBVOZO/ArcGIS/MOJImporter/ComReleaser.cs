/*
 * Collects COM objects and releases them all when disposed, newest first within each group.
 * Objects registered normally are released completely with FinalReleaseComObject, while singleton
 * ones get a single ReleaseComObject so other holders keep them alive; errors in either loop are
 * ignored.
 */
using ESRI.ArcGIS.Geodatabase;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace OBVOZO.ArcGIS.MOJImporter
{
    public class ComReleaser : IDisposable
    {
        List<object> _obj = new List<object>();
        List<object> _obj_single = new List<object>();
        public void ManageLifetime(object obj, bool singleton = false)
        {
            if (singleton)
            {
                _obj_single.Add(obj);
            }
            else
            {
                _obj.Add(obj);
            }
        }
        public void Dispose()
        {
            var objs = _obj.ToArray();
            for (int i = objs.Length - 1; i >= 0; i--)
            {
                try
                {
                    Marshal.FinalReleaseComObject(objs[i]);
                }
                catch { }
            }
            // Singletons are released after all ordinary objects.
            objs = _obj_single.ToArray();
            for (int i = objs.Length - 1; i >= 0; i--)
            {
                try
                {
                    Marshal.ReleaseComObject(objs[i]);
                }
                catch { }
            }
        }
    }
}

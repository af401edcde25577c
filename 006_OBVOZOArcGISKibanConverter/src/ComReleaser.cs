/*
 * Collects COM objects and releases them together on Dispose, so a using block can own them.
 * Objects marked as singletons are released by one reference each, and the others are released
 * completely.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace OBVOZO.ArcGIS.KibanConverter
{
    public class ComReleaser : IDisposable
    {
        private List<object> _obj = new List<object>();
        private List<object> _obj_single = new List<object>();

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
            // Ordinary objects are released in reverse order of registration, and singletons after
            // them. A release that throws, such as one for a non-COM object, is ignored so the
            // remaining objects are still released.
            for (int i = objs.Length - 1; i >= 0; i--)
            {
                try
                {
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objs[i]);
                }
                catch
                {
                }
            }

            objs = _obj_single.ToArray();
            for (int i = objs.Length - 1; i >= 0; i--)
            {
                try
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(objs[i]);
                }
                catch
                {
                }
            }
        }
    }
}

// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.ADF の ComReleaser
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.ADF
{
    public class ComReleaser : IDisposable
    {
        private readonly List<object> m_Objects = new List<object>();

        public void ManageLifetime(object o) { if (o != null) m_Objects.Add(o); }

        public void Dispose()
        {
            foreach (object o in m_Objects) if (Marshal.IsComObject(o)) Marshal.ReleaseComObject(o);
            m_Objects.Clear();
        }
    }
}

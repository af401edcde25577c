using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using System;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using System.Linq;
using System.Collections.Generic;

namespace OBVOZO.ArcGIS.GXMLConverter
{
    internal class clsCommon
    {

        [DllImport("user32", EntryPoint = "SetFocus")]
        public static extern int SetFocus(int hwnd);
        [DllImport("user32", EntryPoint = "SetWindowLong")]
        public static extern int SetWindowLongA(int hwnd, int nIndex, int dwNewLong);
        [DllImport("user32", EntryPoint = "GetWindowLong")]
        public static extern int GetWindowLongA(int hwnd, int nIndex);

        public static bool frmGxmlReaderFlg = false;
        public static string readerOutDir = "";

        /// <summary>
        /// Shared static state, so only one conversion should run at a time.
        /// </summary>
        public static ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel = null;
        public static ESRI.ArcGIS.Geodatabase.IGPMessages Message;
        /// <summary>
        /// Index for the owner window in the window-long calls, letting a form be given a native
        /// owner window.
        /// </summary>
        public const int GWL_HWNDPARENT = -8;
        
        
    }

    /// <summary>
    /// Helper class to ensure that all COM objects are release.
    /// </summary>
    public class ComReleaser : IDisposable
   {        
      List<object> _obj = new List<object>();
       /// <summary> Handles the management of the parameters being passed in.
       /// Adds all COM objects to the private list, so that we can release these later
       /// </summary>
       /// <param name="obj"></param>
      public void ManageLifetime(object obj)
      {
          _obj.Add(obj);
      }

       /// <summary>
       /// Static Helper method to release any COM component.
       /// </summary>
       /// <param name="obj">The particular COM component that we want to release.</param>
      public static void ReleaseCOMObject(object obj)
      {
         try
         {
            // FinalReleaseComObject drops every runtime reference count at once, so the object is
            // unusable afterwards through any other reference to it.
            Marshal.FinalReleaseComObject(obj);
         }
         catch { }
      }
      
       /// <summary>
       /// This manual dispose allows us to ensure that the automatiuc dispose of
       /// this component which will mass release all COM components even if a release exception occurred earlier.
       /// </summary>
      public void Dispose()
      {
          // Copies the list first. The list is never cleared, so calling Dispose again releases
          // the same objects again.
          object[] objs = _obj.ToArray();       
          // Releases in reverse order of registration, so objects obtained later, often from
          // earlier ones, go first.
          for(int i=objs.Length-1; i>=0; i--)
          {
              // Each release has its own try so one failure does not stop the rest from being
              // released.
              try
              {
                  Marshal.FinalReleaseComObject(objs[i]);                 
              }
              catch { }
          }
      }
   }
}

/*
 * Collects objects through ManageLifetime and, on Dispose, calls Marshal.FinalReleaseComObject on
 * each of them in reverse order of registration. The static ReleaseCOMObject does the same for a
 * single object. Any exception from the release, such as the one raised for an object that is not
 * a COM object, is swallowed.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;




namespace OBVOZO.ArcGIS.FGDConverter
{
    /// <summary>
    /// COM項目を解放する
    /// </summary>
    public class ComReleaser : IDisposable
    {
        List<Object> _obj = new List<Object>();


        /// <summary>
        /// オブジェクトリストを付置する
        /// </summary>
        /// <param name="obj">情報</param>
        public void ManageLifetime(object obj)
        {
            _obj.Add(obj);
        }


        /// <summary>
        /// 指定したCOMオブジェクトを確実に解放する
        /// </summary>
        /// <param name="obj">解放するCOMオブジェクト</param>
        public static void ReleaseCOMObject(object obj)
        {
            try
            {
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(obj);
            }
            catch { }

        }


        /// <summary>
        /// オブジェクトの解放
        /// </summary>
        public void Dispose()
        {
            // Walks a snapshot of the list from the last index down, so entries added as A, B, C
            // are released C, B, A; the list itself keeps its entries.
            Object[] objs = _obj.ToArray();
            //後ろから解放
            for (int index = objs.Length - 1; index >= 0; index--)
            {
                try
                {
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objs[index]);
                }
                catch { }
            }


        }


    }
}

/*
 * Writes ArcGIS layer files. It can save a feature class or an existing layer to a new file, point
 * a saved layer at another feature class and save it under a new path, or build a group layer from
 * several layer files. Each method creates its own LayerFileClass and closes and releases it in
 * finally. Failures are rethrown after a debug message, so a method returns true only when it runs
 * to the end.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;

/// <summary>
/// ArcObjectsã¬ã¤ã¤å¦çã¯ã©ã¹
/// </summary>
public class clsAoLayer
{

    /// <summary>
    /// LayerFileãä½ã
    /// </summary>
    /// <param name="strLayerFile">LayerFileã®ãã¡ã¤ã«ãã¹</param>
    /// <param name="strLayerName">Layer name</param>
    /// <param name="pFC">ä½æå¯¾è±¡ã®ãã£ã¼ãã£ã¼ã¬ã¤ã¤</param>
    /// <returns>æå¦</returns>
    public bool CreateLayer(string strLayerFile, string strLayerName, IFeatureClass pFC)
    {
        ILayerFile pLayerFile = null;

        try
        {
            pLayerFile = new LayerFileClass();
            // New targets strLayerFile; ReplaceContents then puts the wrapped feature class into
            // it, and Save writes it there.
            pLayerFile.New(strLayerFile);
            IFeatureLayer pFeatureLayer = new FeatureLayerClass();
            pFeatureLayer.FeatureClass = pFC;
            pFeatureLayer.Name = strLayerName;

            pLayerFile.ReplaceContents((ILayer)pFeatureLayer);
            pLayerFile.Save();
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            System.Diagnostics.Debug.WriteLine("ã¬ã¤ã¤ãã¡ã¤ã«ã®ä½æã«å¤±æãã¾ããã");
            throw;
        }
        catch (Exception)
        {
            System.Diagnostics.Debug.WriteLine("ã¬ã¤ã¤ãã¡ã¤ã«ã®ä½æã«å¤±æãã¾ããã");
            throw;
        }
        finally
        {
            // Runs on both success and failure, so the COM object is closed and released before
            // any exception leaves the method.
            pLayerFile.Close();
            if (Marshal.IsComObject(pLayerFile)) Marshal.ReleaseComObject(pLayerFile);
        }
        // Errors are rethrown instead of returned, so this is the only value the method can
        // return.
        return true;
    }

    /// <summary>
    /// LayerFileãä½ã
    /// </summary>
    /// <param name="strLayerFile">LayerFileã®ãã¡ã¤ã«ãã¹</param>
    /// <param name="pLayer">ä½æå¯¾è±¡ã®ãã£ã¼ãã£ã¼ã¬ã¤ã¤</param>
    /// <returns>æå¦</returns>
    public bool CreateLayer(string strLayerFile, ILayer pLayer)
    {
        ILayerFile pLayerFile = null;

        try
        {
            pLayerFile = new LayerFileClass();
            pLayerFile.New(strLayerFile);

            // The caller's layer is stored as it is; its name and data source are not changed
            // here.
            pLayerFile.ReplaceContents(pLayer);
            pLayerFile.Save();
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            System.Diagnostics.Debug.WriteLine("ã¬ã¤ã¤ãã¡ã¤ã«ã®ä½æã«å¤±æãã¾ããã");
            throw;
        }
        catch (Exception)
        {
            System.Diagnostics.Debug.WriteLine("ã¬ã¤ã¤ãã¡ã¤ã«ã®ä½æã«å¤±æãã¾ããã");
            throw;
        }
        finally
        {
            pLayerFile.Close();
            if (Marshal.IsComObject(pLayerFile)) Marshal.ReleaseComObject(pLayerFile);
        }
        return true;
    }

    /// <summary>
    /// ãã¼ã¿ã½ã¼ã¹ãç½®ãæããã
    /// </summary>
    /// <param name="strLayerFileIn">å¯¾è±¡ã¬ã¤ã¤ã®ãã¡ã¤ã«ãã¹</param>
    /// <param name="strLayerFileOut">Output layer file path</param>
    /// <param name="strLayerName">Layer name</param>
    /// <param name="pFC">ä½æå¯¾è±¡ã®ãã£ã¼ãã£ã¼ã¯ã©ã¹</param>
    public bool ReplaceDataSource(string strLayerFileIn, string strLayerFileOut, string strLayerName, IFeatureClass pFC)
    {
        ILayerFile pLayerFile = null;

        // These checks return false before the try block, so no layer file object is created and
        // the finally block is not entered.
        if (!File.Exists(strLayerFileIn)) return false;
        if (pFC == null) return false;

        try
        {
            pLayerFile = new LayerFileClass();
            pLayerFile.Open(strLayerFileIn);
            // A layer that is not a feature layer fails this cast with InvalidCastException, which
            // is logged and rethrown. Only a null Layer returns false, and that return still
            // passes through finally.
            IFeatureLayer pFeatureLayer = (IFeatureLayer)pLayerFile.Layer;
            if (pFeatureLayer == null) return false;

            pFeatureLayer.FeatureClass = pFC;
            pFeatureLayer.Name = strLayerName;
            pLayerFile.ReplaceContents(pFeatureLayer);
            // The layer that now uses pFC and strLayerName is written to strLayerFileOut.
            pLayerFile.SaveAs(strLayerFileOut);
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            System.Diagnostics.Debug.WriteLine("å¯¾è±¡ã¬ã¤ã¤ã®ãã¼ã¿ã½ã¼ã¹ã®ç½®æã«å¤±æãã¾ããã");
            throw;
        }
        catch (Exception)
        {
            System.Diagnostics.Debug.WriteLine("å¯¾è±¡ã¬ã¤ã¤ã®ãã¼ã¿ã½ã¼ã¹ã®ç½®æã«å¤±æãã¾ããã");
            throw;
        }
        finally
        {
            pLayerFile.Close();
            if (Marshal.IsComObject(pLayerFile)) Marshal.ReleaseComObject(pLayerFile);
        }
        return true;
    }

    /// <summary>
    /// ã°ã«ã¼ãã¬ã¤ã¤ãä½ã
    /// </summary>
    /// <param name="strGrpLayerFile">ã°ã«ã¼ãã¬ã¤ã¤ãã¡ã¤ã«ãã¹</param>
    /// <param name="strGrpLayerName">ã°ã«ã¼ãã¬ã¤ã¤å</param>
    /// <param name="aryLayerFile">æ§æãããã¡ã¤ã«ãã¹ãæ ¼ç´ããéå</param>
    /// <returns></returns>
    public bool CreateGrpLayer(string strGrpLayerFile, string strGrpLayerName, List<string> aryLayerFile)
    {
        ILayerFile pLayerFile = null;
        try
        {
            IGroupLayer pGroup = new GroupLayerClass();
            pGroup.Name = strGrpLayerName;

            // One LayerFileClass is reused: each file is opened, its layer is added to the group
            // in list order, and the file is closed before the next one. An empty list gives a
            // group with no layers.
            pLayerFile = new LayerFileClass();
            foreach (string file in aryLayerFile)
            {
                pLayerFile.Open(file);
                pGroup.Add(pLayerFile.Layer);
                pLayerFile.Close();
            }
            // The same object then targets strGrpLayerFile and saves the group there.
            pLayerFile.New(strGrpLayerFile);
            pLayerFile.ReplaceContents((ILayer)pGroup);
            pLayerFile.Save();
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            System.Diagnostics.Debug.WriteLine("ã°ã«ã¼ãã¬ã¤ã¤ãã¡ã¤ã«ã®ä½æã«å¤±æãã¾ããã");
            throw;
        }
        catch (Exception)
        {
            System.Diagnostics.Debug.WriteLine("ã°ã«ã¼ãã¬ã¤ã¤ãã¡ã¤ã«ã®ä½æã«å¤±æãã¾ããã");
            throw;
        }
        finally
        {
            pLayerFile.Close();
            if (Marshal.IsComObject(pLayerFile)) Marshal.ReleaseComObject(pLayerFile);
        }
        return true;
    }
}

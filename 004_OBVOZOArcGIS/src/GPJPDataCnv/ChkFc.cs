/*
 * Opens ArcGIS workspaces of four kinds (shapefile folder, personal geodatabase, file geodatabase
 * and SDE) through COM workspace factories, then opens tables and feature classes inside them.
 * DEWS_WS picks the right opener from a workspace description's type and factory ProgID, and
 * OpenTbl/OpenFC then cast the result to IFeatureWorkspace to reach a dataset by name. The class
 * keeps no state, so the methods can be called in any order. Local openers and the dataset openers
 * report failure as null, while the SDE openers and CloseWorkspace let exceptions reach the
 * caller.
 */
using System;
using System.Linq;

using ESRI.ArcGIS.Carto;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;


namespace OBVOZO.ArcGIS.GPJPDataCnv
{
    /// <summary>
    /// Stateless helper: every method works only on its arguments, so one instance can serve any
    /// number of workspaces.
    /// </summary>
    class ChkFc
    {

        #region ワークスペース操作関連
        /// <summary>
        /// シェープファイルのワークスペースを開く
        /// </summary>
        /// <param name="strWS">シェープファイルが格納されているフォルダのパス</param>
        /// <returns></returns>
        public IWorkspace2 OpenShapeWS(string strWS)
        {
            try
            {
                // A new factory is created on every call. The 0 passed to OpenFromFile is the
                // parent window handle, so no owner window is given for any dialog the factory
                // might show.
                Type t = typeof(ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass);
                IWorkspaceFactory pWorkspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(t);
                IWorkspace pWS = pWorkspaceFactory.OpenFromFile(strWS, 0);
                IWorkspace2 pWS2 = (IWorkspace2)pWS;
                return pWS2;
            }
            catch (System.Runtime.InteropServices.COMException )
            {
                // Only COMException is caught, so callers must test for null; any other exception,
                // such as a failed cast to IWorkspace2, still propagates.
                return null;
            }
        }

        /// <summary>
        /// GDBのワークスペースを開く
        /// </summary>
        /// <param name="strGdbPath">フォルダのパス</param>
        /// <param name="strGdbName">GDBファイル名</param>
        /// <returns></returns>
        public IWorkspace2 OpenGDB(string strGdbPath, string strGdbName)
        {
            string strMdbFile;
            // Joins folder and file with a backslash, e.g. "C:\data" and "a.mdb" give
            // "C:\data\a.mdb", then defers to the single-path overload.
            strMdbFile = strGdbPath + "\\" + strGdbName;

            return OpenGDB(strMdbFile);
        }

        /// <summary>
        /// GDBのワークスペースを開く
        /// </summary>
        /// <param name="strMdbFile">ファイル名のフルパス</param>
        /// <returns></returns>
        public IWorkspace2 OpenGDB(string strMdbFile)
        {
            try
            {
                // The Access factory opens a personal geodatabase, so strMdbFile is the full path
                // of the .mdb file itself.
                Type t = typeof(ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass);
                IWorkspaceFactory pWorkspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(t);
                IWorkspace pWS = pWorkspaceFactory.OpenFromFile(strMdbFile, 0);
                IWorkspace2 pWS2 = (IWorkspace2)pWS;
                return pWS2;
            }
            catch (System.Runtime.InteropServices.COMException )
            {
                return null;
            }
        }

        /// <summary>
        /// ファイルGDBのワークスペースを開く
        /// </summary>
        /// <param name="strGdbPath"></param>
        /// <param name="strGdbName"></param>
        /// <returns></returns>
        public IWorkspace2 OpenFGDB(string strGdbPath, string strGdbName)
        {
            string strGdb;
            strGdb = strGdbPath + "\\" + strGdbName;

            // Builds the path the same way as OpenGDB, e.g. "C:\data" and "b.gdb" give
            // "C:\data\b.gdb".
            return OpenFGDB(strGdb);
        }

        /// <summary>
        /// ファイルGDBのワークスペースを開く
        /// </summary>
        /// <param name="strGdb"></param>
        /// <returns></returns>
        public IWorkspace2 OpenFGDB(string strGdb)
        {
            try
            {
                // The file geodatabase factory takes the path of the .gdb folder.
                Type t = typeof(ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass);
                IWorkspaceFactory pWorkspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(t);
                IWorkspace pWS = pWorkspaceFactory.OpenFromFile(strGdb, 0);
                IWorkspace2 pWS2 = (IWorkspace2)pWS;
                return pWS2;
            }
            catch (System.Runtime.InteropServices.COMException )
            {
                return null;
            }
        }

        /// <summary>
        /// SDEのワークスペースを開く
        /// </summary>
        /// <param name="pSDEProperty"></param>
        /// <returns></returns>
        public IWorkspace2 OpenSDE(IPropertySet pSDEProperty)
        {
            try
            {
                // Open takes the connection properties directly rather than a file, which is how
                // DEWS_WS passes a remote workspace's ConnectionProperties.
                Type t = typeof(ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass);
                IWorkspaceFactory pWorkspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(t);
                IWorkspace2 pWS = (IWorkspace2)pWorkspaceFactory.Open(pSDEProperty, 0);
                return pWS;
            }
            catch (System.Runtime.InteropServices.COMException )
            {
                // Both catch blocks rethrow unchanged, so unlike the local openers an SDE failure
                // never comes back as null.
                throw;
            }
            catch (Exception )
            {
                throw;
            }
        }

        /// <summary>
        /// SDEのワークスペースを開く
        /// </summary>
        /// <param name="strConFile"></param>
        /// <returns></returns>
        public IWorkspace2 OpenSDE(string strConFile)
        {
            try
            {
                Type t = typeof(ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass);
                IWorkspaceFactory pWorkspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(t);
                // Here the connection is described by a connection file path rather than a
                // property set.
                IWorkspace2 pWS = (IWorkspace2)pWorkspaceFactory.OpenFromFile(strConFile, 0);
                return pWS;
            }
            catch (System.Runtime.InteropServices.COMException )
            {
                throw;
            }
            catch (Exception )
            {
                throw;
            }
        }

        /// <summary>
        /// テーブルが開けるかチェックする
        /// </summary>
        /// <param name="pWS"></param>
        /// <param name="strName"></param>
        /// <returns></returns>
        public ITable OpenTbl(IWorkspace2 pWS, string strName)
        {
            try
            {
                ITable pTbl = null;
                // Any failure, whether the workspace is not a feature workspace, the name does not
                // exist, or pWS is null, is turned into a null result, so null means the table
                // cannot be opened.
                IFeatureWorkspace pFWS = (IFeatureWorkspace)pWS;
                pTbl = pFWS.OpenTable(strName);
                return pTbl;
            }
            catch (System.Runtime.InteropServices.COMException)
            {
                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }



        /// <summary>
        /// ワークスペースを閉じる
        /// </summary>
        /// <param name="pWS">ワークスペース</param>
        /// <returns></returns>
        public bool CloseWorkspace(IWorkspace2 pWS)
        {
            try
            {
                // A null workspace is skipped and still reported as success.
                if (pWS != null)
                {
                    IWorkspaceEdit pWsEdit = (IWorkspaceEdit)pWS;
                    pWsEdit.StopEditOperation();
                    // The edit operation is stopped before the edit session, and true asks the
                    // session to save its edits. The method returns true or throws; it never
                    // returns false.
                    pWsEdit.StopEditing(true);
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        #region マップ関係

        /// <summary>
        /// ワークスペースを取得する
        /// </summary>
        /// <param name="pDEWS">コネクションファイル(*.sde)</param>
        /// <param name="strWS">GDBやシェープなどのフルパス</param>
        /// <returns></returns>
        public IWorkspace2 DEWS_WS(IDEWorkspace pDEWS, string strWS)
        {
            try
            {
                IWorkspace2 pWS = null;

                //Personal GDBかFile GDBかSHPか
                if (pDEWS.WorkspaceType == esriWorkspaceType.esriLocalDatabaseWorkspace)
                {
                    // A local database whose ProgID contains neither substring leaves pWS null.
                    if (pDEWS.WorkspaceFactoryProgID.Contains("FileGDBWorkspace"))
                        pWS = OpenFGDB(strWS);

                    else if (pDEWS.WorkspaceFactoryProgID.Contains("AccessWorkspace"))
                        pWS = OpenGDB(strWS);

                }
                else if (pDEWS.WorkspaceType == esriWorkspaceType.esriFileSystemWorkspace)
                    pWS = OpenShapeWS(strWS);

                else if (pDEWS.WorkspaceType == esriWorkspaceType.esriRemoteDatabaseWorkspace)
                    pWS = OpenSDE(pDEWS.ConnectionProperties);

                // Null when no branch matched or when a local opener caught a COMException.
                return pWS;
            }
            catch (Exception )
            {
                throw;
            }
        }


        /// <summary>
        /// フィーチャークラスが開けるかチェックする
        /// </summary>
        /// <param name="pWS"></param>
        /// <param name="strName"></param>
        public IFeatureClass OpenFC(IWorkspace2 pWS, string strName)
        {
            try
            {
                IFeatureClass pFC = null;
                // Same pattern as OpenTbl: a cast or open failure of any kind yields null instead
                // of an exception.
                IFeatureWorkspace pFWS = (IFeatureWorkspace)pWS;
                pFC = pFWS.OpenFeatureClass(strName);
                return pFC;
            }
            catch (System.Runtime.InteropServices.COMException )
            {
                return null;
            }
            catch (Exception )
            {
                return null;
            }
        }

        #endregion
    }


}
